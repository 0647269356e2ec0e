' Drives one LLRP RFID reader from a dedicated control thread. Public methods and timer callbacks
' only enqueue CtrlEvent commands; ThreadMain does the work: it connects, initialises the reader,
' drains the command and tag-report queues and polls the link. A read deletes every ROSpec, builds
' a fresh one from mAntennaConfig and mConfig, then adds and enables it. Tag reports arrive
' through LLRPComm events, are queued, and are raised as TagActivity lists through TagsObserved.
' With the scan commands, an idle timer, a quick-scan timer and a muster stopwatch chain Idle,
' quick scan, muster scan and back to Idle. Any failure sets Faulted, which disconnects, and the
' loop then reconnects and reinitialises.
Imports RenleTro.Logger
Imports RenleTro.Utility
Imports RenleTro.RFID.EPCglobal.LLRP
Imports Impinj = RenleTro.RFID.Impinj.LLRP
Imports TDS = RenleTro.RFID.EPCglobal.TDS

Public Class LLRPControl
    Inherits RenleTro.Threading.ThreadManager

    ''' <summary>
    ''' The one ROSpec ID this class ever adds to the reader. It is enabled by ID in
    ''' HandleEnableRead and HandleChangeAntennaSettings and disabled by ID in HandleDisableRead.
    ''' </summary>
    Protected Const ROSPEC_ID As UInteger = 14220UI
    ''' <summary>
    ''' Default timings in milliseconds. A quick scan lasts 4000 ms. A muster scan ends after 15000
    ''' ms with no tag-bearing report. The idle gap before the next automatic quick scan is 6000 ms.
    ''' </summary>
    Protected Const DEFAULT_QuickScanInterval As Integer = 4000
    Protected Const DEFAULT_MusterScanInterval As Integer = 15000
    Protected Const DEFAULT_IdleInterval As Integer = 6000
    Protected Const MIN_WAKEUP_INTERVAL_MS As Integer = 250
    Protected Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000
    Protected Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 250

    ''' <summary>
    ''' Timeout for WaitHandle.WaitAny in ThreadMain. When nothing is queued for this long, the loop
    ''' probes the reader with GetSupportedVersion, so it also sets how often the link is checked.
    ''' </summary>
    Protected mWakeupInterval As Integer
    ''' <summary>
    ''' Measures quiet time during a muster scan. Every report that carries tags restarts it, and
    ''' ThreadMain ends the scan once it passes mMusterScan_Interval_MS.
    ''' </summary>
    Protected mMusteringStopWatch As Stopwatch
    ''' <summary>
    ''' One-shot timer, armed by HandleDisableRead for mIdle_Interval_MS. When it fires,
    ''' IdleTimeExpired is queued, which becomes a QuickRead.
    ''' </summary>
    Protected mProcessIdleOutTimer As System.Threading.Timer
    ''' <summary>
    ''' One-shot timer, armed for mQuickScan_Interval_MS when a quick scan starts. Its callback ends
    ''' the quick scan and may start a muster scan.
    ''' </summary>
    Protected mQuickScanTimer As System.Threading.Timer
    Protected mQuickScan_Interval_MS As Integer
    Protected mMusterScan_Interval_MS As Integer
    Protected mIdle_Interval_MS As Integer
    ''' <summary>
    ''' Number of TagReportData entries seen during the current quick scan. HandleTagReport
    ''' increments it on the control thread. QuickScanTimerElapsed reads and zeroes it on a timer
    ''' thread to decide whether a muster scan follows.
    ''' </summary>
    Protected mQuickScan_TagCount As Integer
    ''' <summary>
    ''' Set only after InitDevice succeeds. This keeps the ConnectionStatusChanged events paired:
    ''' False is raised by DisconnectReader only if True was raised earlier.
    ''' </summary>
    Protected mWasConnected As Boolean

    ''' <summary>
    ''' Upper bound on the antenna count. mNumAntennas is clamped to it whatever the reader reports.
    ''' </summary>
    Protected Const MAX_ANTENNAS As Integer = 18

    ''' <summary>
    ''' Connection object. It is created in OpenConnection and set back to Nothing by
    ''' DisconnectReader, so IsConnected is False between a disconnect and the next successful
    ''' OpenConnection.
    ''' </summary>
    Protected mLLRPComm As LLRPComm
    Protected mIPAddress As String
    Protected mPortName As String
    Protected mBaudRate As Integer
    Protected mRdrCap As ReaderCapabilities
    Protected mId As String
    Protected mMfrNameCode As UInteger
    Protected mModelNameCode As UInteger
    Protected mFirmwareVersion As String
    Protected mNumAntennas As Integer
    Protected mTxPowerList As TransmitPowerTable
    Protected mRxSensitivityList As ReceiveSensitivityTable
    Protected mROSpec As ROSpec
    ''' <summary>
    ''' Commands from callers and timers, consumed only by ThreadMain. Its WaitDequeue handle is
    ''' index 1 in the loop's WaitAny.
    ''' </summary>
    Protected mCommandQueue As BlockingQueue(Of CtrlEvent)
    ''' <summary>
    ''' Tag report lists handed over by the report event handler and processed on the control thread
    ''' by HandleTagReport. Its WaitDequeue handle is index 2 in WaitAny.
    ''' </summary>
    Protected mTagEventQueue As BlockingQueue(Of List(Of TagReportData))
    Protected mPrevState As CtrlState
    Protected mCurState As CtrlState
    Protected mTxPower_dBm As Double
    Protected mRxSensitivity_dBm As Integer
    ''' <summary>
    ''' Antenna settings keyed by the Integer antenna ID, holding AntennaControl values. Callers
    ''' edit it directly; the edits reach the reader only when BuildROSpec next runs, during
    ''' ChangeAntennaConfig or any read command.
    ''' </summary>
    Protected mAntennaConfig As Hashtable
    Protected mConfig As RFIDMode
    ''' <summary>
    ''' Seen-tag filter keyed by SerializedTIDString. When it is Nothing, every tag in every report
    ''' is raised. When it is a list, each key is raised once until the list is replaced.
    ''' </summary>
    Protected mInventorySeenList As ArrayList
    ''' <summary>
    ''' Auto-reset event set after a DisableRead command succeeds. DisableReadWithWait blocks on it.
    ''' </summary>
    Private mReadDisabledEvent As System.Threading.AutoResetEvent
    ''' <summary>
    ''' Remembers whether reads should be running. It survives disconnects, so ConnectToReader
    ''' restarts the ROSpec after a reconnect, and HandleChangeAntennaSettings enables the rebuilt
    ''' ROSpec only when this is True.
    ''' </summary>
    Private mReadEnabled As Boolean

    Protected Const ThreadSleep As Integer = 250

    ''' <summary>
    ''' Filled by the GetSupportedVersion call that ThreadMain uses as its idle-time liveness probe.
    ''' </summary>
    Protected mCurVer As UShort
    Protected mSupVer As UShort
    Private mStatusText As String

    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event TagsObserved As TagObservedDelegate
    ''' <summary>
    ''' Raised from ChangeState before mCurState is updated, so handlers reading IsIdle see the
    ''' previous state.
    ''' </summary>
    Public Event StatusChange As StatusChangeDelegate

    ''' <summary>
    ''' Registers the vendor parameter and message factories once per type, before the first
    ''' instance exists. This lets LLRPComm decode the custom parameters used below, such as the
    ''' detailed version and the serialized TID.
    ''' </summary>
    Shared Sub New()
        Impinj.ParameterFactory.Register()
        Impinj.MessageFactory.Register()
    End Sub

    ''' <summary>
    ''' Creates both timers disabled (due time -1), empty queues and tables, and the default
    ''' intervals. State starts as Constructed until the control thread's first ConnectToReader
    ''' moves it to Initializing.
    ''' </summary>
    Public Sub New(IPAddress As String)
        mIPAddress = IPAddress
        mCommandQueue = New BlockingQueue(Of CtrlEvent)()
        mTagEventQueue = New BlockingQueue(Of List(Of TagReportData))()
        mTxPowerList = New TransmitPowerTable()
        mRxSensitivityList = New ReceiveSensitivityTable()
        mProcessIdleOutTimer = New System.Threading.Timer(AddressOf IdleTimerElapsed, Nothing, -1, -1)
        mQuickScanTimer = New System.Threading.Timer(AddressOf QuickScanTimerElapsed, Nothing, -1, -1)
        mMusteringStopWatch = New Stopwatch()
        mRdrCap = New ReaderCapabilities()
        mConfig = New RFIDMode()
        mAntennaConfig = New Hashtable()
        mReadDisabledEvent = New System.Threading.AutoResetEvent(False)
        mWakeupInterval = DEFAULT_WAKEUP_INTERVAL_MS
        mQuickScan_Interval_MS = DEFAULT_QuickScanInterval
        mMusterScan_Interval_MS = DEFAULT_MusterScanInterval
        mIdle_Interval_MS = DEFAULT_IdleInterval
        mCurState = CtrlState.Constructed
    End Sub

    Public Property IPAddress As String
        Get
            Return mIPAddress
        End Get
        Set(value As String)
            mIPAddress = value
        End Set
    End Property

    ''' <summary>
    ''' True only while a connection object exists and reports itself connected. ThreadMain uses
    ''' this to choose between reconnecting and serving queues.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            Return mLLRPComm IsNot Nothing AndAlso mLLRPComm.IsConnected
        End Get
    End Property

    Public ReadOnly Property Id As String
        Get
            Return mId
        End Get
    End Property

    ''' <summary>
    ''' Listed manufacturer codes return fixed text. Any other code returns its decimal form, so a
    ''' code of 42 gives "42". ModeName treats the model code the same way.
    ''' </summary>
    Public ReadOnly Property MfrName As String
        Get
            Dim result As String
            Select Case mMfrNameCode
                Case 0
                    result = ""
                Case 25882
                    result = ""
                Case 161
                    result = ""
                Case Else
                    result = mMfrNameCode.ToString()
            End Select
            Return result
        End Get
    End Property

    Public ReadOnly Property ModeName As String
        Get
            Dim result As String
            Select Case mModelNameCode
                Case 0
                    result = ""
                Case 1000000
                    result = ""
                Case 1005000
                    result = ""
                Case 2001001
                    result = ""
                Case 2001002
                    result = ""
                Case 2001003
                    result = ""
                Case Else
                    result = mModelNameCode.ToString()
            End Select
            Return result
        End Get
    End Property

    Public ReadOnly Property FirmwareVersion As String
        Get
            Dim result As String
            If Not String.IsNullOrEmpty(mFirmwareVersion) Then
                result = mFirmwareVersion
            Else
                result = ""
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property NumAntennas As Integer
        Get
            Return mNumAntennas
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property IsIdle As Boolean
        Get
            Return mCurState = CtrlState.Idle
        End Get
    End Property

    ''' <summary>
    ''' Read from the detailed version that GetReaderCapabilities stores in mRdrCap. It stays empty
    ''' until a capabilities reply has supplied that custom parameter.
    ''' </summary>
    Public ReadOnly Property SerialNumber As String
        Get
            Dim result As String
            If mRdrCap Is Nothing OrElse mRdrCap.DetailedVersion Is Nothing Then
                result = ""
            Else
                result = mRdrCap.DetailedVersion.SerialNumber
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Combines SerialNumber and Id, so it is complete only after both GetReaderCapabilities and
    ''' GetReaderIdentification have run during InitDevice.
    ''' </summary>
    Public ReadOnly Property ActivationKey As String
        Get
            Return SerialNumber & "" & Id
        End Get
    End Property

    ''' <summary>
    ''' The interval setters change only the stored values. A new value applies the next time the
    ''' matching timer is armed or the muster check runs.
    ''' </summary>
    Public Property IdleInterval As Integer
        Get
            Return mIdle_Interval_MS
        End Get
        Set(value As Integer)
            mIdle_Interval_MS = value
        End Set
    End Property

    Public Property QuickScanInterval As Integer
        Get
            Return mQuickScan_Interval_MS
        End Get
        Set(value As Integer)
            mQuickScan_Interval_MS = value
        End Set
    End Property

    Public Property MusterScanInterval As Integer
        Get
            Return mMusterScan_Interval_MS
        End Get
        Set(value As Integer)
            mMusterScan_Interval_MS = value
        End Set
    End Property

    ''' <summary>
    ''' Queues a rebuild of the ROSpec from the current antenna table and RFID mode. The work
    ''' happens later on the control thread.
    ''' </summary>
    Public Sub ChangeAntennaConfig()
        mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.ChangeConfigSettings))
    End Sub

    Public Sub ClearAntennaConfiguration()
        mAntennaConfig.Clear()
    End Sub

    ''' <summary>
    ''' Accepts IDs from 1 up to mNumAntennas. With 4 antennas, IDs 1 to 4 pass and 0 or 5 fail.
    ''' Before InitDevice has counted antennas every ID fails.
    ''' </summary>
    Public Function IsValidAntennaId(AntennaId As Integer) As Boolean
        Return 1 <= AntennaId AndAlso Not (AntennaId > mNumAntennas)
    End Function

    Public Sub SetAntennaConfiguration(Config As AntennaConfig)
        SetAntennaConfiguration(Config.AntennaId, Config.Enabled, Config.TxPower_dBm, Config.RxSens_dBm)
    End Sub

    ''' <summary>
    ''' An existing entry is updated in place, keeping its Active flag and TagQueue. A new entry
    ''' starts with Active False. Nothing is sent to the reader here.
    ''' </summary>
    Public Sub SetAntennaConfiguration(AntennaId As Integer, Enabled As Boolean, TxPower_dBm As Double, RxSensitivity_dBm As Integer)
        If mAntennaConfig.Contains(AntennaId) Then
            Dim existing As AntennaControl = DirectCast(mAntennaConfig(AntennaId), AntennaControl)
            existing.AntId = CUShort(AntennaId)
            existing.RFIDAntenna = CUShort(AntennaId)
            existing.Enabled = Enabled
            existing.TxPower_dBm = TxPower_dBm
            existing.RxSensitivity_dBm = RxSensitivity_dBm
            Return
        End If
        Dim antenna As New AntennaControl()
        antenna.AntId = CUShort(AntennaId)
        antenna.RFIDAntenna = CUShort(AntennaId)
        antenna.Enabled = Enabled
        antenna.Active = False
        antenna.TxPower_dBm = TxPower_dBm
        antenna.RxSensitivity_dBm = RxSensitivity_dBm
        mAntennaConfig.Add(AntennaId, antenna)
    End Sub

    ''' <summary>
    ''' Returns 0 for an unknown antenna ID rather than failing. GetAntennaRxSensitivity does the
    ''' same.
    ''' </summary>
    Public Function GetAntennaTxPower(AntennaId As Integer) As Double
        Dim txPower As Double
        If mAntennaConfig.Contains(AntennaId) Then
            txPower = DirectCast(mAntennaConfig(AntennaId), AntennaControl).TxPower_dBm
        Else
            txPower = 0
        End If
        Return txPower
    End Function

    Public Function GetAntennaRxSensitivity(AntennaId As Integer) As Integer
        Dim rxSensitivity As Integer
        If mAntennaConfig.Contains(AntennaId) Then
            rxSensitivity = DirectCast(mAntennaConfig(AntennaId), AntennaControl).RxSensitivity_dBm
        Else
            rxSensitivity = 0
        End If
        Return rxSensitivity
    End Function

    Public Function GetAntennaConfig(AntennaId As Integer) As AntennaControl
        Dim antenna As AntennaControl
        If mAntennaConfig.Contains(AntennaId) Then
            antenna = DirectCast(mAntennaConfig(AntennaId), AntennaControl)
        Else
            antenna = Nothing
        End If
        Return antenna
    End Function

    ''' <summary>
    ''' Returns the live table, not a copy, or Nothing when it is empty. Callers must check for
    ''' Nothing rather than for a zero count.
    ''' </summary>
    Public Function GetAntennaList() As Hashtable
        Dim result As Hashtable
        If mAntennaConfig IsNot Nothing AndAlso mAntennaConfig.Count > 0 Then
            result = mAntennaConfig
        Else
            result = Nothing
        End If
        Return result
    End Function

    ''' <summary>
    ''' Only stores the mode. It reaches the reader when the next read command or
    ''' ChangeAntennaConfig rebuilds the ROSpec.
    ''' </summary>
    Public Sub SetRFIDConfig(ReaderMode As RFIDMode.RFIDModeIdentifier, Session As RFIDMode.RFIDSession, SearchMode As RFIDMode.RFIDSearchMode)
        mConfig.ReaderMode = ReaderMode
        mConfig.Session = Session
        mConfig.SearchMode = SearchMode
    End Sub

    ''' <summary>
    ''' Returns a copy, so changing the result does not alter the mode used by BuildROSpec.
    ''' </summary>
    Public Function GetRFIDConfig() As RFIDMode
        Return New RFIDMode(mConfig)
    End Function

    ''' <summary>
    ''' The event carries no Data, so the current inventory filter list is kept as it is. ReadType
    ''' can select QuickRead or MusterRead instead of a plain read.
    ''' </summary>
    Public Sub EnableRead(Optional ReadType As CtrlEventId = CtrlEventId.EnableRead)
        mCommandQueue.Enqueue(New CtrlEvent(ReadType))
    End Sub

    Public Sub DisableRead()
        mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.DisableRead))
    End Sub

    ''' <summary>
    ''' Resets the event, queues DisableRead and waits for HandleCommand to signal success. False
    ''' means timeout or a failed disable. Calling it from a TagsObserved or StatusChange handler
    ''' always times out, because those run on the control thread that must process the command.
    ''' </summary>
    Public Function DisableReadWithWait(Optional Timeout_ms As Integer = 1500) As Boolean
        Dim result As Boolean = False
        mReadDisabledEvent.Reset()
        DisableRead()
        If mReadDisabledEvent.WaitOne(Timeout_ms, False) Then
            result = True
        Else
            AppLogger.LogMsgUncond(LogLevel.Warning, "")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Turns filtering on with an empty history, so each tag is raised once more. Setting Nothing
    ''' instead is done only through a read command's filter type.
    ''' </summary>
    Public Sub ClearInventoryFilter()
        mInventorySeenList = New ArrayList()
    End Sub

    ''' <summary>
    ''' Control loop. Each pass checks for shutdown for up to 100 ms. When disconnected it
    ''' reconnects. Otherwise it drains all commands and up to 101 tag lists, waits for the next
    ''' event, and enforces the muster timeout. Exceptions fault and disconnect, and the next pass
    ''' reconnects.
    ''' </summary>
    Protected Overrides Sub ThreadMain()
        ' The array order fixes the WaitAny result: 0 is shutdown, 1 is a command, 2 is a tag
        ' list. Any other value is the timeout.
        Dim waitHandles As System.Threading.WaitHandle() = New System.Threading.WaitHandle() {MyBase.ShutdownEvent, mCommandQueue.WaitDequeue, mTagEventQueue.WaitDequeue}
        Dim quit As Boolean = False
        Dim waitResult As Integer = -1
        Dim reportCount As Integer = 0
        AppLogger.LogMsgUncond(LogLevel.Debug, "")
        Do
            Try
                If MyBase.ShutdownEvent.WaitOne(100, False) Then
                    quit = True
                ElseIf Not IsConnected Then
                    ' On failure this sleeps a second, so an unreachable reader is retried roughly
                    ' once per 1.1 s, counting the shutdown wait.
                    ConnectToReader()
                Else
                    reportCount = 0
                    While Not mCommandQueue.IsEmpty
                        HandleCommand(mCommandQueue.Dequeue())
                    End While
                    ' The limit stops a flood of reports from starving commands. With reportCount
                    ' starting at 0 and the test at 100 or less, at most 101 lists are handled
                    ' before commands are checked again.
                    While Not mTagEventQueue.IsEmpty AndAlso reportCount <= 100
                        HandleTagReport(mTagEventQueue.Dequeue())
                        reportCount += 1
                    End While
                    ' Events 0 to 2 need no action here: queued work is handled on the next pass,
                    ' and shutdown is caught by the check at the top of the loop.
                    waitResult = System.Threading.WaitHandle.WaitAny(waitHandles, mWakeupInterval, False)
                    Select Case waitResult
                        Case 0
                        Case 1
                        Case 2
                        Case Else
                            ' Only a real timeout triggers the probe. If the reader no longer
                            ' answers a version request, the link is treated as dead and torn down
                            ' for reconnection.
                            If waitResult = System.Threading.WaitHandle.WaitTimeout AndAlso mLLRPComm IsNot Nothing AndAlso Not mLLRPComm.GetSupportedVersion(mCurVer, mSupVer) Then
                                ChangeState(CtrlState.Faulted)
                                AppLogger.LogMsgUncond(LogLevel.Error, "")
                                DisconnectReader()
                            End If
                    End Select
                    ' Ends a muster scan after mMusterScan_Interval_MS with no tag-bearing report.
                    ' With the default 15000 ms, a report at 9 s restarts the clock and the scan
                    ' stops at about 24 s.
                    If mCurState = CtrlState.RunningMusterScan AndAlso mMusteringStopWatch.ElapsedMilliseconds > mMusterScan_Interval_MS Then
                        mMusteringStopWatch.Stop()
                        mMusteringStopWatch.Reset()
                        mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.DisableRead))
                    End If
                End If
            Catch ex As Exception
                ChangeState(CtrlState.Faulted)
                AppLogger.LogMsgUncond(LogLevel.Error, "")
                DisconnectReader()
                AppLogger.LogMsgUncond(LogLevel.Error, "", ex.Message)
            End Try
        Loop Until quit
        ' After shutdown the reader is reset and disconnected before the final Stopped state, so
        ' no ROSpec is left running.
        AppLogger.LogMsgUncond(LogLevel.Error, "")
        DisconnectReader()
        ChangeState(CtrlState.Stopped)
    End Sub

    ''' <summary>
    ''' Executes one queued command on the control thread. Every read command first applies the
    ''' optional InventoryFilterType in Data and then rebuilds and enables the ROSpec. Failures set
    ''' Faulted.
    ''' </summary>
    Private Sub HandleCommand(ctrlEvt As CtrlEvent)
        Select Case ctrlEvt.EventId
            Case CtrlEventId.ChangeConfigSettings
                If Not HandleChangeAntennaSettings() Then
                    AppLogger.LogMsgUncond(LogLevel.Error, "")
                    ChangeState(CtrlState.Faulted)
                End If

            Case CtrlEventId.EnableRead
                AppLogger.LogMsgUncond(LogLevel.Debug, "")
                mReadEnabled = True
                ' None turns filtering off. ClearFilter starts an empty list. FilterNoClear keeps
                ' earlier entries and creates a list only when none exists.
                If ctrlEvt.Data IsNot Nothing Then
                    Select Case DirectCast(ctrlEvt.Data, InventoryFilterType)
                        Case InventoryFilterType.None
                            mInventorySeenList = Nothing
                        Case InventoryFilterType.ClearFilter
                            mInventorySeenList = New ArrayList()
                        Case InventoryFilterType.FilterNoClear
                            If mInventorySeenList Is Nothing Then
                                mInventorySeenList = New ArrayList()
                            End If
                    End Select
                End If
                If HandleEnableRead() Then
                    AppLogger.LogMsgUncond(LogLevel.Debug, "")
                    ChangeState(CtrlState.Running)
                Else
                    AppLogger.LogMsgUncond(LogLevel.Error, "")
                    ChangeState(CtrlState.Faulted)
                End If

            Case CtrlEventId.QuickRead
                AppLogger.LogMsgUncond(LogLevel.Debug, "")
                ' A quick scan starts only from Idle, so a QuickRead queued while reading or
                ' faulted is dropped. The idle timer is stopped so it cannot queue another one.
                If mCurState = CtrlState.Idle Then
                    mProcessIdleOutTimer.Change(-1, -1)
                    mReadEnabled = True
                    If ctrlEvt.Data IsNot Nothing Then
                        Dim filterType As InventoryFilterType = DirectCast(ctrlEvt.Data, InventoryFilterType)
                        Select Case filterType
                            Case InventoryFilterType.None
                                mInventorySeenList = Nothing
                            Case InventoryFilterType.ClearFilter
                                mInventorySeenList = New ArrayList()
                            Case InventoryFilterType.FilterNoClear
                                If mInventorySeenList Is Nothing Then
                                    mInventorySeenList = New ArrayList()
                                End If
                        End Select
                    End If
                    mQuickScan_TagCount = 0
                    If HandleEnableRead() Then
                        AppLogger.LogMsgUncond(LogLevel.Debug, "", mQuickScan_Interval_MS.ToString(), mIdle_Interval_MS.ToString())
                        ChangeState(CtrlState.RunningQuickScan)
                        ' One-shot timer. When it fires, QuickScanTimerElapsed decides between
                        ' going idle and escalating to a muster scan.
                        mQuickScanTimer.Change(mQuickScan_Interval_MS, -1)
                    Else
                        AppLogger.LogMsgUncond(LogLevel.Error, "")
                        ChangeState(CtrlState.Faulted)
                    End If
                End If

            ' Unlike QuickRead, this does not check the state. QuickScanTimerElapsed queues it
            ' right after a DisableRead, when the state has just become Idle.
            Case CtrlEventId.MusterRead
                AppLogger.LogMsgUncond(LogLevel.Debug, "")
                mReadEnabled = True
                mProcessIdleOutTimer.Change(-1, -1)
                If ctrlEvt.Data IsNot Nothing Then
                    Dim filterType As InventoryFilterType = DirectCast(ctrlEvt.Data, InventoryFilterType)
                    Select Case filterType
                        Case InventoryFilterType.None
                            mInventorySeenList = Nothing
                        Case InventoryFilterType.ClearFilter
                            mInventorySeenList = New ArrayList()
                        Case InventoryFilterType.FilterNoClear
                            If mInventorySeenList Is Nothing Then
                                mInventorySeenList = New ArrayList()
                            End If
                    End Select
                End If
                mQuickScan_TagCount = 0
                If HandleEnableRead() Then
                    ChangeState(CtrlState.RunningMusterScan)
                    ' Starts the quiet-time clock that ThreadMain compares with
                    ' mMusterScan_Interval_MS. Each report with tags restarts it.
                    mMusteringStopWatch.Restart()
                    mMusteringStopWatch.Start()
                Else
                    AppLogger.LogMsgUncond(LogLevel.Error, "")
                    ChangeState(CtrlState.Faulted)
                End If

            Case CtrlEventId.IdleTimeExpired
                mProcessIdleOutTimer.Change(-1, -1)
                ' The expiry becomes an ordinary QuickRead with no Data, so the existing filter
                ' list is kept.
                mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.QuickRead))

            Case CtrlEventId.DisableRead
                ' Only on success does the state become Idle and the waiter in DisableReadWithWait
                ' get signalled. HandleDisableRead has already armed the idle timer either way.
                If HandleDisableRead() Then
                    mReadEnabled = False
                    ChangeState(CtrlState.Idle)
                    mReadDisabledEvent.Set()
                Else
                    AppLogger.LogMsgUncond(LogLevel.Error, "")
                    ChangeState(CtrlState.Faulted)
                End If

            ' ROSpecStopped needs no action. GetReaderStatus has no case at all, so it is dequeued
            ' and ignored.
            Case CtrlEventId.ROSpecStopped

            Case CtrlEventId.ReaderFault
                AppLogger.LogMsgUncond(LogLevel.Error, "")
                ChangeState(CtrlState.Faulted)
        End Select
    End Sub

    ''' <summary>
    ''' Does nothing when the state is unchanged, so repeated Faulted requests disconnect only once.
    ''' Exit and entry hooks run around the assignment, and their exceptions are logged, not thrown.
    ''' </summary>
    Protected Sub ChangeState(NewState As CtrlState)
        If mCurState <> NewState Then
            RaiseEvent StatusChange(Me, NewState)
            Try
                OnStateExit(mCurState)
                mPrevState = mCurState
                mCurState = NewState
                OnStateEntry(mCurState)
            Catch ex As Exception
                AppLogger.LogMsgUncond(LogLevel.Error, "", ex)
            End Try
        End If
    End Sub

    Protected Sub OnStateEntry(EnteringState As CtrlState)
        Try
            Select Case EnteringState
                Case CtrlState.Initializing
                Case CtrlState.Idle
                Case CtrlState.Running
                Case CtrlState.RunningQuickScan
                Case CtrlState.RunningMusterScan
                Case CtrlState.Stopped
                ' Entering Faulted tears the connection down. This is what makes ThreadMain
                ' reconnect and reinitialise on its next pass.
                Case CtrlState.Faulted
                    AppLogger.LogMsgUncond(LogLevel.Error, "")
                    DisconnectReader()
            End Select
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "", ex)
        End Try
    End Sub

    Protected Sub OnStateExit(ExitingState As CtrlState)
        Try
            Select Case ExitingState
                Case CtrlState.Initializing
                Case CtrlState.Idle
                Case CtrlState.Running
                Case CtrlState.RunningQuickScan
                Case CtrlState.RunningMusterScan
                Case CtrlState.Stopped
                Case CtrlState.Faulted
            End Select
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the link, runs InitDevice and raises ConnectionStatusChanged(True). It then restores
    ''' reading if mReadEnabled. If the address is empty or the connect fails, it faults and waits a
    ''' second. If initialisation fails, it disconnects and leaves the state at Initializing for the
    ''' next attempt.
    ''' </summary>
    Private Sub ConnectToReader()
        AppLogger.LogMsgUncond(LogLevel.Debug, "")
        ChangeState(CtrlState.Initializing)
        Dim connected As Boolean = False
        If Not String.IsNullOrEmpty(mIPAddress) Then
            AppLogger.LogMsgUncond(LogLevel.Debug, "", mIPAddress)
            connected = OpenConnection(mIPAddress)
            AppLogger.LogMsgUncond(LogLevel.Debug, "", connected)
        End If
        ' Both tests must fail. A connection object left connected still counts as connected.
        If Not connected AndAlso Not IsConnected Then
            AppLogger.LogMsgUncond(LogLevel.Error, "")
            ChangeState(CtrlState.Faulted)
            System.Threading.Thread.Sleep(1000)
            Return
        End If
        If InitDevice() Then
            AppLogger.LogMsgUncond(LogLevel.Debug, "", mReadEnabled)
            mWasConnected = True
            RaiseEvent ConnectionStatusChanged(True)
            ' After a reconnect the state shows Running if reads were enabled and Idle
            ' otherwise. InitDevice has deleted all ROSpecs, so the ROSpec is added and enabled
            ' again when reads were enabled.
            If mReadEnabled Then
                If Not HandleEnableRead() Then
                    ChangeState(CtrlState.Faulted)
                    Return
                End If
                If mCurState = CtrlState.RunningMusterScan Then
                    ChangeState(CtrlState.RunningMusterScan)
                    Return
                End If
                If mCurState = CtrlState.RunningQuickScan Then
                    ChangeState(CtrlState.RunningQuickScan)
                    Return
                End If
                ChangeState(CtrlState.Running)
                Return
            End If
            ChangeState(CtrlState.Idle)
            Return
        End If
        ' Disconnecting sets mLLRPComm to Nothing, so IsConnected is False and the next loop pass
        ' starts again from OpenConnection.
        AppLogger.LogMsgUncond(LogLevel.Error, "")
        DisconnectReader()
    End Sub

    ''' <summary>
    ''' Handlers are attached only when a new connection object is created. DisconnectReader removes
    ''' them and drops the object, so handlers are never attached twice. Reusing an existing object
    ''' disconnects it first.
    ''' </summary>
    Private Function OpenConnection(address As String) As Boolean
        If mLLRPComm Is Nothing Then
            mLLRPComm = New LLRPComm()
            AddHandler mLLRPComm.OnRoAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
            AddHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
            AddHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive
        Else
            mLLRPComm.Disconnect()
        End If
        mLLRPComm.ConnectAndWait(address)
        Return mLLRPComm.IsConnected
    End Function

    ''' <summary>
    ''' Raises the disconnected event only after a reported connect. If the link is still up, it
    ''' resets the reader to factory defaults and deletes all ROSpecs before closing.
    ''' </summary>
    Private Sub DisconnectReader()
        If mWasConnected Then
            mWasConnected = False
            RaiseEvent ConnectionStatusChanged(False)
        End If
        If mLLRPComm IsNot Nothing Then
            RemoveHandler mLLRPComm.OnRoAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
            RemoveHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
            RemoveHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive
            If mLLRPComm.IsConnected Then
                ResetDevice()
                mLLRPComm.Disconnect()
            End If
            mLLRPComm = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. It only queues a command so the reader is touched solely by
    ''' the control thread.
    ''' </summary>
    Private Sub IdleTimerElapsed(state As Object)
        mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.IdleTimeExpired))
    End Sub

    ''' <summary>
    ''' Stops the timer, queues DisableRead, and if any tags were seen also queues MusterRead. The
    ''' queue order makes the reader go Idle first and then start the muster scan.
    ''' </summary>
    Private Sub QuickScanTimerElapsed(state As Object)
        mQuickScanTimer.Change(-1, -1)
        mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.DisableRead))
        If mQuickScan_TagCount > 0 Then
            mQuickScan_TagCount = 0
            mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.MusterRead))
        End If
    End Sub

    ''' <summary>
    ''' Steps run in order and each needs the previous one to succeed. The reset clears ROSpecs,
    ''' extensions come before queries that return custom parameters, and capabilities fill the
    ''' power tables that SetReaderConfiguration needs. Event reporting is enabled last.
    ''' </summary>
    Protected Function InitDevice() As Boolean
        AppLogger.LogMsgUncond(LogLevel.Debug, "")
        Dim result As Boolean = False
        mNumAntennas = 0
        result = ResetDevice()
        AppLogger.LogMsgUncond(LogLevel.Debug, "", result)
        If result Then
            result = EnableImpinjExtensions()
        End If
        AppLogger.LogMsgUncond(LogLevel.Debug, "", result)
        If result Then
            result = GetReaderCapabilities()
        End If
        AppLogger.LogMsgUncond(LogLevel.Debug, "", result)
        If result Then
            result = GetReaderIdentification()
        End If
        AppLogger.LogMsgUncond(LogLevel.Debug, "", result)
        If result Then
            ' Rejects a reader that reported no antennas or no transmit power levels. mNumAntennas
            ' was zeroed above, so stale values from an earlier connection cannot pass.
            result = mNumAntennas > 0 AndAlso mTxPowerList.Count > 0
        End If
        AppLogger.LogMsgUncond(LogLevel.Debug, "", result)
        If result Then
            result = SetReaderConfiguration()
        End If
        AppLogger.LogMsgUncond(LogLevel.Debug, "", result)
        If result Then
            result = mLLRPComm.EnableEventsAndReports()
        End If
        AppLogger.LogMsgUncond(LogLevel.Debug, "", result)
        Return result
    End Function

    ''' <summary>
    ''' Restores factory settings, then deletes ROSpecs with ID 0, which in LLRP means all of them.
    ''' The delete runs only if the reset succeeded.
    ''' </summary>
    Protected Function ResetDevice() As Boolean
        Dim result As Boolean = False
        result = mLLRPComm.ResetToFactoryDefaults()
        If result Then
            result = mLLRPComm.DeleteROSpec(0UI)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Sends the vendor enable-extensions message. Success requires a reply of the matching
    ''' response type with status M_Success; any other reply or status returns False.
    ''' </summary>
    Protected Function EnableImpinjExtensions() As Boolean
        Dim request As New Impinj.IMPINJ_ENABLE_EXTENSIONS(0UI)
        Dim response As Message = Nothing
        Dim errorMsg As ERROR_MESSAGE = Nothing
        mLLRPComm.SendMessage(Of Message)(request, response, errorMsg)
        Dim success As Boolean = False
        If response IsNot Nothing Then
            Dim extensionsResponse As Impinj.IMPINJ_ENABLE_EXTENSIONS_RESPONSE = TryCast(response, Impinj.IMPINJ_ENABLE_EXTENSIONS_RESPONSE)
            If extensionsResponse IsNot Nothing Then
                If extensionsResponse.LLRPStatus.StatusCode = StatusCode.M_Success Then
                    success = True
                Else
                    AppLogger.LogMsgUncond(LogLevel.Warning, "", extensionsResponse.LLRPStatus.ToString())
                End If
            End If
        Else
            errorMsg = DirectCast(response, ERROR_MESSAGE)
            If errorMsg IsNot Nothing Then
                AppLogger.LogMsgUncond(LogLevel.Warning, "", CUShort(errorMsg.LLRPStatus.StatusCode), errorMsg.LLRPStatus.StatusCode.ToString(), errorMsg.LLRPStatus.ErrorDescription)
            Else
                AppLogger.LogMsgUncond(LogLevel.Error, "")
            End If
        End If
        Return success
    End Function

    ''' <summary>
    ''' Stores the reader ID as text built from its bytes. EPC IDs also carry their bit length, so a
    ''' 12-byte ID gives 96. The method returns True even if the reply has no Identification
    ''' parameter, leaving mId unchanged.
    ''' </summary>
    Protected Function GetReaderIdentification() As Boolean
        Dim result As Boolean
        Dim parameters As List(Of Parameter) = Nothing
        If mLLRPComm.GetReaderConfig(GetReaderConfigRequestedData.Identification, parameters, 0US, 0US, 0US) Then
            For Each param As Parameter In parameters
                Dim paramType As ParameterType = CType(param.Type, ParameterType)
                If paramType = ParameterType.Identification Then
                    Dim ident As Identification = DirectCast(param, Identification)
                    Select Case ident.IDType
                        Case IdentificationType.MAC_Address
                            mId = ArrayEx.AsString(Of Byte)(ident.ReaderID.ToArray(), "", "")
                        Case IdentificationType.EPC
                            mId = String.Format("", ident.ReaderID.Count * 8, ArrayEx.AsString(Of Byte)(ident.ReaderID.ToArray(), "", ""))
                        Case Else
                            mId = ArrayEx.AsString(Of Byte)(ident.ReaderID.ToArray(), "", "")
                    End Select
                End If
            Next
            result = True
        Else
            AppLogger.LogMsgUncond(LogLevel.Error, "")
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Clears both power tables first so a reconnect does not mix entries from two replies. It then
    ''' collects device data, receive sensitivity entries and transmit power levels, which sit
    ''' nested under regulatory and band capabilities, keyed by table index.
    ''' </summary>
    Protected Function GetReaderCapabilities() As Boolean
        mTxPowerList.Clear()
        mRxSensitivityList.Clear()
        Dim result As Boolean
        Dim parameters As List(Of Parameter) = Nothing
        If mLLRPComm.GetReaderCapabilities(GetReaderCapabilitiesRequestedData.All, parameters) Then
            For Each param As Parameter In parameters
                Select Case param.Type
                    Case ParameterType.GeneralDeviceCapabilities
                        Dim deviceCaps As GeneralDeviceCapabilities = DirectCast(param, GeneralDeviceCapabilities)
                        mMfrNameCode = deviceCaps.DeviceManufacturerName
                        mModelNameCode = deviceCaps.ModelName
                        mFirmwareVersion = deviceCaps.ReaderFirmwareVersion
                        ' A reader reporting 32 antennas is recorded as 18.
                        mNumAntennas = Math.Min(CInt(deviceCaps.MaxNumberOfAntennaSupported), MAX_ANTENNAS)
                        For Each subParam As Parameter In deviceCaps.SubParameters
                            If subParam.Type = ParameterType.ReceiveSensitivityTableEntry Then
                                Dim sensitivityEntry As ReceiveSensitivityTableEntry = DirectCast(subParam, ReceiveSensitivityTableEntry)
                                mRxSensitivityList.Add(sensitivityEntry.Index, sensitivityEntry.ReceiveSensitivityValue)
                            End If
                        Next
                    Case ParameterType.RegulatoryCapabilities
                        Dim regulatoryCaps As RegulatoryCapabilities = DirectCast(param, RegulatoryCapabilities)
                        For Each subParam As Parameter In regulatoryCaps.SubParameters
                            If subParam.Type = ParameterType.UHFBandCapabilities Then
                                Dim bandCaps As UHFBandCapabilities = DirectCast(subParam, UHFBandCapabilities)
                                For Each bandParam As Parameter In bandCaps.SubParameters
                                    If bandParam.Type = ParameterType.TransmitPowerLevelTableEntry Then
                                        Dim powerEntry As TransmitPowerLevelTableEntry = DirectCast(bandParam, TransmitPowerLevelTableEntry)
                                        mTxPowerList.Add(powerEntry.Index, powerEntry.TransmitPowerValue)
                                    End If
                                Next
                            End If
                        Next
                    Case ParameterType.Custom
                        Dim subtype As UInteger = DirectCast(param, CustomParameter).ParameterSubtype
                        ' The custom parameter with subtype 29 is kept as the detailed version,
                        ' which SerialNumber reads.
                        If subtype = 29UI Then
                            mRdrCap.DetailedVersion = DirectCast(param, Impinj.ImpinjDetailedVersion)
                        End If
                    Case 142
                    Case 327
                End Select
            Next
            result = True
        Else
            AppLogger.LogMsgUncond(LogLevel.Error, "")
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Sets reader-wide defaults. Buffer-fill, exception and antenna events are on; ROSpec and
    ''' AISpec events are off. An antenna configuration for ID 0, meaning all antennas in LLRP, uses
    ''' receiver index 1, hop table 1 and the transmit index for mTxPower_dBm. Success requires a
    ''' M_Success response.
    ''' </summary>
    Protected Function SetReaderConfiguration() As Boolean
        Dim eventSpec As New ReaderEventNotificationSpec()
        eventSpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.ROSpec_Event, False))
        eventSpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.Report_Buffer_Fill_Warning, True))
        eventSpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.Reader_Exception_Event, True))
        eventSpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.AISpec_Event, False))
        eventSpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.Antenna_Event, True))
        Dim txPowerIndex As UShort = mTxPowerList.GetTxPowerIndex(mTxPower_dBm)
        mRxSensitivityList.GetRxSensitivityIndex(mRxSensitivity_dBm)
        Dim antennaConfiguration As New AntennaConfiguration(0US)
        antennaConfiguration.RFReceiver.Add(New RFReceiver(1US))
        antennaConfiguration.RFTransmitter.Add(New RFTransmitter(1US, 0US, txPowerIndex))
        Dim inventoryCommand As New C1G2InventoryCommand(False)
        ' Mode index 1000 matches RFIDModeIdentifier.AutoSet. Singulation uses session 1 with a
        ' tag population of 10 and dual-target search. BuildROSpec later supplies per-antenna
        ' settings inside the ROSpec.
        inventoryCommand.SubParameters.Add(New C1G2RFControl(1000US, 0US))
        inventoryCommand.SubParameters.Add(New C1G2SingulationControl(CByte(1), 10US, 0UI))
        inventoryCommand.SubParameters.Add(New Impinj.ImpinjInventorySearchMode(Impinj.ImpinjInventorySearchType.Dual_Target))
        antennaConfiguration.AirProtocolInventoryCommandSettings.Add(inventoryCommand)
        AppLogger.LogMsgUncond(LogLevel.Debug, "", 3US, 4US, 1US, 2US)
        Dim setConfig As New SET_READER_CONFIG(0UI, False)
        setConfig.SubParameters.Add(eventSpec)
        setConfig.SubParameters.Add(antennaConfiguration)
        Dim response As Message = Nothing
        Dim errorMsg As ERROR_MESSAGE = Nothing
        mLLRPComm.SendMessage(setConfig, response)
        Dim success As Boolean = False
        If response IsNot Nothing Then
            Dim configResponse As SET_READER_CONFIG_RESPONSE = TryCast(response, SET_READER_CONFIG_RESPONSE)
            If configResponse IsNot Nothing Then
                If configResponse.LLRPStatus.StatusCode = StatusCode.M_Success Then
                    success = True
                Else
                    AppLogger.LogMsgUncond(LogLevel.Warning, "", configResponse.LLRPStatus.ToString())
                End If
            End If
        Else
            errorMsg = DirectCast(response, ERROR_MESSAGE)
            If errorMsg IsNot Nothing Then
                AppLogger.LogMsgUncond(LogLevel.Warning, "", CUShort(errorMsg.LLRPStatus.StatusCode), errorMsg.LLRPStatus.StatusCode.ToString(), errorMsg.LLRPStatus.ErrorDescription)
            Else
                AppLogger.LogMsgUncond(LogLevel.Error, "")
            End If
        End If
        Return success
    End Function

    ''' <summary>
    ''' Writes one GPO port state through SET_READER_CONFIG. It returns True only for a
    ''' SET_READER_CONFIG_RESPONSE with M_Success.
    ''' </summary>
    Protected Function SetGPOWriteData(PortNum As UShort, State As Boolean) As Boolean
        Dim gpoData As New GPOWriteData(PortNum, State)
        Dim setConfig As New SET_READER_CONFIG(0UI, False)
        setConfig.SubParameters.Add(gpoData)
        Dim response As Message = Nothing
        Dim errorMsg As ERROR_MESSAGE = Nothing
        mLLRPComm.SendMessage(setConfig, response)
        Dim success As Boolean = False
        If response IsNot Nothing Then
            Dim configResponse As SET_READER_CONFIG_RESPONSE = TryCast(response, SET_READER_CONFIG_RESPONSE)
            If configResponse IsNot Nothing Then
                If configResponse.LLRPStatus.StatusCode = StatusCode.M_Success Then
                    success = True
                Else
                    AppLogger.LogMsgUncond(LogLevel.Warning, "", configResponse.LLRPStatus.ToString())
                End If
            End If
        Else
            If errorMsg IsNot Nothing Then
                AppLogger.LogMsgUncond(LogLevel.Warning, "", CUShort(errorMsg.LLRPStatus.StatusCode), errorMsg.LLRPStatus.StatusCode.ToString(), errorMsg.LLRPStatus.ErrorDescription)
            Else
                AppLogger.LogMsgUncond(LogLevel.Error, "")
            End If
        End If
        Return success
    End Function

    ''' <summary>
    ''' Deletes access specs and ROSpecs with ID 0, meaning all of them. With no connection object
    ''' it does nothing and returns True.
    ''' </summary>
    Protected Function DeleteAllSpecs() As Boolean
        Dim result As Boolean = True
        If mLLRPComm IsNot Nothing Then
            result = mLLRPComm.DeleteAccessSpec(0UI)
            result = mLLRPComm.DeleteROSpec(0UI)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Raised by LLRPComm. It only hands the tag list to the control thread through mTagEventQueue
    ''' and swallows exceptions. During a muster scan, any report with tags restarts the quiet-time
    ''' stopwatch so the scan continues.
    ''' </summary>
    Protected Sub mLLRPComm_OnROAccessReportReceived(sender As LLRPComm, ROAccessReport As RO_ACCESS_REPORT)
        Try
            If ROAccessReport IsNot Nothing Then
                If ROAccessReport.TagReportData.Count > 0 Then
                    If mCurState = CtrlState.RunningMusterScan Then
                        mMusteringStopWatch.Restart()
                    End If
                End If
                mTagEventQueue.Enqueue(ROAccessReport.TagReportData, 250)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Walks the notification's sub-parameters and formats a text per event type. ROSpec, antenna
    ''' and connection events have specific formats, type 254 is passed over, and other types use
    ''' their ToString.
    ''' </summary>
    Protected Sub mLLRPComm_OnReaderEventNotification(sender As LLRPComm, ReaderEventNtfData As ReaderEventNotificationData)
        For Each param As Parameter In ReaderEventNtfData.SubParameters
            Dim eventText As String = Nothing
            Select Case param.Type
                Case ParameterType.ROSpecEvent
                    Dim roSpecEvt As ROSpecEvent = DirectCast(param, ROSpecEvent)
                    eventText = String.Format("", roSpecEvt.ROSpecID, roSpecEvt.EventType, roSpecEvt.PreemptingROSpecID)
                    If roSpecEvt.ROSpecID = mROSpec.ROSpecID AndAlso roSpecEvt.EventType = ROSpecEventType.End_Of_ROSpec Then
                    End If
                Case ParameterType.AntennaEvent
                    Dim antennaEvt As AntennaEvent = DirectCast(param, AntennaEvent)
                    eventText = String.Format("", antennaEvt.AntennaID, antennaEvt.EventType)
                Case ParameterType.ConnectionAttemptEvent
                    Dim attemptEvt As ConnectionAttemptEvent = DirectCast(param, ConnectionAttemptEvent)
                    eventText = String.Format("", attemptEvt.Status)
                Case ParameterType.ConnectionCloseEvent
                    Dim closeEvt As ConnectionCloseEvent = DirectCast(param, ConnectionCloseEvent)
                    eventText = String.Format("")
                Case 254
                Case Else
                    eventText = param.ToString()
            End Select
        Next
    End Sub

    Protected Sub mLLRPComm_OnKeepAlive(sender As LLRPComm)
    End Sub

    ''' <summary>
    ''' Passes the requested values through the reader's power and sensitivity tables before
    ''' converting them to indices, so both tables must have been filled by GetReaderCapabilities.
    ''' The same inventory command object is attached to every antenna.
    ''' </summary>
    Protected Function BuildAntennaConfiguration(AntennaId As UShort, TxPower_dBm As Double, RxSensitivity_dBm As Integer, C1G2IC As C1G2InventoryCommand) As AntennaConfiguration
        TxPower_dBm = mTxPowerList.FindClosestTxPower(TxPower_dBm)
        RxSensitivity_dBm = mRxSensitivityList.FindClosestRxSensitivity(RxSensitivity_dBm)
        Dim antennaConfiguration As New AntennaConfiguration(AntennaId)
        antennaConfiguration.RFReceiver.Add(New RFReceiver(mRxSensitivityList.GetRxSensitivityIndex(RxSensitivity_dBm)))
        antennaConfiguration.RFTransmitter.Add(New RFTransmitter(1US, 0US, mTxPowerList.GetTxPowerIndex(TxPower_dBm)))
        antennaConfiguration.AirProtocolInventoryCommandSettings.Add(C1G2IC)
        Return antennaConfiguration
    End Function

    ''' <summary>
    ''' Builds a disabled ROSpec with ID ROSPEC_ID. It starts immediately once enabled and has null
    ''' stop triggers for both the ROSpec and the AISpec, so it inventories until disabled. It
    ''' covers only antennas marked Enabled; if none are enabled, the AntennaIDs list is empty.
    ''' </summary>
    Protected Function BuildROSpec(Config As RFIDMode) As ROSpec
        Dim boundarySpec As New ROBoundarySpec()
        boundarySpec.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate)
        boundarySpec.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Null, 0UI)
        Dim aiStopTrigger As New AISpecStopTrigger(AISpecStopTriggerType.Null, 0UI)
        Dim inventoryCommand As New C1G2InventoryCommand(False)
        ' Enum values are sent as raw LLRP numbers. DenseReader_M8 becomes mode index 3 and
        ' AutoSet becomes 1000; Session2 becomes session byte 2. Tag population here is 100.
        inventoryCommand.SubParameters.Add(New C1G2RFControl(CUShort(Config.ReaderMode), 0US))
        inventoryCommand.SubParameters.Add(New C1G2SingulationControl(CByte(Config.Session), 100US, 0UI))
        ' Each search mode maps to the vendor search type of the same name. Any unlisted value
        ' falls back to Reader_Selected.
        Select Case Config.SearchMode
            Case RFIDMode.RFIDSearchMode.Dual_Target
                inventoryCommand.SubParameters.Add(New Impinj.ImpinjInventorySearchMode(Impinj.ImpinjInventorySearchType.Dual_Target))
            Case RFIDMode.RFIDSearchMode.Reader_Selected
                inventoryCommand.SubParameters.Add(New Impinj.ImpinjInventorySearchMode(Impinj.ImpinjInventorySearchType.Reader_Selected))
            Case RFIDMode.RFIDSearchMode.Single_Target
                inventoryCommand.SubParameters.Add(New Impinj.ImpinjInventorySearchMode(Impinj.ImpinjInventorySearchType.Single_Target))
            Case RFIDMode.RFIDSearchMode.Single_Target_With_Suppression
                inventoryCommand.SubParameters.Add(New Impinj.ImpinjInventorySearchMode(Impinj.ImpinjInventorySearchType.Single_Target_With_Suppression))
            Case Else
                inventoryCommand.SubParameters.Add(New Impinj.ImpinjInventorySearchMode(Impinj.ImpinjInventorySearchType.Reader_Selected))
        End Select
        Dim aiSpecParam As New AISpec()
        Dim inventorySpec As New InventoryParameterSpec(1US, AirProtocols.EPCGlobalClass1Gen2)
        For Each entry As DictionaryEntry In mAntennaConfig
            Dim antenna As AntennaControl = DirectCast(entry.Value, AntennaControl)
            If antenna.Enabled Then
                aiSpecParam.AntennaIDs.Add(antenna.AntId)
                inventorySpec.SubParameters.Add(BuildAntennaConfiguration(antenna.AntId, antenna.TxPower_dBm, antenna.RxSensitivity_dBm, inventoryCommand))
            End If
        Next
        aiSpecParam.SubParameters.Add(aiStopTrigger)
        aiSpecParam.SubParameters.Add(inventorySpec)
        Dim contentSelector As New TagReportContentSelector()
        contentSelector.EnableAccessSpecID = True
        contentSelector.EnableAntennaID = True
        contentSelector.EnableChannelIndex = False
        contentSelector.EnableFirstSeenTimestamp = False
        contentSelector.EnableInventoryParameterSpecID = False
        contentSelector.EnableLastSeenTimestamp = False
        contentSelector.EnablePeakRSSI = True
        contentSelector.EnableROSpecID = False
        contentSelector.EnableSpecIndex = False
        contentSelector.EnableTagSeenCount = False
        ' PC bits are requested but CRC is not. HandleTagReport needs the PC word, together with
        ' the EPC words, to build the EPC encoding.
        Dim memorySelector As New C1G2EPCMemorySelector(False, True)
        contentSelector.SubParameters.Add(memorySelector)
        Dim impinjSelector As New Impinj.ImpinjTagReportContentSelector()
        ' Enables the serialized TID that HandleTagReport reads from custom subtype 55. That TID
        ' is also the key for the seen-tag filter.
        impinjSelector.SubParameters.Add(New Impinj.ImpinjEnableSerializedTID(Impinj.ImpinjSerializedTIDMode.Enabled))
        ' N equals 1, so the reader is asked to report after every tag rather than batching until
        ' the ROSpec ends.
        Dim reportSpec As New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1US)
        reportSpec.SubParameters.Add(contentSelector)
        reportSpec.SubParameters.Add(impinjSelector)
        Dim roSpecResult As New ROSpec(ROSPEC_ID, CByte(0), ROSpecState.Disabled)
        roSpecResult.SubParameters.Add(boundarySpec)
        roSpecResult.SubParameters.Add(aiSpecParam)
        roSpecResult.SubParameters.Add(reportSpec)
        Return roSpecResult
    End Function

    ''' <summary>
    ''' Decodes each TagReportData into antenna, RSSI, PC word, EPC and serialized TID, then builds
    ''' a TagActivity. Activities pass through the seen-tag filter and are raised together once per
    ''' list. In Idle it returns at the first report without raising anything. Exceptions are logged
    ''' as warnings.
    ''' </summary>
    Protected Sub HandleTagReport(TRDList As List(Of TagReportData))
        If TRDList Is Nothing Then
            AppLogger.LogMsgUncond(LogLevel.Error, "")
            Return
        End If
        Try
            Dim tagAntenna As UShort
            Dim pcWord As UShort
            Dim epcWords As UShort()
            Dim serializedTidList As ArrayList
            Dim tidWords As List(Of UShort)
            Dim tagRssi As SByte
            Dim observedTags As ArrayList
            ' Counts reports, not distinct tags. Three reports of one tag add 3, and any count
            ' above zero escalates the quick scan to a muster scan.
            If mCurState = CtrlState.RunningQuickScan Then
                mQuickScan_TagCount += TRDList.Count
            End If
            pcWord = 0
            epcWords = Nothing
            tidWords = Nothing
            tagRssi = 0
            observedTags = New ArrayList()
            For Each report As TagReportData In TRDList
                ' Per-report values are reset so a field missing from one report cannot carry over
                ' from the previous one.
                tagAntenna = 0
                pcWord = 0
                epcWords = Nothing
                serializedTidList = Nothing
                tagRssi = 0
                For Each param As Parameter In report.SubParameters
                    Select Case CType(param.Type, ParameterType)
                        Case ParameterType.AntennaID
                            tagAntenna = DirectCast(param, AntennaID).AntennaID
                        Case ParameterType.FirstSeenTimestampUTC
                        Case ParameterType.FirstSeenTimestampUptime
                        Case ParameterType.LastSeenTimestampUTC
                        Case ParameterType.LastSeenTimestampUptime
                        Case ParameterType.PeakRSSI
                            tagRssi = DirectCast(param, PeakRSSI).PeakRSSI
                        Case ParameterType.ChannelIndex
                        Case ParameterType.TagSeenCount
                        Case ParameterType.ROSpecID
                        Case ParameterType.InventoryParameterSpecID
                        Case ParameterType.C1G2CRC
                        Case ParameterType.C1G2PC
                            pcWord = DirectCast(param, C1G2PC).PCBits
                        Case ParameterType.EPC96
                            epcWords = DirectCast(param, EPC96).EPCAsWords
                        Case ParameterType.SpecIndex
                        Case ParameterType.ClientRequestOpSpecResult
                        Case ParameterType.AccessSpecID
                        Case ParameterType.EPCData
                            epcWords = DirectCast(param, EPCData).EPCAsWords
                        Case ParameterType.Custom
                            Dim subtype As UInteger = DirectCast(param, CustomParameter).ParameterSubtype
                            ' Subtype 55 carries the serialized TID words. An empty word list
                            ' leaves serializedTidList as Nothing.
                            If subtype = 55UI Then
                                tidWords = DirectCast(param, Impinj.ImpinjSerializedTID).TID
                                If tidWords.Count > 0 Then
                                    serializedTidList = New ArrayList()
                                    For Each word As UShort In tidWords
                                        serializedTidList.Add(word)
                                    Next
                                End If
                            End If
                        Case ParameterType.C1G2ReadOpSpecResult
                        Case ParameterType.C1G2WriteOpSpecResult
                        Case ParameterType.C1G2KillOpSpecResult
                    End Select
                Next
                ' Without EPC96 or EPCData the activity is built with a Nothing EPC.
                Dim epc As TDS.EPCEncoding = Nothing
                If epcWords IsNot Nothing Then
                    epc = TDS.EPCEncodingFactory.Create(pcWord, epcWords)
                End If
                Select Case mCurState
                    Case CtrlState.Idle
                        Return
                    Case CtrlState.Running, CtrlState.RunningQuickScan, CtrlState.RunningMusterScan
                        Dim activity As New TagActivity(epc, tagAntenna, tagRssi, serializedTidList)
                        activity.RSSI = tagRssi
                        ' A tag with no TID has a Nothing key. Once one such tag is in the list,
                        ' later TID-less tags count as already seen until the filter is cleared.
                        If mInventorySeenList IsNot Nothing Then
                            If Not mInventorySeenList.Contains(activity.SerializedTIDString()) Then
                                mInventorySeenList.Add(activity.SerializedTIDString())
                                observedTags.Add(activity)
                            End If
                        Else
                            observedTags.Add(activity)
                        End If
                End Select
            Next
            Select Case mCurState
                Case CtrlState.Running, CtrlState.RunningQuickScan, CtrlState.RunningMusterScan
                    If observedTags.Count > 0 Then
                        HandleProductTags(observedTags)
                    End If
            End Select
            TRDList.Clear()
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Warning, "", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raises TagsObserved synchronously on the control thread, so a slow handler delays all queued
    ''' commands and reports.
    ''' </summary>
    Protected Sub HandleProductTags(TagList As ArrayList)
        RaiseEvent TagsObserved(Me, TagList)
    End Sub

    ''' <summary>
    ''' Rebuilds the ROSpec from the current antenna table and mode and adds it. It is enabled only
    ''' when reads are wanted, so a change while Idle leaves the new ROSpec disabled until the next
    ''' read command.
    ''' </summary>
    Protected Function HandleChangeAntennaSettings() As Boolean
        Dim result As Boolean = False
        If DeleteAllSpecs() Then
            mROSpec = BuildROSpec(mConfig)
            result = mLLRPComm.AddROSpec(mROSpec)
            If mReadEnabled Then
                If result Then
                    result = mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
                End If
            End If
        Else
            AppLogger.LogMsgUncond(LogLevel.Error, "")
            ChangeState(CtrlState.Faulted)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Always rebuilds from scratch: delete all specs, build, add, enable. Antenna or mode edits
    ''' made since the last read therefore take effect.
    ''' </summary>
    Protected Function HandleEnableRead() As Boolean
        Dim result As Boolean = False
        If DeleteAllSpecs() Then
            mROSpec = BuildROSpec(mConfig)
            result = mLLRPComm.AddROSpec(mROSpec)
            If result Then
                result = mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Arms the idle timer first, so every disable, including those that end quick and muster
    ''' scans, starts the countdown to the next automatic QuickRead. The result comes from
    ''' DeleteAllSpecs.
    ''' </summary>
    Protected Function HandleDisableRead() As Boolean
        mProcessIdleOutTimer.Change(mIdle_Interval_MS, -1)
        mLLRPComm.DisableROSpec(mROSpec.ROSpecID)
        Return DeleteAllSpecs()
    End Function

    ''' <summary>
    ''' Unit of work in mCommandQueue. For read commands, Data holds an optional
    ''' InventoryFilterType. ToString appends Data for log output.
    ''' </summary>
    Public Class CtrlEvent
        Public EventId As CtrlEventId
        Public Data As Object

        Public Sub New(EventId As CtrlEventId)
            Me.New(EventId, Nothing)
        End Sub

        Public Sub New(EventId As CtrlEventId, Data As Object)
            Me.EventId = EventId
            Me.Data = Data
        End Sub

        Public Overrides Function ToString() As String
            Dim text As String = EventId.ToString()
            If Data IsNot Nothing Then
                text = text & "" & Data.ToString()
            End If
            Return text
        End Function
    End Class

    ''' <summary>
    ''' RFID settings applied by BuildROSpec. The defaults are AutoSet, Single_Target and Session0.
    ''' The copy constructor lets GetRFIDConfig return an independent copy.
    ''' </summary>
    Public Class RFIDMode
        Public ReaderMode As RFIDModeIdentifier
        Public SearchMode As RFIDSearchMode
        Public Session As RFIDSession

        Public Sub New()
            ReaderMode = RFIDModeIdentifier.AutoSet
            SearchMode = RFIDSearchMode.Single_Target
            Session = RFIDSession.Session0
        End Sub

        Public Sub New(ReaderMode As RFIDModeIdentifier, SearchMode As RFIDSearchMode, Session As RFIDSession, ROSpec_TriggerDuration As UInteger)
            Me.ReaderMode = ReaderMode
            Me.SearchMode = SearchMode
            Me.Session = Session
        End Sub

        Public Sub New(NewValue As RFIDMode)
            ReaderMode = NewValue.ReaderMode
            SearchMode = NewValue.SearchMode
            Session = NewValue.Session
        End Sub

        Public Overrides Function ToString() As String
            Return ReaderMode.ToString() & "" & SearchMode.ToString() & "" & Session.ToString()
        End Function

        ''' <summary>
        ''' Values are sent unchanged as the C1G2RFControl mode index.
        ''' </summary>
        Public Enum RFIDModeIdentifier
            MaxThroughput = 0
            HybridMode = 1
            DenseReader_M4 = 2
            DenseReader_M8 = 3
            MaxMiller = 4
            AutoSet = 1000
            AutoSet_Statid = 1002
            AutoSet_Static_Fast = 1003
            AutoSet_Static_DRM = 1004
        End Enum

        Public Enum RFIDSearchMode
            Reader_Selected = 0
            Single_Target = 1
            Dual_Target = 2
            Single_Target_With_Suppression = 3
        End Enum

        Public Enum RFIDSession
            Session0 = 0
            Session1 = 1
            Session2 = 2
            Session3 = 3
        End Enum
    End Class

    Public Class AntennaStatus
        Public Active As Boolean
        Public TxPower_dBm As Double
        Public RxSensitivity_dBm As Integer

        Public Sub New(Active As Boolean, TxPower_dBm As Double, RxSens_dBm As Integer)
            Me.Active = Active
            Me.TxPower_dBm = TxPower_dBm
            RxSensitivity_dBm = RxSens_dBm
        End Sub
    End Class

    ''' <summary>
    ''' Entry in mAntennaConfig. AntId and RFIDAntenna are both set to the table key by
    ''' SetAntennaConfiguration. Only Enabled, the power and the sensitivity are read by
    ''' BuildROSpec.
    ''' </summary>
    Public Class AntennaControl
        Public AntId As UShort
        Public RFIDAntenna As UShort
        Public Enabled As Boolean
        Public Active As Boolean
        Public TxPower_dBm As Double
        Public RxSensitivity_dBm As Integer
        Public TagQueue As BlockingQueue(Of TagActivity)
    End Class

    ''' <summary>
    ''' Input bundle for SetAntennaConfiguration, which copies each field into the matching
    ''' AntennaControl.
    ''' </summary>
    Public Class AntennaConfig
        Public AntennaId As Integer
        Public TxPower_dBm As Double
        Public RxSens_dBm As Integer
        Public Enabled As Boolean

        Public Sub New(AntennaId As Integer, TxPower_dBm As Double, RxSens_dBm As Integer, Enabled As Boolean)
            Me.AntennaId = AntennaId
            Me.TxPower_dBm = TxPower_dBm
            Me.RxSens_dBm = RxSens_dBm
            Me.Enabled = Enabled
        End Sub
    End Class

    Partial Public Class TagActivity
        Public EPCTag As TDS.EPCEncoding
        Public Antenna As Integer
        Public RSSI As SByte
        Public SerializedTID As ArrayList
        Public UserMem As ArrayList

        Public Sub New(Tag As TDS.EPCMemory, Ant As Integer, RSSI As SByte)
            Me.New(Tag, Ant, RSSI, Nothing, Nothing)
        End Sub

        Public Sub New(Tag As TDS.EPCMemory, Ant As Integer, RSSI As SByte, SerializedTID As ArrayList)
            Me.New(Tag, Ant, RSSI, SerializedTID, Nothing)
        End Sub

        ''' <summary>
        ''' Converts the TID word list to a UShort array and writes it through ByteWriter. It needs
        ''' SerializedTID to be non-null.
        ''' </summary>
        Public Function SerializedTIDAsBytes() As Byte()
            Dim writer As New ByteWriter()
            Dim words As UShort() = DirectCast(SerializedTID.ToArray(GetType(UShort)), UShort())
            writer.Write(words)
            Return writer.Data
        End Function

        ''' <summary>
        ''' Nothing for a missing or empty TID, otherwise the words as text. HandleTagReport uses
        ''' this as the seen-filter key.
        ''' </summary>
        Public Function SerializedTIDString() As String
            Dim text As String
            If SerializedTID Is Nothing OrElse SerializedTID.Count = 0 Then
                text = Nothing
            Else
                text = ArrayEx.AsString(Of UShort)(DirectCast(SerializedTID.ToArray(GetType(UShort)), UShort()), "", "")
            End If
            Return text
        End Function

        ''' <summary>
        ''' Empty text when there is no EPC; Nothing if formatting throws. Optional TID and user
        ''' memory parts are appended only when present.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim text As String = ""
            Try
                If EPCTag IsNot Nothing Then
                    text = "" & EPCTag.ToString() & "" & Antenna.ToString() & "" & RSSI.ToString() & ""
                    If SerializedTID IsNot Nothing Then
                        text = text & "" & SerializedTIDString() & ""
                    End If
                    If UserMem IsNot Nothing Then
                        Dim userMemText As String = ArrayEx.AsString(Of UShort)(DirectCast(UserMem.ToArray(GetType(UShort)), UShort()), "", "")
                        text = text & "" & userMemText & ""
                    End If
                End If
            Catch ex As Exception
                text = Nothing
            End Try
            Return text
        End Function
    End Class

    ''' <summary>
    ''' Holds the detailed version stored by GetReaderCapabilities. The other fields are not filled
    ''' by the shown code, which keeps those values in separate fields.
    ''' </summary>
    Public Class ReaderCapabilities
        Public MaxSupportedAntennas As Integer
        Public DeviceManufacturer As UInteger
        Public ModelName As UInteger
        Public FirmwareVersion As String
        Public DetailedVersion As Impinj.ImpinjDetailedVersion
    End Class

    Partial Public Class TagData
        Public EPCTag As TDS.EPCEncoding
        Public Antenna As Integer
        Public RSSI As SByte
        Public SerializedTID As ArrayList
        Public UserMemoryWordCount As Integer
        Public UserMemory As ArrayList

        Public Sub New()
        End Sub

        Public Sub New(Tag As TDS.EPCMemory, Ant As Integer, RSSI As SByte)
            Me.New(Tag, Ant, RSSI, Nothing, Nothing)
        End Sub

        Public Sub New(Tag As TDS.EPCEncoding, Ant As Integer, RSSI As SByte)
            Me.New(Tag, Ant, RSSI, Nothing, Nothing)
        End Sub

        Public Sub New(Tag As TDS.EPCMemory, Ant As Integer, RSSI As SByte, SerializedTID As ArrayList)
            Me.New(Tag, Ant, RSSI, SerializedTID, Nothing)
        End Sub

        ''' <summary>
        ''' Same rule as TagActivity: Nothing when there are no TID words. UserMemoryHexString
        ''' treats user memory the same way.
        ''' </summary>
        Public ReadOnly Property SerializedTIDString As String
            Get
                Dim text As String
                If SerializedTID Is Nothing OrElse SerializedTID.Count = 0 Then
                    text = Nothing
                Else
                    text = ArrayEx.AsString(Of UShort)(DirectCast(SerializedTID.ToArray(GetType(UShort)), UShort()), "", "")
                End If
                Return text
            End Get
        End Property

        Public ReadOnly Property UserMemoryHexString As String
            Get
                Dim text As String
                If UserMemory Is Nothing OrElse UserMemory.Count = 0 Then
                    text = Nothing
                Else
                    text = ArrayEx.AsString(Of UShort)(DirectCast(UserMemory.ToArray(GetType(UShort)), UShort()), "", "")
                End If
                Return text
            End Get
        End Property
    End Class

    Public Class InventoryRequest
        Public TagTimeout_ms As Integer

        Public Sub New(TagTimeout_ms As Integer)
            Me.TagTimeout_ms = TagTimeout_ms
        End Sub
    End Class

    ''' <summary>
    ''' Collects tag data for a timed read. Completion is signalled through a manual-reset event, so
    ''' once SetComplete runs every waiter and every later check sees it completed.
    ''' </summary>
    Public Class ReadTagRequest
        Public AntennaId As Integer
        Public TagDataList As ArrayList
        Public DurationTime_ms As UInteger
        Protected mReadCompleteEvent As System.Threading.ManualResetEvent

        Public Sub New(DurationTime_ms As UInteger)
            Me.DurationTime_ms = DurationTime_ms
            TagDataList = New ArrayList()
            mReadCompleteEvent = New System.Threading.ManualResetEvent(False)
        End Sub

        ''' <summary>
        ''' A zero-timeout wait reads the state without blocking and, being manual-reset, without
        ''' clearing it.
        ''' </summary>
        Public ReadOnly Property IsComplete As Boolean
            Get
                Return mReadCompleteEvent.WaitOne(0, False)
            End Get
        End Property

        Public ReadOnly Property WaitHandle As System.Threading.WaitHandle
            Get
                Return mReadCompleteEvent
            End Get
        End Property

        Public Function WaitForComplete(Timeout_ms As Integer) As Boolean
            Return mReadCompleteEvent.WaitOne(Timeout_ms, False)
        End Function

        Public Sub SetComplete()
            mReadCompleteEvent.Set()
        End Sub
    End Class

    Public Delegate Sub ConnectionStatusChangedDelegate(IsConnected As Boolean)

    ''' <summary>
    ''' Values carried by CtrlEvent. HandleCommand acts on all of them except ROSpecStopped, which
    ''' has an empty case, and GetReaderStatus, which has none.
    ''' </summary>
    Public Enum CtrlEventId
        ChangeConfigSettings = 0
        EnableRead = 1
        QuickRead = 2
        MusterRead = 3
        IdleTimeExpired = 4
        DisableRead = 5
        ROSpecStopped = 6
        ReaderFault = 7
        GetReaderStatus = 8
    End Enum

    ''' <summary>
    ''' Constructed holds only until the first connect attempt. Faulted always disconnects on entry.
    ''' Idle is what QuickRead requires and what IsIdle reports.
    ''' </summary>
    Public Enum CtrlState
        Initializing = 0
        Idle = 1
        Running = 2
        RunningQuickScan = 3
        RunningMusterScan = 4
        Stopped = 5
        Faulted = 6
        Constructed = 7
    End Enum

    ''' <summary>
    ''' Carried in CtrlEvent.Data for read commands. It controls whether mInventorySeenList is
    ''' dropped, emptied or kept.
    ''' </summary>
    Public Enum InventoryFilterType
        None = 0
        ClearFilter = 1
        FilterNoClear = 2
    End Enum

    ''' <summary>
    ''' Raised before the change is applied, with the new state as Status.
    ''' </summary>
    Public Delegate Sub StatusChangeDelegate(sender As LLRPControl, Status As CtrlState)

    ''' <summary>
    ''' The ArrayList holds TagActivity objects from one processed tag list, already filtered by the
    ''' seen-tag list when one is active.
    ''' </summary>
    Public Delegate Sub TagObservedDelegate(sender As Object, TagActivity As ArrayList)

End Class
