Imports Xunit
Imports DrabeVia.Zenvilix.ScanningDockDoors
Imports StandIns

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' SystemManager as the service runs it, against the reader, G400 and core stand-ins (the core port is in App.config).
Public Class StationTests
    Implements IDisposable

    ''' <summary>
    ''' The fields read, in order, as antenna, PC word, EPC body, TID and RSSI. The expected core
    ''' lines bear this out: antennas 1 and 2, the EPC printed as the PC joined to the body, and
    ''' RSSI -55 and -60. The first tag decodes as IdType 2 UnitId 15, while the second is a plain
    ''' EPC and logs IdType 0 UnitId 0.
    ''' </summary>
    Private Const ZenvilixTag As String = "1 4108 0000000000000000000000008000000F E2801160200012345678 -55"
    Private Const PlainTag As String = "2 3000 E2000017221101441890ABCD E2801160200099999999 -60"

    Private Class TestManager
        Inherits SystemManager

        Public Sub Send(EventCode As SysEventCode, Data As Object)
            SendEvent(EventCode, Data)
        End Sub

        Public ReadOnly Property State As RunState
            Get
                Return mCurState
            End Get
        End Property
    End Class

    Private Reader, Board, Core As StandIn
    Private Mgr As TestManager
    ' The station writes its settings file: the tests put back what was there.
    Private ReadOnly SettingsFile As String = IO.Path.Combine(GlobalFunctions.LocalAppDataPath, "ApplicationConfig.json")
    ''' <summary>
    ''' Read when the instance is built. xUnit builds a new instance for each test, so every test
    ''' captures the file as it stood before it ran. Dispose writes that text back, or deletes the
    ''' file if there was none.
    ''' </summary>
    Private ReadOnly SavedSettings As String = If(IO.File.Exists(SettingsFile), IO.File.ReadAllText(SettingsFile), Nothing)

    Private Sub Start(Optional StationName As String = "Dock_Door_1", Optional Key As String = "37017091234002237185286", Optional ReaderOn As Boolean = True)
        Dim Station As New StationData With {.ActivationKey = Key, .StationName = StationName, .DuplicateTime = 1,
            .ReaderSerial = "370170912340", .ReaderMAC = "00-16-25-12-34-56", .ReaderPort = 15284, .G400Port = 15220, .CorePort = 15221}
        ' The tests later expect portals Dock_1_In/Dock_1_Out, user ids 1/2 and power 30.00 dBm to
        ' come from these two rows.
        Station.Antennas.Add({"1", "1", "Dock_1_In", "1", "30", "-70"})
        Station.Antennas.Add({"2", "2", "Dock_1_Out", "1", "30", "-70"})
        Reader = New ReaderStandIn(Station)
        If ReaderOn Then Reader.Start(Station.ReaderPort)
        Board = New G400StandIn()
        Board.Start(Station.G400Port)
        Core = New CoreStandIn(Station)
        Core.Start(Station.CorePort)
        App.Configuration.Impinj_Reader_Address = "127.0.0.1:15284"
        App.Configuration.UserG400 = True
        App.Configuration.G400IPAddress = "127.0.0.1"
        App.Configuration.G400IPPort = 15220
        App.Configuration.RFID_ReaderMode = "MaxMiller"
        App.Configuration.RFID_SearchMode = "Dual_Target"
        App.Configuration.RFID_Session = "Session2"
        ' mCoreCtrl is reached through the class, so it is shared. It is cleared before each new
        ' manager so that a core controller from an earlier test does not carry over.
        SystemManager.mCoreCtrl = Nothing
        Mgr = New TestManager()
        Mgr.Start()
    End Sub

    Private Sub StartRunning(Optional StationName As String = "Dock_Door_1")
        Start(StationName)
        Assert.True(Reader.WaitFor("ENABLE_ROSPEC 14220", 15000))
        Assert.True(WaitUntil(Function() Mgr.State = SystemManager.RunState.Running))
    End Sub

    ''' <summary>
    ''' Polls every 50 ms until the condition holds or the deadline passes, then checks once more
    ''' and returns that result. A condition that turns true right at the deadline therefore still
    ''' counts.
    ''' </summary>
    Friend Shared Function WaitUntil(Condition As Func(Of Boolean), Optional Timeout_ms As Integer = 10000) As Boolean
        Dim Deadline As Date = Now.AddMilliseconds(Timeout_ms)
        While Not Condition() AndAlso Now < Deadline
            Threading.Thread.Sleep(50)
        End While
        Return Condition()
    End Function

    ''' <summary>
    ''' Each helper here locks Target.Lines before touching it. Clearing marks a point in the test,
    ''' so later LastLine and Count calls see only lines logged after it.
    ''' </summary>
    Private Shared Sub Clear(Target As StandIn)
        SyncLock Target.Lines
            Target.Lines.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Falls back to "" when no line matches, so callers can chain EndsWith without a null check.
    ''' </summary>
    Private Shared Function LastLine(Target As StandIn, Text As String) As String
        SyncLock Target.Lines
            Return If(Target.Lines.LastOrDefault(Function(l) l.Contains(Text)), "")
        End SyncLock
    End Function

    ''' <summary>
    ''' Counts only lines that end with Text; a line holding it elsewhere is not counted.
    ''' </summary>
    Friend Shared Function Count(Target As StandIn, Text As String) As Integer
        SyncLock Target.Lines
            Return Target.Lines.Where(Function(l) l.EndsWith(Text)).Count()
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Mgr.ShutdownWithWait(20000)
        Reader.Stop()
        Board.Stop()
        Core.Stop()
        If SavedSettings Is Nothing Then IO.File.Delete(SettingsFile) Else IO.File.WriteAllText(SettingsFile, SavedSettings)
    End Sub

    ''' <summary>
    ''' Expected sequence: amber at startup, then green once reads are enabled, then red with the
    ''' buzzer when the reader goes away, then green again after it returns, and finally green and
    ''' red both off after shutdown.
    ''' </summary>
    <Fact>
    Public Sub ReaderStatesShowAsLights()
        Start()
        Assert.True(Board.WaitFor("channel 1 (amber) on", 10000))
        Assert.True(Board.WaitFor("channel 0 (green) on", 15000))
        Assert.True(Reader.WaitFor("ENABLE_ROSPEC", 15000))
        Clear(Board)
        Reader.Stop()
        Assert.True(Board.WaitFor("channel 2 (red) on", 10000))
        Assert.True(Board.WaitFor("channel 3 (buzzer) on", 1000))
        Clear(Board)
        Clear(Reader)
        Reader.Start(15284)
        Assert.True(Board.WaitFor("channel 0 (green) on", 15000))
        Assert.True(Reader.WaitFor("ENABLE_ROSPEC 14220", 15000))
        Clear(Board)
        Mgr.ShutdownWithWait(20000)
        Assert.True(WaitUntil(Function() LastLine(Board, "channel 0 (green)").EndsWith("off") AndAlso LastLine(Board, "channel 2 (red)").EndsWith("off")))
    End Sub

    <Fact>
    Public Sub TagsAreLoggedAtTheCoreOncePerDuplicateTime()
        StartRunning()
        Assert.True(Core.WaitFor("station status Dock_Door_1", 1000))
        ' Power 30.00 comes from the antenna rows, and session 2 and Dual_Target from the
        ' App.Configuration values set in Start.
        Assert.True(Reader.WaitFor("antennas 1,2 tid on power 30.00,30.00 dBm mode 4 session 2 search Dual_Target", 1000))
        DirectCast(Reader, ReaderStandIn).SeeTag(ZenvilixTag)
        Assert.True(Core.WaitFor("antenna 1 portal Dock_1_In TID", 5000))
        Assert.Contains("EPC 41080000000000000000000000008000000F IdType 2 UnitId 15 RSSI -55", LastLine(Core, "observation"))
        DirectCast(Reader, ReaderStandIn).SeeTag(PlainTag)
        Assert.True(Core.WaitFor("antenna 2 portal Dock_1_Out", 5000))
        Assert.Contains("EPC 3000E2000017221101441890ABCD IdType 0 UnitId 0 RSSI -60", LastLine(Core, "observation"))
        ' Again within the duplicate time: not logged; after it: logged.
        Clear(Core)
        DirectCast(Reader, ReaderStandIn).SeeTag(ZenvilixTag)
        Assert.False(Core.WaitFor("observation", 600))
        ' The station's DuplicateTime is 1. The first repeat falls inside it, so the 600 ms wait
        ' finds nothing. The next repeat comes after 600 + 600 ms, about 1.2 s after the earlier
        ' read, and is logged.
        Threading.Thread.Sleep(600)
        DirectCast(Reader, ReaderStandIn).SeeTag(ZenvilixTag)
        Assert.True(Core.WaitFor("IdType 2 UnitId 15", 5000))
    End Sub

    <Fact>
    Public Sub TagOnAnAntennaTheStationLacksIsDropped()
        StartRunning()
        Dim Epc = RenleTro.RFID.EPCglobal.TDS.EPCEncodingFactory.Create(&H3000US, {&HE200US, &H17US, &H2211US, &H144US, &H1890US, &HABCDUS})
        Dim Tag As New LLRPControl.TagActivity(Epc, 3, -60, New ArrayList({&HE280US, &H1160US}))
        Clear(Core)
        Mgr.Send(SystemManager.SysEventCode.TagRead, New ArrayList({Tag}))
        Assert.False(Core.WaitFor("observation", 1000))
    End Sub

    <Fact>
    Public Sub WalkThruObservationsBlinkEntryAndExitLights()
        ' Under this station name, an antenna-1 read blinks green and amber and then settles
        ' green. An antenna-2 read blinks buzzer and ready and then leaves the buzzer on.
        StartRunning("Dock_Walk_Thru")
        Clear(Board)
        DirectCast(Reader, ReaderStandIn).SeeTag(ZenvilixTag)
        Assert.True(Board.WaitFor("channel 0 (green) flashing", 5000))
        Assert.True(Board.WaitFor("channel 1 (amber) flashing", 1000))
        Assert.True(Board.WaitFor("channel 0 (green) on", 5000))
        DirectCast(Reader, ReaderStandIn).SeeTag(PlainTag)
        Assert.True(Board.WaitFor("channel 3 (buzzer) flashing", 5000))
        Assert.True(Board.WaitFor("channel 4 (ready) flashing", 1000))
        Assert.True(Board.WaitFor("channel 3 (buzzer) on", 5000))
    End Sub

    <Fact>
    Public Sub KeyTheCoreRefusesFaultsTheStation()
        Start(Key:="0000")
        Assert.True(Core.WaitFor("authentication refused, key 37017091234002237185286", 15000))
        Assert.True(WaitUntil(Function() Mgr.State = SystemManager.RunState.Fault))
        Assert.True(WaitUntil(Function() LastLine(Board, "channel 2 (red)").EndsWith("on")))
        Assert.False(Reader.WaitFor("ENABLE_ROSPEC", 500))
    End Sub

    <Fact>
    Public Sub ReaderSettingsChangedReprogramsTheStationAntennas()
        StartRunning()
        ' Emptied first, so the wait below passes only once reprogramming writes the portal names
        ' back, joined with "/" in antenna order.
        App.Configuration.AntPortal = ""
        Clear(Reader)
        Mgr.Send(SystemManager.SysEventCode.ReaderSettingsChanged, Nothing)
        Assert.True(Reader.WaitFor("DISABLE_ROSPEC 14220", 5000))
        Assert.True(WaitUntil(Function() App.Configuration.AntPortal = "Dock_1_In/Dock_1_Out"))
        Assert.Equal("1/2", App.Configuration.AntUserId)
        Assert.Equal("true/true", App.Configuration.AntEnabled)
        ' Reads are enabled again with the reprogrammed antennas, and stay enabled.
        Assert.True(WaitUntil(Function() LastLine(Reader, "ROSPEC 14220").EndsWith("ENABLE_ROSPEC 14220"), 3000))
        Threading.Thread.Sleep(1000)
        Assert.Equal(1, Count(Reader, "DISABLE_ROSPEC 14220"))
        DirectCast(Reader, ReaderStandIn).SeeTag(ZenvilixTag)
        Assert.True(Core.WaitFor("IdType 2 UnitId 15", 5000))
    End Sub

    <Fact>
    Public Sub AReaderThatDoesNotAnswerInTimeIsRetriedWithOneController()
        Start(ReaderOn:=False)
        Assert.True(Board.WaitFor("channel 1 (amber) on", 10000))
        Clear(Board)
        ' With no reader listening, forcing ReaderStartupTimerExpired retries the start, and amber
        ' comes on again.
        Mgr.Send(SystemManager.SysEventCode.ReaderStartupTimerExpired, Nothing)
        Assert.True(Board.WaitFor("channel 1 (amber) on", 10000))
        Reader.Start(15284)
        Assert.True(Reader.WaitFor("ENABLE_ROSPEC 14220", 15000))
        Threading.Thread.Sleep(2000)
        ' A single IMPINJ_ENABLE_EXTENSIONS after two seconds shows one reader controller
        ' connected, not one left from each attempt.
        Assert.Equal(1, Count(Reader, "IMPINJ_ENABLE_EXTENSIONS"))
    End Sub

End Class
