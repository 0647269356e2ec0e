' Stand-in for the vendor's RenleTro.Utility: array helpers, a bounded blocking queue and a big-endian byte writer.
Namespace Utility

    Public Class ArrayEx
        Public Shared Function AsString(Of T As IFormattable)(Values As T(), Format As String, Separator As String) As String
            Return String.Join(Separator, Values.Select(Function(v) v.ToString(Format, Nothing)))
        End Function

        Public Shared Function GetSubset(Of T)(Values As T(), Start As Integer, Count As Integer) As T()
            Dim Result(Count - 1) As T
            Array.Copy(Values, Start, Result, 0, Count)
            Return Result
        End Function
    End Class

    ''' <summary>
    ''' A queue of at most MaxCount items; WaitDequeue is signalled while it holds any.
    ''' </summary>
    Public Class BlockingQueue(Of T)
        Private mItems As New Queue(Of T)
        Private mMaxCount As Integer
        Private mNotEmpty As New System.Threading.ManualResetEvent(False)
        Private mNotFull As New System.Threading.ManualResetEvent(True)

        Public Sub New(Optional MaxCount As Integer = Integer.MaxValue)
            mMaxCount = MaxCount
        End Sub

        Public ReadOnly Property WaitDequeue As System.Threading.WaitHandle
            Get
                Return mNotEmpty
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                SyncLock mItems
                    Return mItems.Count = 0
                End SyncLock
            End Get
        End Property

        Public Function TryEnqueue(Item As T) As Boolean
            SyncLock mItems
                If mItems.Count >= mMaxCount Then
                    Return False
                End If
                mItems.Enqueue(Item)
                mNotEmpty.Set()
                If mItems.Count >= mMaxCount Then mNotFull.Reset()
                Return True
            End SyncLock
        End Function

        Public Sub Enqueue(Item As T)
            Enqueue(Item, System.Threading.Timeout.Infinite)
        End Sub

        Public Function Enqueue(Item As T, Timeout_ms As Integer) As Boolean
            Dim Deadline As Date = If(Timeout_ms < 0, Date.MaxValue, Now.AddMilliseconds(Timeout_ms))
            Do
                If TryEnqueue(Item) Then Return True
                Dim Left As Double = (Deadline - Now).TotalMilliseconds
                If Left <= 0 Then Return False
                mNotFull.WaitOne(CInt(Math.Min(Left, Integer.MaxValue)))
            Loop
        End Function

        Public Function Dequeue() As T
            Do
                SyncLock mItems
                    If mItems.Count > 0 Then
                        Dim Item As T = mItems.Dequeue()
                        If mItems.Count = 0 Then mNotEmpty.Reset()
                        mNotFull.Set()
                        Return Item
                    End If
                End SyncLock
                mNotEmpty.WaitOne()
            Loop
        End Function
    End Class

    Public Class ByteWriter
        Private mStream As New IO.MemoryStream

        Public Sub Write(Words As UShort())
            For Each Word As UShort In Words
                mStream.WriteByte(CByte(Word >> 8))
                mStream.WriteByte(CByte(Word And &HFFUS))
            Next
        End Sub

        Public ReadOnly Property Data As Byte()
            Get
                Return mStream.ToArray()
            End Get
        End Property
    End Class

End Namespace
