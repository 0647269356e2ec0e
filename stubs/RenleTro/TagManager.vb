' Stand-in for the vendor's RenleTro TagManager: the duplicate filter for tags seen at the station's portals.
Namespace CabineTrack.Zenvilix

    ''' <summary>
    ''' Accepts a tag at a portal once within the duplicate time. Entries older than both the duplicate time and the
    ''' scan time are purged, at most once every purge interval.
    ''' </summary>
    Public Class TagManager
        Public Enum TagStatus
            Accepted
            Duplicate
        End Enum

        Private mID As Integer
        Private mDuplicateTime_ms As Integer
        Private mScanTime_ms As Integer
        Private mPurgeInterval_ms As Integer
        Private mClock As Stopwatch = Stopwatch.StartNew()
        Private mLastPurge_ms As Long
        ''' <summary>
        ''' "TID,portal" and when it was last accepted, in ms of mClock.
        ''' </summary>
        Private mAccepted As New Dictionary(Of String, Long)

        Public Sub New(ID As Integer, DuplicateTime_ms As Integer, ScanTime_ms As Integer, PurgeInterval_ms As Integer)
            mID = ID
            mDuplicateTime_ms = DuplicateTime_ms
            mScanTime_ms = ScanTime_ms
            mPurgeInterval_ms = PurgeInterval_ms
        End Sub

        Public ReadOnly Property ID As Integer
            Get
                Return mID
            End Get
        End Property

        Public Function AddTag(TID As String, Portal As String) As TagStatus
            Dim Key As String = TID & "," & Portal
            Dim Now_ms As Long = mClock.ElapsedMilliseconds
            Dim Accepted_ms As Long
            SyncLock mAccepted
                If Now_ms - mLastPurge_ms >= mPurgeInterval_ms Then
                    Dim Age_ms As Integer = Math.Max(mDuplicateTime_ms, mScanTime_ms)
                    For Each Old As String In mAccepted.Where(Function(e) Now_ms - e.Value >= Age_ms).Select(Function(e) e.Key).ToList()
                        mAccepted.Remove(Old)
                    Next
                    mLastPurge_ms = Now_ms
                End If
                If mAccepted.TryGetValue(Key, Accepted_ms) AndAlso Now_ms - Accepted_ms < mDuplicateTime_ms Then
                    Return TagStatus.Duplicate
                End If
                mAccepted(Key) = Now_ms
                Return TagStatus.Accepted
            End SyncLock
        End Function
    End Class

End Namespace
