Imports Xunit
Imports DrabeVia.Zenvilix.ScanningDockDoors
Imports StandIns

''' <summary>
''' LLRPControl against an in-process reader stand-in, each test on a port of its own.
''' </summary>
Public Class LLRPControlTests
    Implements IDisposable

    Private Const EPC As String = "300833B2DDD9014000000001"
    Private Const TID_A As String = "E2801160200012345678"
    Private Const TID_B As String = "E2801160200087654321"
    ''' <summary>
    ''' Shared across instances: each test instance increments it once, so the first gets 15191 and
    ''' the next 15192, and one test's listener never shares a port with another's; the increment is
    ''' atomic, so instances built at the same time still get distinct ports.
    ''' </summary>
    Private Shared mNextPort As Integer = 15190
    Private ReadOnly mPort As Integer = Threading.Interlocked.Increment(mNextPort)
    Private ReadOnly mReader As ReaderStandIn
    Private ReadOnly mCtrl As TestControl
    ''' <summary>
    ''' Filled by the TagsObserved and StatusChange handlers on the controller's threads, so each
    ''' read goes through a SyncLock, as in TagCount and States.
    ''' </summary>
    Private ReadOnly mTags As New List(Of LLRPControl.TagActivity)
    Private ReadOnly mStates As New List(Of LLRPControl.CtrlState)
    ''' <summary>
    ''' Set from the ConnectionStatusChanged handler and read by the WaitUntil lambdas.
    ''' </summary>
    Private mConnected As Boolean

    ''' <summary>
    ''' Sends read commands with an inventory filter mode, as HandleCommand takes them.
    ''' </summary>
    Private Class TestControl
        Inherits LLRPControl

        Public Sub New(Address As String)
            MyBase.New(Address)
        End Sub

        ''' <summary>
        ''' Puts a CtrlEvent that carries the filter mode straight into the inherited command queue,
        ''' so a test can choose the InventoryFilterType that EnableRead gives no way to pass.
        ''' </summary>
        Public Sub Read(ReadType As CtrlEventId, Filter As InventoryFilterType)
            mCommandQueue.Enqueue(New CtrlEvent(ReadType, Filter))
        End Sub
    End Class

    Public Sub New()
        mReader = New ReaderStandIn(New StationData With {.ReaderAntennas = 4, .ReaderSerial = "370170912340", .ReaderMAC = "00-16-25-12-34-56"})
        mReader.Start(mPort)
        mCtrl = New TestControl("127.0.0.1:" & mPort)
        AddHandler mCtrl.TagsObserved, Sub(sender, Tags)
                                           SyncLock mTags
                                               mTags.AddRange(Tags.Cast(Of LLRPControl.TagActivity)())
                                           End SyncLock
                                       End Sub
        AddHandler mCtrl.StatusChange, Sub(sender, State)
                                           SyncLock mStates
                                               mStates.Add(State)
                                           End SyncLock
                                       End Sub
        AddHandler mCtrl.ConnectionStatusChanged, Sub(IsConnected) mConnected = IsConnected
        ' Antennas 1 and 2 are enabled at 30 and -70; the ROSpec assertions below expect exactly
        ' these two antennas and 30.00 dBm on each.
        mCtrl.SetAntennaConfiguration(1, True, 30, -70)
        mCtrl.SetAntennaConfiguration(2, True, 30, -70)
        mCtrl.Start()
        ' Each test therefore starts from a controller that is connected and idle; if that takes
        ' more than 10 s, construction fails and so does the test.
        Assert.True(StationTests.WaitUntil(Function() mConnected AndAlso mCtrl.IsIdle, 10000), "connected and idle")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Assert.True(mCtrl.ShutdownWithWait(5000))
        mReader.Stop()
    End Sub

    <Fact>
    Public Sub ConnectsAndReadsTheReaderFacts()
        Assert.Equal(4, mCtrl.NumAntennas)
        Assert.Equal("370170912340", mCtrl.SerialNumber)
        Assert.Equal("37017091234002237185286", mCtrl.ActivationKey)
        Assert.Equal("5.12.0.240", mCtrl.FirmwareVersion)
        Assert.True(mReader.WaitFor("reader: IMPINJ_ENABLE_EXTENSIONS", 1000))
    End Sub

    <Fact>
    Public Sub ReportsTagsOnTheAntennasOfTheROSpecOnly()
        mCtrl.EnableRead()
        Assert.True(mReader.WaitFor("reader: ADD_ROSPEC 14220 antennas 1,2 tid on power 30.00,30.00 dBm", 3000))
        Assert.True(mReader.WaitFor("reader: ENABLE_ROSPEC 14220", 3000))
        See(3, TID_A, -60)
        See(1, TID_A, -55)
        Assert.True(StationTests.WaitUntil(Function() TagCount() = 1, 3000))
        Dim Tag As LLRPControl.TagActivity = mTags(0)
        Assert.Equal(1, Tag.Antenna)
        Assert.Equal(CSByte(-55), Tag.RSSI)
        ' The words of the serialized TID, each written as four hex digits, must give back the TID
        ' hex that was sent.
        Assert.Equal(TID_A, String.Concat(Tag.SerializedTID.Cast(Of UShort)().Select(Function(w) w.ToString("X4"))))
        Assert.Equal("3000" & EPC, Tag.EPCTag.GetHexStringFull())
        Assert.True(mReader.WaitFor("reader: tag on antenna 3 not read", 1000))
        Assert.True(mCtrl.DisableReadWithWait(3000))
        Assert.True(mReader.WaitFor("reader: DISABLE_ROSPEC 14220", 1000))
        ' After DISABLE_ROSPEC the ROSpec is kept but not enabled, so a tag on a covered antenna
        ' is no longer reported.
        See(1, TID_A, -55)
        Assert.True(mReader.WaitFor("reader: tag on antenna 1 not read", 1000))
    End Sub

    <Fact>
    Public Sub ChangeAntennaConfigAddsAROSpecWithTheEnabledAntennas()
        mCtrl.SetAntennaConfiguration(New LLRPControl.AntennaConfig(3, 25, -60, True))
        mCtrl.SetAntennaConfiguration(New LLRPControl.AntennaConfig(1, 30, -70, False))
        mCtrl.ChangeAntennaConfig()
        Assert.True(mReader.WaitFor("reader: ADD_ROSPEC 14220 antennas 2,3 tid on", 3000))
        ' WaitFor looks at every line printed so far, and this test never started a read, so any
        ' ENABLE_ROSPEC line would come from the configuration change.
        Assert.False(mReader.WaitFor("reader: ENABLE_ROSPEC", 500))
    End Sub

    <Fact>
    Public Sub ClearFilterDropsARepeatTIDAndNoneReportsIt()
        mCtrl.Read(LLRPControl.CtrlEventId.EnableRead, LLRPControl.InventoryFilterType.None)
        Assert.True(StationTests.WaitUntil(Function() StationTests.Count(mReader, "reader: ENABLE_ROSPEC 14220") = 1, 3000))
        See(1, TID_A, -55)
        See(1, TID_A, -55)
        ' With filter None the same TID seen twice gives two tags.
        Assert.True(StationTests.WaitUntil(Function() TagCount() = 2, 3000))
        mCtrl.Read(LLRPControl.CtrlEventId.EnableRead, LLRPControl.InventoryFilterType.ClearFilter)
        Assert.True(StationTests.WaitUntil(Function() StationTests.Count(mReader, "reader: ENABLE_ROSPEC 14220") = 2, 3000))
        See(1, TID_A, -55)
        See(2, TID_A, -50)
        See(2, TID_B, -50)
        ' Three sightings bring the count from 2 to 4, so one repeat of TID_A is dropped; the
        ' fourth tag is expected on antenna 2.
        Assert.True(StationTests.WaitUntil(Function() TagCount() = 4, 3000))
        Assert.Equal(2, mTags(3).Antenna)
        ' A cleared list reports a TID seen before once more.
        mCtrl.ClearInventoryFilter()
        See(1, TID_A, -55)
        Assert.True(StationTests.WaitUntil(Function() TagCount() = 5, 3000))
    End Sub

    <Fact>
    Public Sub QuickReadThatSeesATagBecomesAMusterScanAndTheIdleTimerStartsTheNext()
        ' Short intervals let the whole sequence of scans end well inside the 10 s wait.
        mCtrl.QuickScanInterval = 600
        mCtrl.MusterScanInterval = 600
        mCtrl.IdleInterval = 500
        mCtrl.EnableRead(LLRPControl.CtrlEventId.QuickRead)
        Assert.True(StationTests.WaitUntil(Function() States().Contains(LLRPControl.CtrlState.RunningQuickScan), 3000))
        See(1, TID_A, -55)
        ' Quick scan with a tag, muster scan that ends without tags, idle, then a quick scan without tags goes back to idle.
        Dim Expected As LLRPControl.CtrlState() = {LLRPControl.CtrlState.RunningQuickScan, LLRPControl.CtrlState.Idle,
            LLRPControl.CtrlState.RunningMusterScan, LLRPControl.CtrlState.Idle, LLRPControl.CtrlState.RunningQuickScan,
            LLRPControl.CtrlState.Idle, LLRPControl.CtrlState.RunningQuickScan}
        ' SkipWhile drops any states before the first quick scan, so the comparison starts at the
        ' scan this test began.
        Assert.True(StationTests.WaitUntil(Function() States().SkipWhile(Function(s) s <> LLRPControl.CtrlState.RunningQuickScan).Count() >= Expected.Length, 10000))
        Assert.Equal(Expected, States().SkipWhile(Function(s) s <> LLRPControl.CtrlState.RunningQuickScan).Take(Expected.Length).ToArray())
        ' Only the one tag seen during the first quick scan is reported across all the scans.
        Assert.Equal(1, TagCount())
    End Sub

    <Fact>
    Public Sub ALostReaderFaultsAndReconnectsWithReadsResumed()
        mCtrl.EnableRead()
        Assert.True(StationTests.WaitUntil(Function() StationTests.Count(mReader, "reader: ENABLE_ROSPEC 14220") = 1, 3000))
        mReader.Stop()
        Assert.True(StationTests.WaitUntil(Function() Not mConnected AndAlso States().Contains(LLRPControl.CtrlState.Faulted), 5000))
        mReader.Start(mPort)
        Assert.True(StationTests.WaitUntil(Function() mConnected AndAlso States().Last() = LLRPControl.CtrlState.Running, 10000))
        Assert.True(StationTests.WaitUntil(Function() StationTests.Count(mReader, "reader: ENABLE_ROSPEC 14220") = 2, 3000))
        See(2, TID_B, -50)
        Assert.True(StationTests.WaitUntil(Function() TagCount() = 1, 3000))
    End Sub

    Private Sub See(Antenna As Integer, TID As String, RSSI As Integer)
        mReader.SeeTag(String.Format("{0} 3000 {1} {2} {3}", Antenna, EPC, TID, RSSI))
    End Sub

    Private Function TagCount() As Integer
        SyncLock mTags
            Return mTags.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns a copy, so callers can enumerate it while the handler keeps adding states.
    ''' </summary>
    Private Function States() As List(Of LLRPControl.CtrlState)
        SyncLock mStates
            Return mStates.ToList()
        End SyncLock
    End Function
End Class
