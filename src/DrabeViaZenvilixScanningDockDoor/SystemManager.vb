' Runs one dock-door RFID station as a single event loop. The reader and core-server callbacks
' only log what they report, wrap it in a SysEvent and put it on the shared blocking queue.
' ThreadMain drains that queue on the manager thread, and ProcessEvent routes each event by the
' current RunState to a Handle method, which updates the shared connection flags, mCurState and
' the G400 stack lights. A connected, Idle reader leads to the core client being created. Core
' authentication loads the station, its antennas and a TagManager, and core connection then
' programs the reader antennas and enables reading. In Running, tag batches are filtered by
' TagManager and logged to the core; if the startup timer expires first, the manager faults and
' rebuilds itself.
Imports System.Threading

Imports Westwind.Utilities

Imports MELLELIO.CabineTrack.TagStructure
Imports RenleTro
Imports RenleTro.Configuration
Imports RenleTro.Logger
Imports RenleTro.Utility
Imports RenleTro.Threading

Imports RenleTro.RFID.EPCglobal.Utility
Imports RenleTro.RFID.Impinj

Imports RenleTro.CabineTrack.Zenvilix
Imports RenleTro.CabineTrack.Zenvilix.Core


Public Class SystemManager
    Inherits ThreadManager


#Region "Internal Declarations"

    Protected Const DISPLAY_STATUS_TIME As Integer = 1000
    Protected Const ConfigFileName As String = "CabineTrack.Zenvilix.ScanningDockDoors.xml"
    ''' <summary>
    ''' Bounds each wait in ThreadMain, so the loop rechecks the queue and the shutdown event at
    ''' least every 500 ms; InitManager also passes it to the BlockingQueue constructor.
    ''' </summary>
    Protected Const WakeUpInterval_ms As Integer = 500
    Protected Const MaxMsgHistoryCount As Integer = 100


    ''' <summary>
    ''' Pairs an event code with an optional payload. The Handle method chosen in ProcessEvent
    ''' converts Data to what it needs, such as a Boolean for connection changes, a CtrlState, an
    ''' ArrayList of tags, a CoreAuthResponse or an output number.
    ''' </summary>
    Public Class SysEvent

        Public Sub New(EventCode As SysEventCode, Data As Object)

            Me.mEventCode = EventCode
            Me.mData = Data

        End Sub

        Public ReadOnly Property EventCode As SysEventCode
            Get
                Return Me.mEventCode
            End Get
        End Property

        Public ReadOnly Property Data As Object
            Get
                Return Me.mData
            End Get
        End Property


        ''' <summary>
        ''' Reports only whether a payload is attached, for example "TagRead Data", and never the
        ''' payload's value.
        ''' </summary>
        Public Overrides Function ToString() As String

            If Me.mData Is Nothing Then
                Return Me.mEventCode.ToString()
            Else
                Return Me.mEventCode.ToString() & " Data"
            End If

        End Function

        Private mEventCode As SysEventCode
        Private mData As Object

    End Class

    ''' <summary>
    ''' Values run in order from 0. ProcessEvent has no case for Initialize, StopSystem,
    ''' InactivitySettingsChanged, NewFirmwareAvailable or ResetFault, so such events are dequeued
    ''' and dropped in every state.
    ''' </summary>
    Public Enum SysEventCode

        Initialize = 0
        ReInitialize
        ReaderStartupTimerExpired
        AuthenticationChanged
        TagRead
        StopSystem
        RFIDConnectionStatusChanged
        RFIDStatusChanged
        CoreStatusChanged
        CoreIPAddressChanged
        InactivitySettingsChanged
        ReaderSettingsChanged
        NewFirmwareAvailable
        ResetFault
        BlinkWalkThru
        StackLightON_OFF

    End Enum

    ''' <summary>
    ''' ProcessEvent dispatches on these. None has no entry there, so events are ignored until
    ''' InitManager sets Startup. The handlers in this class assign Startup, Idle, Running and
    ''' Fault, and no method of this class assigns ReaderFault.
    ''' </summary>
    Public Enum RunState
        None = 0
        Startup
        Idle
        Running
        ReaderFault
        Fault
    End Enum

    Public Class NetworkInfo

        Public Sub New(IPAdrs As String, CIDR As Byte)
            Me.IPAdrs = IPAdrs
            Me.CIDR = CIDR
        End Sub

        Public IPAdrs As String
        Public CIDR As Byte

    End Class

    ''' <summary>
    ''' Wraps a target state. While the shared mStateChangeReq holds one, ProcessEvent drops every
    ''' event it dequeues.
    ''' </summary>
    Public Class StateChangeRequest

        Public Sub New(NewState As RunState)
            Me.mNewState = NewState
        End Sub

        Public ReadOnly Property NewState As RunState
            Get
                Return Me.mNewState
            End Get
        End Property


        Public Overrides Function ToString() As String
            Return Me.mNewState.ToString()
        End Function

        Private mNewState As RunState

    End Class

    ''' <summary>
    ''' Formats the message once, at construction, with String.Format. A format string that refers
    ''' to more placeholders than the parameters supplied therefore throws here rather than when the
    ''' error is logged.
    ''' </summary>
    Public Class EventError

        Public Sub New(Format As String, ParamArray Params As Object())
            Me.mMsg = String.Format(Format, Params)
        End Sub

        Public ReadOnly Property Msg As String
            Get
                Return Me.mMsg
            End Get
        End Property


        Public Overrides Function ToString() As String
            Return Me.mMsg
        End Function

        Private mMsg As String

    End Class

    ''' <summary>
    ''' Stack-light channels 0 to 3 and board LEDs from 10, so BOARD_2 is 11. OnStateEntry passes
    ''' these to G400_IO.LED_OnOff.
    ''' </summary>
    Public Enum LED
        SL_GREEN
        SL_AMBER
        SL_RED
        SL_AUDIBLE
        BOARD_1 = 10
        BOARD_2
    End Enum

    ''' <summary>
    ''' Output numbers 0 to 9. Walk-through blinking uses OUTPUT0 for the entry side and OUTPUT3 for
    ''' the exit side; when audio is enabled, the next number up (1 or 4) is blinked as the audible
    ''' port.
    ''' </summary>
    Public Enum OUTPUTS
        OUTPUT0
        OUTPUT1
        OUTPUT2
        OUTPUT3
        OUTPUT4
        OUTPUT5
        OUTPUT6
        OUTPUT7
        OUTPUT8
        OUTPUT9
    End Enum
    ''' <summary>
    ''' Input numbers 0 to 9, numbered like OUTPUTS.
    ''' </summary>
    Public Enum INPUTS
        INPUT0
        INPUT1
        INPUT2
        INPUT3
        INPUT4
        INPUT5
        INPUT6
        INPUT7
        INPUT8
        INPUT9
    End Enum
#End Region


#Region "Construction and Destruction"

    ''' <summary>
    ''' Runs once, before the first instance is built or any shared member is used, so
    ''' Zenvilix128Factory.Register has run before HandleTagRead converts any tag.
    ''' </summary>
    Shared Sub New()
        Zenvilix128Factory.Register()
    End Sub

    ''' <summary>
    ''' Builds only what InitManager does not rebuild. This is the startup-timer callback, reused by
    ''' every CreateCtrlThreads call, and the stack-light timer, which is created disarmed with both
    ''' times Infinite until ProcessEvent arms it.
    ''' </summary>
    Public Sub New()
        cb_ReaderStartupExpire = New TimerCallback(AddressOf ReaderStartupTimer_Expired)
        tmrStackLightOn = New System.Threading.Timer(New TimerCallback(AddressOf tmrStackLightOn_Callback), Nothing, Timeout.Infinite, Timeout.Infinite)
        StnAntenna = New Dictionary(Of String, String)
        StnAntennas = New ArrayList
        mLoggedTidPortals = New List(Of String)
    End Sub

#End Region


#Region "Configuration Properties"


    Public Overrides ReadOnly Property Name As String
        Get
            Return "SystemManager"
        End Get
    End Property


    ''' <summary>
    ''' Setting the address or port writes the configuration at once. The next four properties only
    ''' change the in-memory configuration and are saved by a later App.Configuration.Write, such as
    ''' the one in HandleCoreAuthChange. The RFID values are read by CreateCtrlThreads, so a change
    ''' takes effect at the next initialisation.
    ''' </summary>
    Public Property HostServerIPAdrs() As String
        Get
            Return (App.Configuration.HostServerIPAdrs)
        End Get
        Set(ByVal Value As String)
            App.Configuration.HostServerIPAdrs = Value
            App.Configuration.Write()
        End Set
    End Property

    Public Property HostServerPort() As Integer
        Get
            Return (App.Configuration.HostServerPort)
        End Get
        Set(ByVal Value As Integer)
            App.Configuration.HostServerPort = Value
            App.Configuration.Write()
        End Set
    End Property

    Public Property TransferScanTimeOut_Sec() As Integer
        Get
            Return (App.Configuration.TransferScanTimeout_sec)
        End Get
        Set(ByVal Value As Integer)
            App.Configuration.TransferScanTimeout_sec = Value
        End Set
    End Property

    Public Property RFID_ReaderMode() As String
        Get
            Return (App.Configuration.RFID_ReaderMode)
        End Get
        Set(ByVal Value As String)
            App.Configuration.RFID_ReaderMode = Value
        End Set
    End Property

    Public Property RFID_SearchMode() As String
        Get
            Return (App.Configuration.RFID_SearchMode)
        End Get
        Set(ByVal Value As String)
            App.Configuration.RFID_SearchMode = Value
        End Set
    End Property
    ''' <summary>
    ''' Typed Object, but CreateCtrlThreads compares it with strings such as "Session2", and any
    ''' other value falls back to Session1.
    ''' </summary>
    Public Property RFID_Session() As Object
        Get
            Return (App.Configuration.RFID_Session)
        End Get
        Set(ByVal Value As Object)
            App.Configuration.RFID_Session = Value
        End Set
    End Property
#End Region


#Region "State Management"


    ''' <summary>
    ''' Shared, so every instance and the shared RunStateAsString see the same state. Most handlers
    ''' assign mCurState directly, which skips ChangeState and OnStateEntry, so those handlers set
    ''' the stack lights themselves.
    ''' </summary>
    Protected Shared mCurState As RunState = RunState.None
    Protected Shared mPrevState As RunState = RunState.None

    ''' <summary>
    ''' Any value other than Nothing makes ProcessEvent ignore incoming events until it is cleared.
    ''' </summary>
    Protected Shared mStateChangeReq As StateChangeRequest = Nothing
    ''' <summary>
    ''' ProcessEvent clears this before each event it dispatches.
    ''' </summary>
    Protected Shared mEventError As EventError = Nothing


    ''' <summary>
    ''' Derives a run state from the reader and core flags and passes it to ChangeState. The reader
    ''' text is "" when the reader is disconnected or only Constructed, "Connected" for Idle or any
    ''' running control state, and "ReaderNotReady" for Faulted or Stopped. Example: a connected,
    ''' Running reader with an authenticated, connected core gives Connected/Connected and so
    ''' Running. A connected reader with an unauthenticated core gives CoreNotAuthorized, which
    ''' matches no rule, so the state is left as it is.
    ''' </summary>
    Private Sub EvaluateRunState()

        Try

            ' Starting from the current state means any combination that matches no rule below
            ' keeps the present state.
            Dim NewState As RunState = Me.mCurState
            Dim NewRdrState As String = ""
            Dim NewCoreState As String = ""


            If Me.ReaderIsConnected Then

                If Me.ReaderCtrlState = LLRPControl.CtrlState.Constructed Then

                    NewRdrState = ""

                ElseIf Me.ReaderCtrlState = LLRPControl.CtrlState.Idle Or
                    Me.ReaderCtrlState = LLRPControl.CtrlState.Running Or
                    Me.ReaderCtrlState = LLRPControl.CtrlState.RunningMusterScan Or
                    Me.ReaderCtrlState = LLRPControl.CtrlState.RunningQuickScan Then

                    NewRdrState = "Connected"

                ElseIf Me.ReaderCtrlState = LLRPControl.CtrlState.Faulted _
                    Or Me.ReaderCtrlState = LLRPControl.CtrlState.Stopped Then

                    NewRdrState = "ReaderNotReady"

                End If

            Else

                If Not NewRdrState = "" Then
                    NewRdrState = "ReaderNotReady"
                End If

            End If


            If NewRdrState = "Connected" Then

                If NewCoreState = "" Then

                    ' The core text is only worked out when the reader is usable, so a faulted
                    ' reader leaves the core text empty.
                    If Me.CoreIsAuthenticated And Me.CoreIsConnected Then
                        NewCoreState = "Connected"
                    ElseIf Me.CoreIsAuthenticated And Not Me.CoreIsConnected Then
                        NewCoreState = "CoreNotReady"
                    ElseIf Not Me.CoreIsAuthenticated Then
                        NewCoreState = "CoreNotAuthorized"
                    End If

                Else

                    If Me.CoreIsAuthenticated And Me.CoreIsConnected Then
                        NewCoreState = "Connected"
                    Else
                        NewCoreState = "CoreNotReady"
                    End If

                End If

            End If

            ' The first match wins. A disconnected or only-constructed reader gives Startup, and a
            ' faulted or stopped reader gives Fault before the core is considered.
            If NewRdrState = "" And NewCoreState = "" Then
                NewState = RunState.Startup
            ElseIf NewRdrState = "Connected" And NewCoreState = "" Then
                NewState = RunState.Idle
            ElseIf NewRdrState = "ReaderNotReady" Then
                NewState = RunState.Fault
            ElseIf NewCoreState = "CoreNotReady" Then
                NewState = RunState.Fault
            ElseIf NewCoreState = "Connected" And NewRdrState = "Connected" Then
                NewState = RunState.Running
            End If

            ' ChangeState does nothing when NewState equals the current state.
            ChangeState(NewState)

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.LEV_ERROR,
                             "Exception detected in CoreStatus_Changed: {0}",
                             ex)
        End Try

    End Sub

    ''' <summary>
    ''' ProcessEvent sets these True when the entry side (OUTPUT0) or the exit side has been
    ''' blinked. Nothing in this class sets them back to False, so each time the timer fires it
    ''' turns on every side marked so far.
    ''' </summary>
    Protected StackLight_EnterIsOff As Boolean
    Protected StackLight_ExitIsOff As Boolean
    Protected tmrStackLightOn As System.Threading.Timer
    ''' <summary>
    ''' Runs on a thread-pool thread, not the manager thread, 1600 ms after the last walk-through
    ''' blink. It disarms the timer first so it fires once per arming, then switches on the output
    ''' of each marked side, for example output 3 again after an exit-side blink.
    ''' </summary>
    Protected Sub tmrStackLightOn_Callback()
        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "tmrStackLightOn.ElapsedStackLight_EnterIsOff: {0}", Me.StackLight_EnterIsOff.ToString)
        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "tmrStackLightOn.ElapsedStackLight_ExitIsOff: {0}", Me.StackLight_ExitIsOff.ToString)
        Me.tmrStackLightOn.Change(Timeout.Infinite, Timeout.Infinite)
        If Me.StackLight_EnterIsOff Then
            Me.HandleStackLight_WalkThru(SystemManager.SysEventCode.StackLightON_OFF, OUTPUTS.OUTPUT0)
        End If
        If Me.StackLight_ExitIsOff Then
            Me.HandleStackLight_WalkThru(SystemManager.SysEventCode.StackLightON_OFF, OUTPUTS.OUTPUT3)
        End If

    End Sub

    ''' <summary>
    ''' With BlinkWalkThru it blinks the given output through Blink and, when UseAudio is set, also
    ''' blinks the output one number higher. Any other code switches the output on through
    ''' LED_OnOff. Example: OutPut 3 blinks output 3 and, with audio, output 4. With no G400
    ''' controller, or if the controller throws, the exception is logged and not passed on.
    ''' </summary>
    Protected Sub HandleStackLight_WalkThru(ByVal Evnt As SystemManager.SysEventCode, ByVal OutPut As Integer)

        Try
            AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "G400_IOCtrl SysEvent.OutPut: {0}", Evnt.ToString)
            Select Case Evnt

                Case SysEventCode.BlinkWalkThru
                    AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "Blink OutPut {0}", OutPut.ToString)
                    mG400_IOCtrl.Blink(OutPut, 250, 250, 3)
                    If App.Configuration.UseAudio Then
                        ' The audible port is taken as the next output number, so OUTPUT0 pairs
                        ' with output 1 and OUTPUT3 with output 4.
                        Dim audiblePort As Integer = OutPut + 1
                        mG400_IOCtrl.Blink(audiblePort, 500, 500, 1)
                    End If

                Case Else
                    AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "Set OnOff OutPut {0}", OutPut.ToString)
                    mG400_IOCtrl.LED_OnOff(OutPut, "On")

            End Select

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.LEV_ERROR,
                                            "SystemManager.HandleStackLightOnOff Exception detected: {0}",
                                            ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the exit and entry hooks only on a real change, recording the old state in mPrevState
    ''' between them. An exception in either hook is logged, and can leave mCurState already updated
    ''' with the entry actions incomplete.
    ''' </summary>
    Protected Sub ChangeState(NewState As RunState)

        AppLogger.LogMsgUncond(LogLevel.LEV_ERROR,
                            "SystemManager.ChangeState Initiated : {0}",
                            NewState)

        If Not Me.mCurState = NewState Then

            Try

                OnStateExit(Me.mCurState)
                Me.mPrevState = Me.mCurState

                Me.mCurState = NewState

                OnStateEntry(Me.mCurState)

            Catch ex As Exception
                AppLogger.LogMsgUncond(LogLevel.LEV_ERROR,
                                                "Exception detected in SystemManager.ChangeState: {0}",
                                                ex)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Picks a stack-light pattern for the new state. When the station name is empty, it drives
    ''' only the green and audible channels, with "On" for Running and "OnOff" otherwise. With a
    ''' named station it calls the matching LED_ pattern method. With no G400 controller, nothing is
    ''' done, and any exception is logged.
    ''' </summary>
    Protected Sub OnStateEntry(EnteringState As RunState)

        Try
            AppLogger.LogMsgUncond(LogLevel.LEV_TRACE,
                                            "SystemManager.OnStateEntry : {0}",
                                            EnteringState)

            Select Case EnteringState

                Case RunState.Startup
                    If Not mG400_IOCtrl Is Nothing Then
                        If mCoreCurrStation.Name = "" Then
                            mG400_IOCtrl.LED_OnOff(SystemManager.LED.SL_GREEN, "OnOff")
                            mG400_IOCtrl.LED_OnOff(SystemManager.LED.SL_AUDIBLE, "OnOff")
                        Else
                            mG400_IOCtrl.LED_Startup()
                        End If
                    End If

                Case RunState.None
                    If Not mG400_IOCtrl Is Nothing Then
                        If mCoreCurrStation.Name = "" Then
                            mG400_IOCtrl.LED_OnOff(SystemManager.LED.SL_GREEN, "OnOff")
                            mG400_IOCtrl.LED_OnOff(SystemManager.LED.SL_AUDIBLE, "OnOff")
                        Else
                            ' For None, LED_Off runs last in either branch, so the outputs always
                            ' end switched off.
                            mG400_IOCtrl.LED_Off()
                        End If
                        mG400_IOCtrl.LED_Off()
                    End If

                Case RunState.Idle
                    If Not mG400_IOCtrl Is Nothing Then
                        If mCoreCurrStation.Name = "" Then
                            mG400_IOCtrl.LED_OnOff(SystemManager.LED.SL_GREEN, "OnOff")
                            mG400_IOCtrl.LED_OnOff(SystemManager.LED.SL_AUDIBLE, "OnOff")
                        Else
                            mG400_IOCtrl.LED_Idle()
                        End If
                    End If

                Case RunState.Running
                    If Not mG400_IOCtrl Is Nothing Then
                        If mCoreCurrStation.Name = "" Then
                            AppLogger.LogMsgUncond(LogLevel.LEV_TRACE,
                                            "SystemManager.OnStateEntry : {0}")
                            mG400_IOCtrl.LED_OnOff(SystemManager.LED.SL_GREEN, "On")
                            mG400_IOCtrl.LED_OnOff(SystemManager.LED.SL_AUDIBLE, "On")
                        Else
                            mG400_IOCtrl.LED_Running()
                        End If
                    End If

                Case RunState.ReaderFault
                    If Not mG400_IOCtrl Is Nothing Then
                        If mCoreCurrStation.Name = "" Then
                            mG400_IOCtrl.LED_OnOff(SystemManager.LED.SL_GREEN, "OnOff")
                            mG400_IOCtrl.LED_OnOff(SystemManager.LED.SL_AUDIBLE, "OnOff")
                        Else
                            mG400_IOCtrl.LED_Faulted()
                        End If
                    End If

                Case RunState.Fault
                    If Not mG400_IOCtrl Is Nothing Then
                        If mCoreCurrStation.Name = "" Then
                            mG400_IOCtrl.LED_OnOff(SystemManager.LED.SL_GREEN, "OnOff")
                            mG400_IOCtrl.LED_OnOff(SystemManager.LED.SL_AUDIBLE, "OnOff")
                        Else
                            mG400_IOCtrl.LED_Faulted()
                        End If
                    End If

            End Select

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.LEV_ERROR,
                                            "SystemManager.OnStateEntry Exception detected: {0}",
                                            ex)
        End Try

    End Sub

    ''' <summary>
    ''' Empty hook that ChangeState calls before the state is replaced.
    ''' </summary>
    Protected Sub OnStateExit(ExitingState As RunState)

    End Sub


#End Region

#Region "System Events"


    ''' <summary>
    ''' Queue between the reader and core callbacks and ThreadMain. Every InitManager call replaces
    ''' it with a new queue.
    ''' </summary>
    Protected Shared mSysEventQueue As BlockingQueue(Of SysEvent)
    ''' <summary>
    ''' One-shot timer created by CreateCtrlThreads. It is stopped when the reader connects or when
    ''' its expiry is handled.
    ''' </summary>
    Protected Shared mReaderStartupTimer As System.Threading.Timer


    ''' <summary>
    ''' Both overloads may be called from any thread, including controller and timer threads. The
    ''' event is handled later, on the manager thread, by ProcessEvent.
    ''' </summary>
    Protected Sub SendEvent(EventCode As SysEventCode, Data As Object)
        mSysEventQueue.TryEnqueue(New SysEvent(EventCode, Data))
    End Sub

    Protected Sub SendEvent(Ev As SysEvent)
        mSysEventQueue.TryEnqueue(Ev)
    End Sub


#End Region


#Region "Thread Management"


    ''' <summary>
    ''' Builds the manager, then loops until shutdown. Every queued event is drained before the
    ''' shutdown check, so events queued before the shutdown request are still processed. The loop
    ''' then blocks until the shutdown event or the queue's handle signals, or 500 ms pass. Every
    ''' outcome simply loops back, and after the loop ShutdownManager releases the controllers.
    ''' </summary>
    Protected Overrides Sub ThreadMain()

        Me.InitManager()

        ' Index 0 is the shutdown event and index 1 is the queue's handle, matching the Case
        ' numbers below. WaitAny returns WaitHandle.WaitTimeout when neither signals.
        Dim WhatHappened As WaitHandle() = {Me.ShutdownEvent, Me.mSysEventQueue.WaitDequeue}

        Dim Quit As Boolean = False
        Dim WaitResult As Integer = -1
        ' The loop ends only when ShutdownEvent is set and Quit becomes True.
        While Not Quit

            ' An exception while dequeuing or waiting is logged, and the loop carries on instead
            ' of ending the thread.
            Try

                'This first section will process any events in the queue until it is empty.
                While Not Me.mSysEventQueue.IsEmpty
                    Me.ProcessEvent(Me.mSysEventQueue.Dequeue())
                End While

                ' A zero timeout polls the shutdown event without blocking.
                If Me.ShutdownEvent.WaitOne(0, False) Then
                    Quit = True

                Else

                    WaitResult = WaitHandle.WaitAny(WhatHappened, WakeUpInterval_ms, False)

                    Select Case WaitResult
                        Case 0
                            'Shutdown Event
                        Case 1
                            'Sys Event to process
                        Case 2

                    End Select

                End If

            Catch ex As Exception
                AppLogger.LogMsgUncond(LogLevel.LEV_ERROR,
                                    "Exception detected in SystemManager.ThreadMain: {0}",
                                    ex)
            End Try

        End While

        Me.ShutdownManager()

    End Sub

    ''' <summary>
    ''' Routes an event by the current state. Every dispatching state handles connection, reader
    ''' status, core status, settings, address and authentication events. TagRead is handled only in
    ''' Running, ReaderFault and Fault, startup-timer expiry only in Startup and ReaderFault, and
    ''' walk-through light events only in Running. Any other pairing is dropped, and a handler
    ''' exception is logged at info level with the event code.
    ''' </summary>
    Protected Sub ProcessEvent(Ev As SysEvent)

        Try

            ' While a state change request is pending, the event is discarded rather than held
            ' back.
            If mStateChangeReq Is Nothing Then
                mEventError = Nothing
                Select Case mCurState
                    Case RunState.Startup
                        Select Case Ev.EventCode
                            Case SysEventCode.ReaderStartupTimerExpired
                                Me.HandleReaderStartupTimeExpired()
                            Case SysEventCode.RFIDConnectionStatusChanged
                                Me.HandleReaderConnectionStatusChanged(Ev.Data)
                            Case SysEventCode.RFIDStatusChanged
                                Me.HandleReaderStatusChange(Ev.Data)
                            Case SysEventCode.CoreStatusChanged
                                Me.HandleCoreStatusChange(Ev.Data)
                            Case SysEventCode.ReaderSettingsChanged
                                Me.HandleReaderSettingsChanged(Ev.Data)
                            Case SysEventCode.CoreIPAddressChanged
                                Me.HandleCoreIPAddressChanged(Ev.Data)
                            Case SysEventCode.AuthenticationChanged
                                Me.HandleCoreAuthChange(Ev.Data)
                        End Select

                    Case RunState.Idle
                        Select Case Ev.EventCode
                            ' Both codes are accepted and ignored while Idle, so a late
                            ' startup-timer expiry does not reinitialise an Idle system.
                            Case SysEventCode.ReInitialize
                            Case SysEventCode.ReaderStartupTimerExpired
                            Case SysEventCode.RFIDConnectionStatusChanged
                                Me.HandleReaderConnectionStatusChanged(Ev.Data)
                            Case SysEventCode.RFIDStatusChanged
                                Me.HandleReaderStatusChange(Ev.Data)
                            Case SysEventCode.CoreStatusChanged
                                Me.HandleCoreStatusChange(Ev.Data)
                            Case SysEventCode.ReaderSettingsChanged
                                Me.HandleReaderSettingsChanged(Ev.Data)
                            Case SysEventCode.CoreIPAddressChanged
                                Me.HandleCoreIPAddressChanged(Ev.Data)
                            Case SysEventCode.AuthenticationChanged
                                Me.HandleCoreAuthChange(Ev.Data)
                        End Select

                    Case RunState.Running
                        Select Case Ev.EventCode
                            Case SysEventCode.TagRead
                                Me.HandleTagRead(Ev.Data)
                            Case SysEventCode.RFIDConnectionStatusChanged
                                Me.HandleReaderConnectionStatusChanged(Ev.Data)
                            Case SysEventCode.RFIDStatusChanged
                                Me.HandleReaderStatusChange(Ev.Data)
                            Case SysEventCode.CoreStatusChanged
                                Me.HandleCoreStatusChange(Ev.Data)
                            Case SysEventCode.ReaderSettingsChanged
                                Me.HandleReaderSettingsChanged(Ev.Data)
                            Case SysEventCode.CoreIPAddressChanged
                                Me.HandleCoreIPAddressChanged(Ev.Data)
                            Case SysEventCode.AuthenticationChanged
                                Me.HandleCoreAuthChange(Ev.Data)
                            ' Data holds the output number. The light is blinked, then the
                            ' stack-light timer is rearmed for 1600 ms, which pushes back the
                            ' restore on each new blink, and the side is marked. OUTPUT0 marks the
                            ' entry side and any other output marks the exit side. A payload that
                            ' cannot be converted to Integer is logged as a warning.
                            Case SysEventCode.BlinkWalkThru, SysEventCode.StackLightON_OFF
                                Try
                                    Dim OutPut As Integer = Ev.Data
                                    AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "SystemManager.ProcessEvent.OutPut: {0}", OutPut.ToString)
                                    Me.HandleStackLight_WalkThru(Ev.EventCode, OutPut)
                                    Me.tmrStackLightOn.Change(1600, 1600)

                                    If OutPut = OUTPUTS.OUTPUT0 Then
                                        StackLight_EnterIsOff = True
                                    Else
                                        StackLight_ExitIsOff = True
                                    End If
                                    AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "SystemManager.ProcessEvent.StackLight_EnterIsOff: {0}", Me.StackLight_EnterIsOff.ToString)
                                    AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "SystemManager.ProcessEvent.StackLight_ExitIsOff: {0}", Me.StackLight_ExitIsOff.ToString)
                                Catch ex As Exception
                                    AppLogger.LogMsgUncond(LogLevel.LEV_WARN, "SystemManager.ProcessEvent receiving BlinkWalkThru Errror {0}", ex.Message)
                                End Try

                        End Select

                    Case RunState.ReaderFault
                        Select Case Ev.EventCode
                            Case SysEventCode.TagRead
                                Me.HandleTagRead(Ev.Data)
                            Case SysEventCode.ReaderStartupTimerExpired
                                Me.HandleReaderStartupTimeExpired()
                            Case SysEventCode.RFIDConnectionStatusChanged
                                Me.HandleReaderConnectionStatusChanged(Ev.Data)
                            Case SysEventCode.RFIDStatusChanged
                                Me.HandleReaderStatusChange(Ev.Data)
                            Case SysEventCode.CoreStatusChanged
                                Me.HandleCoreStatusChange(Ev.Data)
                            Case SysEventCode.ReaderSettingsChanged
                                Me.HandleReaderSettingsChanged(Ev.Data)
                            Case SysEventCode.CoreIPAddressChanged
                                Me.HandleCoreIPAddressChanged(Ev.Data)
                            Case SysEventCode.AuthenticationChanged
                                Me.HandleCoreAuthChange(Ev.Data)
                        End Select

                    Case RunState.Fault
                        Select Case Ev.EventCode

                            Case SysEventCode.TagRead
                                Me.HandleTagRead(Ev.Data)

                            Case SysEventCode.RFIDConnectionStatusChanged
                                Me.HandleReaderConnectionStatusChanged(Ev.Data)
                            Case SysEventCode.RFIDStatusChanged
                                Me.HandleReaderStatusChange(Ev.Data)
                            Case SysEventCode.CoreStatusChanged
                                Me.HandleCoreStatusChange(Ev.Data)
                            Case SysEventCode.ReaderSettingsChanged
                                Me.HandleReaderSettingsChanged(Ev.Data)
                            Case SysEventCode.CoreIPAddressChanged
                                Me.HandleCoreIPAddressChanged(Ev.Data)
                            Case SysEventCode.AuthenticationChanged
                                Me.HandleCoreAuthChange(Ev.Data)
                        End Select
                End Select

            End If
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.LEV_INFO, "Exception generated handling Event[" & Ev.EventCode.ToString & "] exception: " + ex.Message)
        End Try
    End Sub


#End Region


#Region "Extended Functionality"

    ''' <summary>
    ''' Creates a new event queue before any controller exists, so the first callbacks can be
    ''' queued. The G400 controller is optional, and if creating or starting it throws, the manager
    ''' continues without one. After a 250 ms pause a running controller shows amber only; then the
    ''' state is set to Startup and the reader controller is created.
    ''' </summary>
    Protected Sub InitManager()

        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE,
                              "Initialize SystemManager Object")

        mSysEventQueue = New BlockingQueue(Of SysEvent)(WakeUpInterval_ms)

        Try
            If App.Configuration.UserG400 Then
                AppLogger.LogMsgUncond(LogLevel.LEV_TRACE,
                                "Initialize G400_IOCtrl Object: {0} IPPort:{1}",
                                App.Configuration.G400IPAddress,
                                App.Configuration.G400IPPort)
                ' G400IPAddress and G400IPPort from the configuration address the I/O controller;
                ' it is only built when UserG400 is set.
                mG400_IOCtrl = New G400_IO(App.Configuration.G400IPAddress, App.Configuration.G400IPPort)
            Else
                mG400_IOCtrl = Nothing
            End If

            If Not mG400_IOCtrl Is Nothing Then
                mG400_IOCtrl.Start()
            End If

            Thread.Sleep(250)
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.LEV_TRACE,
                                            "Exception detected on Create mG400_IOCtrl Object {0}")
            mG400_IOCtrl = Nothing
        End Try

        ' Amber alone marks the starting phase; the reader handlers later switch to green, or to
        ' red with audible.
        If Not mG400_IOCtrl Is Nothing Then
            If mG400_IOCtrl.IsRunning Then
                mG400_IOCtrl.SetAudibleState(False)
                mG400_IOCtrl.SetSLAmber(True)
                mG400_IOCtrl.SetSLRed(False)
                mG400_IOCtrl.SetSLGreen(False)
            End If
        End If

        ' Assigned directly, so OnStateEntry does not run for this Startup.
        mCurState = SystemManager.RunState.Startup

        Me.CreateCtrlThreads()

        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE,
                         "SystemManager.InitManager Object Initialization Complete")

    End Sub

    ''' <summary>
    ''' Asks the base class to stop the reader and core threads, switches the lights off and drops
    ''' the tag manager. It then detaches every handler, so late callbacks from these controllers no
    ''' longer queue events. Each controller still running is shut down and released after a 300 ms
    ''' pause. A controller that has already stopped keeps its reference, and later null checks on
    ''' mCoreCtrl still see it.
    ''' </summary>
    Protected Sub ShutdownManager()

        Try

            ThreadManager.ShutdownThreads(10000, mReaderCtrl, mCoreCtrl)

            If (Not mG400_IOCtrl Is Nothing AndAlso mG400_IOCtrl.IsRunning) Then
                mG400_IOCtrl.LED_Off()
            End If
            mTagMgr = Nothing
            ' Handlers are removed before Shutdown, so status raised while a controller stops is
            ' not queued against the rebuilt manager.
            If Not mReaderCtrl Is Nothing Then
                RemoveHandler mReaderCtrl.ConnectionStatusChanged, AddressOf Me.ReaderConnectionStatus_Changed
                RemoveHandler mReaderCtrl.StatusChange, AddressOf Me.ReaderState_Changed
                RemoveHandler mReaderCtrl.TagsObserved, AddressOf Me.ReaderTagsObserved
            End If
            If Not mCoreCtrl Is Nothing Then
                RemoveHandler mCoreCtrl.ConnectionStatusChanged, AddressOf Me.CoreConnectionStatus_Changed
                RemoveHandler mCoreCtrl.AuthenticationChanged, AddressOf Me.CoreAuth_Changed
            End If

            If (Not mReaderCtrl Is Nothing AndAlso mReaderCtrl.IsRunning) Then
                mReaderCtrl.Shutdown()
                Thread.Sleep(300)
                mReaderCtrl = Nothing
            End If

            If (Not mCoreCtrl Is Nothing AndAlso mCoreCtrl.IsRunning) Then
                mCoreCtrl.Shutdown()
                Thread.Sleep(300)
                mCoreCtrl = Nothing
            End If

            If (Not mG400_IOCtrl Is Nothing AndAlso mG400_IOCtrl.IsRunning) Then
                mG400_IOCtrl.Shutdown()
                Thread.Sleep(300)
                mG400_IOCtrl = Nothing
            End If


        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.LEV_INFO,
                            "Exception detected in SystemManager.ShutdownManager: " & ex.ToString)
        End Try

    End Sub


#End Region


#Region "Property Change Handlers"

    ''' <summary>
    ''' Writes the configuration only when the address actually differs, so a repeated event costs
    ''' no file write.
    ''' </summary>
    Protected Sub HandleCoreIPAddressChanged(CoreIPAdrs As String)
        If Not App.Configuration.HostServerIPAdrs = CoreIPAdrs Then
            App.Configuration.HostServerIPAdrs = CoreIPAdrs
            App.Configuration.Write()
        End If
    End Sub

#End Region


#Region "RFIDManager Management"

    ''' <summary>
    ''' Shared flag set True by ReaderStartupTimer_Expired on the timer thread.
    ''' </summary>
    Protected Shared mReaderCanError As Boolean = False
    ''' <summary>
    ''' These four flags are written only by the Handle methods on the manager thread and are read
    ''' by EvaluateRunState.
    ''' </summary>
    Protected ReaderIsConnected As Boolean
    Protected ReaderCtrlState As LLRPControl.CtrlState
    Protected CoreIsConnected As Boolean
    Protected CoreIsAuthenticated As Boolean

    ''' <summary>
    ''' Maps each portal index to its portal name; HandleCoreStatusChange rebuilds it.
    ''' </summary>
    Protected StnPortals As Hashtable
    ''' <summary>
    ''' Index of the portal most recently met while HandleCoreStatusChange walks the station
    ''' antennas.
    ''' </summary>
    Protected PortalCount As Integer
    ''' <summary>
    ''' Maps each AntennaID to its portal index; it is rebuilt together with StnPortals.
    ''' </summary>
    Protected TagMgrID_ByAntenna As Hashtable
    ''' <summary>
    ''' Comma-separated AntennaIDs of the authenticated station, for example "1, 2, 3".
    ''' HandleCoreStatusChange programs antennas only once this and AuthReply_Token are set.
    ''' </summary>
    Protected Stn_Ants As String
    Protected AuthReply_Token As String
    Protected PortalName As String
    ''' <summary>
    ''' Holds the AntennaMaster entries with a non-empty AntennaID. It is cleared whenever the
    ''' reader faults, stops or disconnects, which lets a later Running status reprogram the
    ''' antennas.
    ''' </summary>
    Protected StnAntennas As ArrayList
    ''' <summary>
    ''' Scan intervals copied from the reader when it is created and written back to it on each core
    ''' connection.
    ''' </summary>
    Protected mQuickScanInterval As Integer
    Protected mMusterScanInterval As Integer
    Protected mIdleInterval As Integer
    Protected mDuplicateReadTime As Integer
    Protected mRemoveFromList As Integer
    Protected AntennasByPortal As ArrayList


    ''' <summary>
    ''' Eleven slots, indices 0 to 10, because a VB array bound is the upper index.
    ''' </summary>
    Protected Shared mAntConfigs() As LLRPControl.AntennaConfig = New LLRPControl.AntennaConfig(10) {}

    Protected Shared mTagMgrs() As TagManager

#End Region


#Region "RFIDManager Management"

    ''' <summary>
    ''' Like the other controller callbacks, it only logs and queues. Whatever thread raises it, the
    ''' flag is applied later on the manager thread.
    ''' </summary>
    Private Sub CoreConnectionStatus_Changed(ByVal sender As Object, ByVal IsConnected As Boolean)
        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "mCoreCtrl.ConnectionStatusChanged Received : {0}", IsConnected.ToString)

        Me.SendEvent(SysEventCode.CoreStatusChanged, IsConnected)
    End Sub

    Private Sub CoreAuth_Changed(ByVal sender As Object, AuthReply As CoreAuthResponse)

        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "mCoreCtrl.AuthenticationChanged Received.")
        Me.SendEvent(SysEventCode.AuthenticationChanged, AuthReply)

    End Sub


#End Region


#Region "RFIDManager Functions"


    ''' <summary>
    ''' Public and shared. HandleReaderStatusChange and HandleCoreStatusChange create it only while
    ''' it is Nothing.
    ''' </summary>
    Public Shared mCoreCtrl As CoreClientControl
    Protected Shared mReaderCtrl As LLRPControl
    Protected mG400_IOCtrl As G400_IO

    ''' <summary>
    ''' Station loaded by HandleCoreAuthChange. Its Name selects the LED pattern, fills each
    ''' observation's station and turns on walk-through blinking.
    ''' </summary>
    Protected mCoreCurrStation As StationMaster
    Protected mCoreAntennaList As List(Of AntennaMaster)
    ''' <summary>
    ''' Maps the reader antenna number, as text, to the station's AntennaID. Keys must be unique,
    ''' because Add throws on a repeat.
    ''' </summary>
    Private StnAntenna As Dictionary(Of String, String)
    Protected Shared mTagMgr As TagManager
    ''' <summary>
    ''' Holds keys of the form "TID,Portal" for tags that have been logged successfully at least
    ''' once.
    ''' </summary>
    Private mLoggedTidPortals As List(Of String)
    Private Shared mLastStatusMsg As String = Nothing

    ''' <summary>
    ''' Creates the reader controller and maps the configured text settings to reader enums. It then
    ''' attaches the handlers, starts the controller and arms a one-shot startup timer for 45000 ms.
    ''' Unrecognised text falls back to AutoSet, Single_Target and Session1; for example, a search
    ''' mode of "Dual" is not an exact match and becomes Single_Target.
    ''' </summary>
    Private Sub CreateCtrlThreads()

        'Construct a RFIDReader Control Thread to Connect to the Impinj RFID Reader
        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "  Create RFIDReaderControl for: " & App.Configuration.Impinj_Reader_Address)
        mReaderCtrl = New LLRPControl(App.Configuration.Impinj_Reader_Address)
        ' The station's scan intervals, set on the reader once the core is connected, start as the reader's own.
        mQuickScanInterval = mReaderCtrl.QuickScanInterval
        mMusterScanInterval = mReaderCtrl.MusterScanInterval
        mIdleInterval = mReaderCtrl.IdleInterval


        Dim RFID_Mode As New LLRPControl.RFIDMode
        Select Case App.Configuration.RFID_ReaderMode

            Case "MaxThroughput"
                RFID_Mode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.MaxThroughput

            Case "HybridMode"
                RFID_Mode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.HybridMode

            Case "DenseReader_M4"
                RFID_Mode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.DenseReader_M4

            Case "DenseReader_M8"
                RFID_Mode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.DenseReader_M8
            Case "MaxMiller"
                RFID_Mode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.MaxMiller
            Case "AutoSet"
                RFID_Mode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.AutoSet
            Case "AutoSet_Statid"
                RFID_Mode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.AutoSet_Statid
            Case "AutoSet_Static_Fast"
                RFID_Mode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.AutoSet_Static_Fast
            Case "AutoSet_Static_DRM"
                RFID_Mode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.AutoSet_Static_DRM
            Case Else
                RFID_Mode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.AutoSet
        End Select

        Select Case App.Configuration.RFID_SearchMode
            Case "Reader_Selected"
                RFID_Mode.SearchMode = LLRPControl.RFIDMode.RFIDSearchMode.Reader_Selected
            Case "Single_Target"
                RFID_Mode.SearchMode = LLRPControl.RFIDMode.RFIDSearchMode.Single_Target
            Case "Dual_Target"
                RFID_Mode.SearchMode = LLRPControl.RFIDMode.RFIDSearchMode.Dual_Target
            Case "Single_Target_With_Suppression"
                RFID_Mode.SearchMode = LLRPControl.RFIDMode.RFIDSearchMode.Single_Target_With_Suppression
            Case Else
                RFID_Mode.SearchMode = LLRPControl.RFIDMode.RFIDSearchMode.Single_Target
        End Select

        Select Case App.Configuration.RFID_Session
            Case "Session0"
                RFID_Mode.Session = LLRPControl.RFIDMode.RFIDSession.Session0
            Case "Session1"
                RFID_Mode.Session = LLRPControl.RFIDMode.RFIDSession.Session1
            Case "Session2"
                RFID_Mode.Session = LLRPControl.RFIDMode.RFIDSession.Session2
            Case "Session3"
                RFID_Mode.Session = LLRPControl.RFIDMode.RFIDSession.Session3
            Case Else
                RFID_Mode.Session = LLRPControl.RFIDMode.RFIDSession.Session1
        End Select
        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "RFIDMode.ReaderMode:{0} ,RFIDMode.Session:{1} ,RFIDMode.SearchMode:{2}", RFID_Mode.ReaderMode, RFID_Mode.Session, RFID_Mode.SearchMode)
        ' The mode, session and search mode are set before Start, so the reader controller has
        ' them when it first connects.
        mReaderCtrl.SetRFIDConfig(RFID_Mode.ReaderMode, RFID_Mode.Session, RFID_Mode.SearchMode)

        'Connect (Or Disconect) to the Reader Based on Control Thread State Changes
        AddHandler mReaderCtrl.ConnectionStatusChanged, AddressOf Me.ReaderConnectionStatus_Changed

        'Respond to RFIDReaderControl Notification of State Changes.
        AddHandler mReaderCtrl.StatusChange, AddressOf Me.ReaderState_Changed

        'Respond to Tags that have been observed
        AddHandler mReaderCtrl.TagsObserved, AddressOf Me.ReaderTagsObserved

        'Start the Reader Control Thread
        mReaderCtrl.Start()

        'Create a timer on reader control startup and set to force system to Fault if reply not received before time expires.
        mReaderStartupTimer = New System.Threading.Timer(cb_ReaderStartupExpire,
                                                         Nothing,
                                                         45000,
                                                         Timeout.Infinite)

    End Sub


    ''' <summary>
    ''' Queues the reader's connection flag for HandleReaderConnectionStatusChanged.
    ''' </summary>
    Private Sub ReaderConnectionStatus_Changed(ByVal IsConnected As Boolean)

        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE,
                                        "mReaderCtrl.ConnectionStatusChanged Received: {0}",
                                        IsConnected)

        Me.SendEvent(SysEventCode.RFIDConnectionStatusChanged, IsConnected)

    End Sub

    ''' <summary>
    ''' On connect, stops the startup timer, remembers that the reader was connected, shows green
    ''' and moves to Idle. On disconnect, shows red with audible and moves to Fault. Both branches
    ''' assign mCurState directly, so a reconnect during Running also sets Idle.
    ''' </summary>
    Private Sub HandleReaderConnectionStatusChanged(ByVal IsConnected As Boolean)

        ReaderIsConnected = IsConnected
        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE,
                                        "SystemManager - ReaderIsConnected: {0}",
                                        ReaderIsConnected.ToString)

        If IsConnected Then

            ' Stopping the timer here is what keeps a connected reader out of the
            ' fault-and-rebuild path in HandleReaderStartupTimeExpired.
            mReaderStartupTimer.Change(Timeout.Infinite, Timeout.Infinite)

            Me.ReaderWasConnected = True
            If Not (mG400_IOCtrl Is Nothing) AndAlso mG400_IOCtrl.IsRunning Then
                mG400_IOCtrl.SetAudibleState(False)
                mG400_IOCtrl.SetSLGreen(True)
                mG400_IOCtrl.SetSLAmber(False)
                mG400_IOCtrl.SetSLRed(False)
            End If

            mCurState = SystemManager.RunState.Idle

        Else
            If Me.ReaderWasConnected Then
                AppLogger.LogMsgUncond(LogLevel.LEV_TRACE,
                                        "Reader HAS Disconnected: {0}",
                                        Me.ReaderWasConnected.ToString)
            End If

            If Not (mG400_IOCtrl Is Nothing) AndAlso mG400_IOCtrl.IsRunning Then
                mG400_IOCtrl.SetAudibleState(True)
                mG400_IOCtrl.SetSLRed(True)
                mG400_IOCtrl.SetSLAmber(False)
                mG400_IOCtrl.SetSLGreen(False)
            End If
            mCurState = SystemManager.RunState.Fault

        End If

    End Sub


    ''' <summary>
    ''' Set on the first connection and not cleared here; it only decides whether a disconnection is
    ''' logged.
    ''' </summary>
    Protected ReaderWasConnected As Boolean
    ''' <summary>
    ''' Queues the controller's new state for HandleReaderStatusChange.
    ''' </summary>
    Private Sub ReaderState_Changed(sender As LLRPControl, ControlState As LLRPControl.CtrlState)
        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE,
                                "mReaderCtrl.StatusChange received: {0}",
                                ControlState.ToString)
        Me.SendEvent(SysEventCode.RFIDStatusChanged, ControlState)
    End Sub

    ''' <summary>
    ''' Takes connection from mReaderCtrl.IsConnected at handling time, not from the event. A
    ''' connected Idle during Startup moves to Idle. Faulted or Stopped, or any status while
    ''' disconnected, clears StnAntennas, shows red with audible and sets Fault. Running with no
    ''' station antennas replays HandleCoreStatusChange(True) when the core is running. Example: at
    ''' startup the reader reports Idle, the state becomes Idle and, with no core client yet, one is
    ''' created.
    ''' </summary>
    Protected Sub HandleReaderStatusChange(ByVal RFIDReaderCtrlState As LLRPControl.CtrlState)

        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE,
                            "HandleReaderStatusChange Event: {0} IsConnected:{1}",
                            RFIDReaderCtrlState, mReaderCtrl.IsConnected)
        Dim IsConnected As Boolean = mReaderCtrl.IsConnected
        ReaderCtrlState = RFIDReaderCtrlState
        If IsConnected Then

            Select Case RFIDReaderCtrlState

                Case LLRPControl.CtrlState.Idle
                    If mCurState = RunState.Startup Then
                        If Not (mG400_IOCtrl Is Nothing) AndAlso mG400_IOCtrl.IsRunning Then
                            mG400_IOCtrl.SetAudibleState(False)
                            mG400_IOCtrl.SetSLGreen(True)
                            mG400_IOCtrl.SetSLAmber(False)
                            mG400_IOCtrl.SetSLRed(False)
                        End If
                        mCurState = SystemManager.RunState.Idle
                    End If

                Case LLRPControl.CtrlState.Faulted, LLRPControl.CtrlState.Stopped
                    AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "Antenna Stopped and Reset the station antenna information")
                    ' Emptying the list is what lets the next Running status reprogram the
                    ' antennas.
                    StnAntennas = New ArrayList
                    If Not (mG400_IOCtrl Is Nothing) AndAlso mG400_IOCtrl.IsRunning Then
                        mG400_IOCtrl.SetAudibleState(True)
                        mG400_IOCtrl.SetSLRed(True)
                        mG400_IOCtrl.SetSLAmber(False)
                        mG400_IOCtrl.SetSLGreen(False)
                    End If
                    mCurState = SystemManager.RunState.Fault


                Case LLRPControl.CtrlState.Running
                    AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "Updating Station with antennas StnAntennas= " + StnAntennas.Count().ToString + " App.Configuration.EnableCore= " + mCoreCtrl.IsRunning.ToString())
                    ' An empty list means the antennas were reset by a fault or disconnect, so the
                    ' core connection step is repeated to program them again.
                    If StnAntennas.Count = 0 Then
                        If Not mCoreCtrl Is Nothing AndAlso mCoreCtrl.IsRunning Then
                            HandleCoreStatusChange(True)
                        End If
                    End If

            End Select

        Else
            StnAntennas = New ArrayList
            If Not (mG400_IOCtrl Is Nothing) AndAlso mG400_IOCtrl.IsRunning Then
                mG400_IOCtrl.SetAudibleState(True)
                mG400_IOCtrl.SetSLRed(True)
                mG400_IOCtrl.SetSLAmber(False)
                mG400_IOCtrl.SetSLGreen(False)
            End If

            mCurState = SystemManager.RunState.Fault

        End If

        ' The core client is only created once the reader is connected and Idle, because it is
        ' built with the reader's ActivationKey.
        If IsConnected AndAlso RFIDReaderCtrlState = LLRPControl.CtrlState.Idle Then     'Program AntennaConfig

            AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "Reader Connected and Idle, App.Configuration.EnableCore not Running so Start")
            If mCoreCtrl Is Nothing Then
                Me.CreateCoreThread(mReaderCtrl.ActivationKey)
            End If

        End If
    End Sub


    Protected cb_ReaderStartupExpire As TimerCallback
    ''' <summary>
    ''' Runs on a thread-pool thread if 45000 ms pass without a connection stopping the timer. It
    ''' only sets the flag and queues the event.
    ''' </summary>
    Private Sub ReaderStartupTimer_Expired(state As Object)

        mReaderCanError = True
        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE,
                         "SystemManager.ReaderStartupTimer_Expired")

        Me.SendEvent(SysEventCode.ReaderStartupTimerExpired, Nothing)

    End Sub

    ''' <summary>
    ''' Handled only in Startup and ReaderFault. It shows red with audible, marks Fault and the
    ''' reader as disconnected, and then rebuilds everything. InitManager then creates a new queue,
    ''' a new reader controller and a new startup timer, and resets the state to Startup.
    ''' </summary>
    Protected Sub HandleReaderStartupTimeExpired()

        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "SystemManager.HandleReaderStartupTimeExpired Event.")

        ' The timer is stopped first so it cannot queue a second expiry while the manager is being
        ' rebuilt.
        mReaderStartupTimer.Change(Timeout.Infinite, Timeout.Infinite)

        If Not (mG400_IOCtrl Is Nothing) AndAlso mG400_IOCtrl.IsRunning Then
            mG400_IOCtrl.SetAudibleState(True)
            mG400_IOCtrl.SetSLRed(True)
            mG400_IOCtrl.SetSLAmber(False)
            mG400_IOCtrl.SetSLGreen(False)
        End If
        mCurState = SystemManager.RunState.Fault
        ReaderIsConnected = False
        ' The controllers that did not answer are shut down first.
        Me.ShutdownManager()
        Me.InitManager()

    End Sub


    Protected Sub HandleReaderSettingsChanged(ByVal Config As LLRPControl.AntennaConfig)

        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "SystemManager.HandleReaderSettingsChanged Event")
        ' The configuration is written before reading is disabled for up to 1500 ms and the
        ' antennas are reprogrammed below, then reading is enabled again.
        App.Configuration.Write()

        'Disable tag processing.
        mReaderCtrl.DisableReadWithWait(1500)

        'Reset antenna info on the reader.
        ClearAntennaConfigurationInformation()

        mReaderCtrl.EnableRead(LLRPControl.CtrlEventId.EnableRead)
    End Sub

    ''' <summary>
    ''' Queues the whole batch; the ArrayList holds TagActivity items for HandleTagRead.
    ''' </summary>
    Private Sub ReaderTagsObserved(RFIDReader As Object, Tags As ArrayList)
        Me.SendEvent(SysEventCode.TagRead, Tags)
    End Sub


    ''' <summary>
    ''' Does nothing unless the core client is running. For each tag, the reader antenna is mapped
    ''' through StnAntenna and then matched against mCoreAntennaList by RFIDAntenna, taking that
    ''' entry's AntennaID and portal. TagManager decides whether the TID at that portal is accepted.
    ''' One Try covers the loop, so an exception on one tag stops the rest of the batch and is
    ''' logged with the last EPC, TID and portal.
    ''' </summary>
    Protected Sub HandleTagRead(TagList As ArrayList)

        If Not Me.mCoreCtrl Is Nothing AndAlso Me.mCoreCtrl.IsRunning() Then

            Dim ThisPortalName As String = ""
            Dim TagIdToLog As String = ""
            Dim TagTID As String = ""
            Try

                Dim ZenvilixTag As Zenvilix128 = Nothing
                If TagList.Count > 0 Then
                    For Each Tag As LLRPControl.TagActivity In TagList

                        Dim ThisAntennaNumber As String = ""
                        ' Tag.Antenna is formatted as text because the StnAntenna keys are
                        ' strings; for example, antenna 2 looks up "2".
                        If StnAntenna.ContainsKey(String.Format("{0}", Tag.Antenna)) Then
                            ThisAntennaNumber = StnAntenna(String.Format("{0}", Tag.Antenna))
                        Else
                            ' An antenna not assigned to the station ends handling of the whole
                            ' batch, including any later tags from assigned antennas.
                            Exit Sub
                        End If
                        ' If no entry matches, ThisAntennaNumber keeps the StnAntenna value, and
                        ' ThisPortalName keeps the previous tag's portal, or "" for the first tag.
                        For Each item In mCoreAntennaList
                            If item.RFIDAntenna = ThisAntennaNumber Then
                                ThisAntennaNumber = item.AntennaID
                                ThisPortalName = item.PortalName

                                Exit For
                            End If
                        Next item


                        ' Only TagStatus.Accepted goes on to be logged; any other status skips the
                        ' tag without a log line.
                        Dim TagStat As TagManager.TagStatus = mTagMgr.AddTag(Tag.SerializedTIDString, ThisPortalName)
                        TagIdToLog = Tag.EPCTag.GetHexStringFull
                        TagTID = Tag.SerializedTIDString
                        If (TagStat = TagManager.TagStatus.Accepted) Then
                            Dim TagHexString As String = ""
                            ' A failed conversion is swallowed and ZenvilixTag stays Nothing. The
                            ' observation then carries the raw EPC hex, with 0 for IdType and
                            ' UnitId.
                            Try
                                ZenvilixTag = Zenvilix128.TryConvertTagHexToZenvilix128(Tag.EPCTag.GetHexStringFull)
                            Catch ex As Exception

                            End Try


                            TagHexString = Tag.EPCTag.GetHexStringFull
                            ' A tag with an empty EPC hex string is accepted by TagManager but
                            ' never logged.
                            If Not (TagHexString = "") Then

                                Dim TagObs As Observation = Nothing
                                If Not ZenvilixTag Is Nothing Then
                                    TagObs = New Observation(DateAndTime.Now,
                                                ZenvilixTag.GetHexStringFull,
                                                Tag.SerializedTIDString,
                                                mCoreCurrStation.Name,
                                                Tag.Antenna,
                                                Observation.ObservationType.TagInventory,
                                                ThisAntennaNumber,
                                                0,
                                                Tag.RSSI,
                                                ThisPortalName,
                                                0,
                                                ZenvilixTag.IdType,
                                                ZenvilixTag.UnitId,
                                                "")


                                Else

                                    TagObs = New Observation(DateAndTime.Now,
                                                Tag.EPCTag.GetHexStringFull,
                                                Tag.SerializedTIDString,
                                                mCoreCurrStation.Name,
                                                Tag.Antenna,
                                                Observation.ObservationType.TagInventory,
                                                ThisAntennaNumber,
                                                0,
                                                Tag.RSSI,
                                                ThisPortalName,
                                                0,
                                                0,
                                                0,
                                                "")

                                End If

                                ' The first successful core log for a pair records its key; for
                                ' example, TID T1 at portal P1 gives "T1,P1". A later success for
                                ' the same pair writes a trace line instead. A failed log leaves
                                ' the list unchanged.
                                If LogObservation(Tag, TagObs) Then

                                    If mLoggedTidPortals.Contains(Tag.SerializedTIDString & "," & ThisPortalName) Then

                                        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE,
                                                                            "Successful Core log of Observation for Tag: {0}",
                                                                            TagHexString)

                                    Else

                                        mLoggedTidPortals.Add(Tag.SerializedTIDString & "," & ThisPortalName)

                                    End If

                                End If

                            End If

                        End If

                    Next

                End If

            Catch ex As Exception
                AppLogger.LogMsgUncond(LogLevel.LEV_TRACE,
                                String.Format("mCoreCtrl.LogObservation Exception Detected: [{0}]EPC Id= [{1}]SerializedTID=[{2}]Paired PortalID=[{3}]",
                                              ex, TagIdToLog, TagTID, ThisPortalName))
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Reprograms the reader from StnAntennas, rebuilds StnAntenna, and saves each antenna's ID,
    ''' portal, power, sensitivity and enabled flag as "/"-joined text. Example: two antennas with
    ''' TxPower 30 and 25 build "30/25/", which is trimmed to "30/25". The reader call passes True
    ''' for every antenna, and item.Enabled only reaches the saved text, 0 as "false" and any other
    ''' value as "true". With no station antennas, a fixed single-antenna default is set and nothing
    ''' is written.
    ''' </summary>
    Private Sub ClearAntennaConfigurationInformation()

        mReaderCtrl.ClearAntennaConfiguration()
        Me.StnAntenna.Clear()
        App.Configuration.AntUserId = ""
        App.Configuration.AntPortal = ""
        App.Configuration.AntTxPower_dBm = ""
        App.Configuration.AntRxSens_dBm = ""
        App.Configuration.AntEnabled = ""
        If StnAntennas IsNot Nothing AndAlso StnAntennas.Count > 0 Then
            For Each item As AntennaMaster In StnAntennas
                ' Add throws if two station antennas share an AntennaID.
                Me.StnAntenna.Add(String.Format("{0}", item.AntennaID), item.AntennaID)
                App.Configuration.AntUserId &= item.AntennaID & "/"
                App.Configuration.AntPortal &= item.PortalName & "/"
                App.Configuration.AntTxPower_dBm &= item.TxPower & "/"
                App.Configuration.AntRxSens_dBm &= item.RxSensitivity & "/"
                App.Configuration.AntEnabled &= If(item.Enabled = 0, "false", "true") & "/"
                mReaderCtrl.SetAntennaConfiguration(item.AntennaID,
                                                    True,
                                                    item.TxPower,
                                                    item.RxSensitivity)
            Next
            ' Trim removes the separator at both ends, so only the trailing "/" from the loop is
            ' dropped.
            App.Configuration.AntUserId = App.Configuration.AntUserId.Trim("/"c)
            App.Configuration.AntPortal = App.Configuration.AntPortal.Trim("/"c)
            App.Configuration.AntTxPower_dBm = App.Configuration.AntTxPower_dBm.Trim("/"c)
            App.Configuration.AntRxSens_dBm = App.Configuration.AntRxSens_dBm.Trim("/"c)
            App.Configuration.AntEnabled = App.Configuration.AntEnabled.Trim("/"c)
            App.Configuration.Write()
        Else
            mReaderCtrl.SetAntennaConfiguration(1, True, 15, -70)              'Need to put a default reader setting
        End If

    End Sub
    ''' <summary>
    ''' Creates the core client for the configured endpoint with the reader's current activation
    ''' key. The handlers are attached before Start, so status changes raised once it runs reach the
    ''' queue.
    ''' </summary>
    Private Sub CreateCoreThread(ActivationKey As String)
        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "Creating Core Control Threads: {0}", App.Configuration.CoreEndPointName, mReaderCtrl.ActivationKey)
        'Construct a CoreClient Control Thread to Connect to the CabineTrackServer
        mCoreCtrl = New CoreClientControl(App.Configuration.CoreEndPointName, mReaderCtrl.ActivationKey)

        'Respond to CoreClientControl Connection state changes
        AddHandler mCoreCtrl.ConnectionStatusChanged, AddressOf Me.CoreConnectionStatus_Changed

        'Respond to CoreClientControl Authentication state changes
        AddHandler mCoreCtrl.AuthenticationChanged, AddressOf Me.CoreAuth_Changed

        mCoreCtrl.Start()
    End Sub

    ''' <summary>
    ''' Does nothing until a core client exists. An error reply shows red with audible, sets Fault
    ''' and clears authentication. A good reply loads the station and its antennas, builds Stn_Ants,
    ''' replaces the TagManager and saves the configuration; it counts as authenticated only when a
    ''' token came back. Example: TagMgrDupTime 5 and RFID_ScanTime_Sec 7 give 5000, 7000 and 7 / 2
    ''' * 1000 = 3500, because / is floating-point division.
    ''' </summary>
    Protected Sub HandleCoreAuthChange(AuthReply As CoreAuthResponse)

        If Not Me.mCoreCtrl Is Nothing Then

            AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "SystemManager.HandleCoreAuthChange Event : {0}", AuthReply.ErrMsg)
            If AuthReply IsNot Nothing Then
                'Decide whether the station is good to go.
                If AuthReply.IsError Then

                    If Not (mG400_IOCtrl Is Nothing) AndAlso mG400_IOCtrl.IsRunning Then
                        mG400_IOCtrl.SetAudibleState(True)
                        mG400_IOCtrl.SetSLRed(True)
                        mG400_IOCtrl.SetSLAmber(False)
                        mG400_IOCtrl.SetSLGreen(False)
                    End If

                    mCurState = SystemManager.RunState.Fault
                    CoreIsAuthenticated = False

                Else

                    ' The station must be loaded before the antenna list, which is looked up by
                    ' the station's Name.
                    mCoreCtrl.GetStationByAuth(mCoreCurrStation)
                    mCoreAntennaList = mCoreCtrl.GetAntennaListByStation(mCoreCurrStation.Name)
                    Stn_Ants = ""
                    For Each antenna As AntennaMaster In mCoreAntennaList
                        Stn_Ants += antenna.AntennaID.ToString + ", "
                    Next
                    ' Trims the trailing separator; for example, "1, 2, " becomes "1, 2".
                    Stn_Ants = Stn_Ants.TrimEnd(","c, " "c)

                    ' The station's duplicate time is saved as RescanResetTmr and converted from
                    ' seconds to milliseconds for the new TagManager.
                    App.Configuration.RescanResetTmr = mCoreCurrStation.TagMgrDupTime
                    mTagMgr = New TagManager(0, App.Configuration.RescanResetTmr * 1000, App.Configuration.RFID_ScanTime_Sec * 1000, App.Configuration.RFID_ScanTime_Sec / 2 * 1000)
                    App.Configuration.Write()
                    AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "CleanUpTmr.DurationTime： {0}, TrashCan.CanTrashOutTime：{1}", mRemoveFromList.ToString, mDuplicateReadTime.ToString)

                    ' Without a token, CoreIsAuthenticated and AuthReply_Token stay as they were,
                    ' so HandleCoreStatusChange will not program antennas.
                    If Not AuthReply.AuthToken Is Nothing Then
                        AuthReply_Token = AuthReply.AuthToken
                        CoreIsAuthenticated = True
                    End If

                End If

            End If
        End If

    End Sub


    ''' <summary>
    ''' On connection, reports the station status to the core and restores the scan intervals. Once
    ''' the station is authenticated, it rebuilds the station antennas, clears the reader and
    ''' reprograms each antenna while numbering portals. With the reader connected, it then shows
    ''' green, sets Running and enables reading. On disconnection it shows red with audible and sets
    ''' Fault. In both cases, a missing core client is created at the end.
    ''' </summary>
    Protected Sub HandleCoreStatusChange(ByVal IsConnected As Boolean)

        AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "SystemManager.HandleCoreStatusChange Event: {0}", IsConnected.ToString)
        CoreIsConnected = IsConnected

        If IsConnected Then
            'Link to the Core.
            Me.mCoreCtrl.SetStationStatus((Me.mCurState = RunState.Running), Me.mReaderCtrl.IsRunning)

            ' The intervals saved in CreateCtrlThreads are written back, so the reader uses the
            ' same scan timing after every core connection.
            mReaderCtrl.QuickScanInterval = mQuickScanInterval
            mReaderCtrl.IdleInterval = mIdleInterval
            mReaderCtrl.MusterScanInterval = mMusterScanInterval

            ' Both values are set only by a successful HandleCoreAuthChange, so before
            ' authentication the antennas are left untouched.
            If (Stn_Ants IsNot Nothing AndAlso AuthReply_Token IsNot Nothing) Then

                StnAntennas = New ArrayList
                StnPortals = New Hashtable

                AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "Station001.Antenna Assigned To: {0}", mCoreCurrStation.Name)

                ' Antennas with an empty AntennaID are left out and are never programmed on the
                ' reader.
                For Each antenna As AntennaMaster In mCoreAntennaList
                    If Not String.IsNullOrEmpty(antenna.AntennaID) Then
                        StnAntennas.Add(antenna)
                    End If
                Next

                AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "Removing all Antenna References from the Reader")

                'Powerdown the Reader and Remove all references to Existing Antennas on the reader.
                mReaderCtrl.ClearAntennaConfiguration()
                Me.StnAntenna.Clear()

                'Reset the Portal Info Structures.
                Me.TagMgrID_ByAntenna = New Hashtable(11)
                Dim PortalName As String = ""
                ' Portal numbers start at 0 and go up each time an antenna's portal differs from
                ' the previous antenna's, so list order matters. Portals P1, P1, P2, P1 give
                ' indices 0, 0, 1, 2, and StnPortals maps both 0 and 2 to P1.
                Me.PortalCount = 0

                'Add all Current Station related Antennas.
                If (Not (Me.StnAntennas Is Nothing) AndAlso Me.StnAntennas.Count > 0) Then
                    For Each antenna As AntennaMaster In Me.StnAntennas

                        If PortalName = "" Then
                            PortalName = antenna.PortalName
                        End If

                        If Not PortalName = antenna.PortalName Then
                            PortalName = antenna.PortalName
                            Me.PortalCount = Me.PortalCount + 1
                        End If
                        Me.StnAntenna.Add(String.Format("{0}", antenna.AntennaID), antenna.AntennaID)
                        mReaderCtrl.SetAntennaConfiguration(antenna.AntennaID, antenna.Enabled, antenna.TxPower, antenna.RxSensitivity)
                        ' Hashtable.Add throws on a repeated AntennaID, which aborts the rebuild;
                        ' the exception reaches the handler in ProcessEvent.
                        Me.TagMgrID_ByAntenna.Add(antenna.AntennaID, Me.PortalCount)
                        If Not Me.StnPortals.Contains(Me.PortalCount) Then
                            Me.StnPortals.Add(Me.PortalCount, PortalName)
                        End If
                    Next
                Else

                    ' With no station antennas, the same fixed single-antenna default as
                    ' ClearAntennaConfigurationInformation is used.
                    mReaderCtrl.SetAntennaConfiguration(1, True, 15, -70)

                End If

                AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "All Antenna References removed from the Reader.")
                AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "Enable the reader when necessary.")
                AppLogger.LogMsgUncond(LogLevel.LEV_TRACE,
                                "mReaderCtrl.IsConnected: = {0} mReaderCtrl.IsIdle: = {1}",
                                mReaderCtrl.IsConnected.ToString,
                                mReaderCtrl.IsIdle.ToString)

                ' Reading is enabled only if the reader is connected at this moment; otherwise the
                ' state is not changed to Running here.
                If mReaderCtrl.IsConnected Then
                    If Not (mG400_IOCtrl Is Nothing) AndAlso mG400_IOCtrl.IsRunning Then
                        mG400_IOCtrl.SetAudibleState(False)
                        mG400_IOCtrl.SetSLGreen(True)
                        mG400_IOCtrl.SetSLRed(False)
                        mG400_IOCtrl.SetSLAmber(False)
                    End If
                    mCurState = SystemManager.RunState.Running

                    AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "Station001.Start Reading Antenna Assigned To: {0}", mCoreCurrStation.Name)

                    mReaderCtrl.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                End If
            End If

        Else
            If Not (mG400_IOCtrl Is Nothing) AndAlso mG400_IOCtrl.IsRunning Then
                mG400_IOCtrl.SetAudibleState(True)
                mG400_IOCtrl.SetSLRed(True)
                mG400_IOCtrl.SetSLAmber(False)
                mG400_IOCtrl.SetSLGreen(False)
            End If

            ' Assigned directly, so a lost core link shows Fault even while the reader keeps
            ' reading.
            mCurState = SystemManager.RunState.Fault
        End If

        ' Covers the case where this method runs before any core client exists, since connection
        ' events only come from an existing client.
        If mCoreCtrl Is Nothing Then
            Me.CreateCoreThread(mReaderCtrl.ActivationKey)
        End If
    End Sub

    ''' <summary>
    ''' Returns the portal index stored in TagMgrID_ByAntenna for the key. A missing key gives
    ''' Nothing, which converts to 0, the same as the first portal.
    ''' </summary>
    Private Function GetTagMgrID(ByVal AntennaID As Integer) As Integer
        Return Me.TagMgrID_ByAntenna(AntennaID)
    End Function

    ''' <summary>
    ''' Builds an ObservationError with code 1001 and a fixed message for a TagData read, with no
    ''' TID, and sends it straight to the core. mCoreCtrl must not be Nothing.
    ''' </summary>
    Protected Sub LogObservationError(ByVal Tag As LLRPControl.TagData)

        Dim TagObs As Observation

        TagObs = New Observation

        TagObs.ObservationTime = System.DateTime.Now
        TagObs.TagId = Tag.EPCTag
        TagObs.SerializedTID = ""
        TagObs.Antenna = Tag.Antenna
        TagObs.ObsType = Observation.ObservationType.ObservationError
        TagObs.UserId = Nothing
        TagObs.ErrorCode = 1001
        TagObs.Code1 = "Observation Exceeded Maximum Read Count"

        mCoreCtrl.LogObservation(TagObs)

    End Sub


    ''' <summary>
    ''' Uses the same error code, but keeps the tag's TID when present, records the station and puts
    ''' the portal name in Code1 instead of a message.
    ''' </summary>
    Protected Sub LogObservationError(ByVal Tag As LLRPControl.TagActivity, ByVal Portal_Name As String)

        Dim TagObs As Observation

        TagObs = New Observation

        TagObs.ObservationTime = System.DateTime.Now
        TagObs.TagId = Tag.EPCTag
        If Not Tag.SerializedTIDString Is Nothing AndAlso
        Not Tag.SerializedTIDString = "" Then
            TagObs.SerializedTID = Tag.SerializedTIDString
        Else
            TagObs.SerializedTID = ""
        End If
        TagObs.Portal = 0
        TagObs.StationName = mCoreCurrStation.Name
        TagObs.Antenna = Tag.Antenna
        TagObs.ObsType = Observation.ObservationType.ObservationError
        TagObs.UserId = Nothing
        TagObs.ErrorCode = 1001
        TagObs.Code1 = Portal_Name

        mCoreCtrl.LogObservation(TagObs)

    End Sub


    ''' <summary>
    ''' Sends a TagData read with its TID, typed ObservationError with ErrorCode 0; mCoreCtrl must
    ''' not be Nothing.
    ''' </summary>
    Protected Sub LogObservation(ByVal Tag As LLRPControl.TagData)
        Dim TagObs As Observation

        TagObs = New Observation

        TagObs.ObservationTime = System.DateTime.Now
        TagObs.TagId = Tag.EPCTag
        TagObs.SerializedTID = Tag.SerializedTIDString
        TagObs.Antenna = Tag.Antenna
        TagObs.ObsType = Observation.ObservationType.ObservationError
        TagObs.UserId = Nothing
        TagObs.ErrorCode = 0
        TagObs.Code1 = Nothing

        mCoreCtrl.LogObservation(TagObs)
    End Sub
    ''' <summary>
    ''' Builds a TagInventory observation with the portal name in Code1 and sends it through the
    ''' Boolean overload, discarding its result. Any exception, such as one from a station that is
    ''' not loaded, is logged as a warning.
    ''' </summary>
    Protected Sub LogObservation(ByVal Tag As LLRPControl.TagActivity,
                                 Portal_Name As String,
                                 ObsvType As Observation.ObservationType)

        Try

            Dim TagObs As New Observation

            TagObs.ObservationTime = System.DateTime.Now
            TagObs.SerializedTID = Tag.SerializedTIDString()
            TagObs.TagId = Tag.EPCTag
            TagObs.Antenna = Tag.Antenna
            TagObs.Portal = 0
            TagObs.StationName = mCoreCurrStation.Name
            TagObs.ObsType = Observation.ObservationType.TagInventory
            TagObs.UserId = Nothing
            TagObs.ErrorCode = 0
            TagObs.Code1 = Portal_Name

            AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "SystemManager.LogObservation to mCoreCtrl for stationname: {0}", mCoreCurrStation.Name)

            LogObservation(Tag, TagObs)

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.LEV_WARN, "SystemManager.LogObservation Error {0}", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns whether the core accepted the observation. On success at a station whose name
    ''' contains "Walk_Thru", a blink is queued: antenna 1 blinks OUTPUT0 and any other antenna
    ''' blinks OUTPUT3. ProcessEvent acts on these only while Running, after the current tag batch
    ''' has finished.
    ''' </summary>
    Protected Function LogObservation(ByVal Tag As LLRPControl.TagActivity, TagObs As Observation) As Boolean

        If mCoreCtrl.LogObservation(TagObs) Then
            If mCoreCurrStation.Name.Contains("Walk_Thru") Then
                If Tag.Antenna = 1 Then
                    AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "SystemManager.LogObservation().Fire Antenna 1 On --> EnterIsOff")
                    Me.SendEvent(New SysEvent(SysEventCode.BlinkWalkThru, CInt(OUTPUTS.OUTPUT0)))
                Else
                    AppLogger.LogMsgUncond(LogLevel.LEV_TRACE, "SystemManager.LogObservation().Fire Antenna 2 Off --> ExitIsOff")
                    Me.SendEvent(New SysEvent(SysEventCode.BlinkWalkThru, CInt(OUTPUTS.OUTPUT3)))
                End If
            End If
            Return True
        End If
        Return False

    End Function

#End Region


    ''' <summary>
    ''' Text form of the shared state. None has no case here, so it returns Nothing.
    ''' </summary>
    Private Shared Function RunStateAsString() As String
        Dim StateDescr As String = Nothing
        Select Case mCurState
            Case RunState.Startup
                StateDescr = "Startup"
            Case RunState.Idle
                StateDescr = "Idle"
            Case RunState.Running
                StateDescr = "Running"
            Case RunState.ReaderFault
                StateDescr = "ReaderFault"
            Case RunState.Fault
                StateDescr = "Fault"
        End Select

        Return (StateDescr)
    End Function


End Class
