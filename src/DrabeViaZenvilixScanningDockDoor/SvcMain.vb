' Runs as a Windows service that sets up event-log logging, calls Zenvilix128Factory.Register,
' logs the assembly version and then creates and starts a SystemManager. The manager is kept in
' mSysMgr so OnStop can shut it down. Any failure during start is logged and rethrown, so the
' service start fails. Main passes a single SvcMain instance to ServiceBase.Run.
Imports System.ServiceProcess
Imports RenleTro.Logger
Imports MELLELIO.CabineTrack.TagStructure
Imports System.ServiceModel
Imports RenleTro.CabineTrack.Zenvilix.Core

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class SvcMain
   Inherits System.ServiceProcess.ServiceBase

   ''' <summary>
   ''' InitializeLogging passes these names as the event source and log name for every entry this
   ''' service writes.
   ''' </summary>
   Public Const EVENTLOGGER_SOURCE As String = "Zenvilix.ScanningDockDoors"
   Public Const EVENTLOGGER_LOGNAME As String = "CabineTrack"

   Protected mSysMgr As SystemManager
   Protected mCoreHost As ServiceHost

   Protected Overrides Sub OnStart(args() As String)

#If DEBUG Then
      Threading.Thread.Sleep(60)
#End If

      Try
         ' Setup logging
         InitializeLogging()

         ' Register the zenvilix struct
         Zenvilix128Factory.Register()

         ' Build version string
         Dim strLogVer As String =
            My.Application.Info.Version.Major.ToString & "." &
            My.Application.Info.Version.MajorRevision.ToString & "." &
            My.Application.Info.Version.Minor.ToString & "." &
            My.Application.Info.Version.MinorRevision.ToString

         ' Log version
         AppLogger.LogMsgUncond(LogLevel.Info, "The Zenvilix Scanning and Docking Door Program Started. Version#: {0}", strLogVer)

         ' The manager is assigned to the field before Start runs, so the field already holds it
         ' if Start throws.
         mSysMgr = New SystemManager()
         mSysMgr.Start()
      Catch ex As Exception
         AppLogger.LogMsgUncond(LogLevel.Error, "OnStart exception: {0}", ex.Message)
         ' The exception is rethrown after logging so the start fails rather than leaving the
         ' service running without a started manager.
         Throw
      End Try

   End Sub

   Protected Overrides Sub OnStop()
      ' Shutdown is skipped when OnStart never got as far as creating the manager.
      If mSysMgr IsNot Nothing Then mSysMgr.ShutdownWithWait(-1)
   End Sub

   Friend Shared Function InitializeLogging() As Object

      Dim ll As LogLevel = LogLevel.Error
      If App.Configuration.VerboseLoggingEnabled Then
         ll = LogLevel.Info
      End If

      ' The existing loggers are cleared first, so repeated calls leave one event-log logger
      ' rather than duplicates. Its level is Error unless verbose logging is configured, in which
      ' case it is Info.
      AppLogger.Clear()
      AppLogger.Add(New WindowsEventLogLogger(ll, EVENTLOGGER_LOGNAME, EVENTLOGGER_SOURCE))

      Return True

   End Function

   Private Sub ServiceStatusChangeHandler(c As String, s As ServiceControllerStatus)
      AppLogger.LogMsgUncond(LogLevel.Info, "Service status changed: {0}  Cmd: {1}", s, c)
   End Sub

#Region " Component Designer generated code "

   ' The component overrides Dispose to clean up the component list.
   <System.Diagnostics.DebuggerNonUserCode()> _
   Protected Overloads Overrides Sub Dispose(disposing As Boolean)
      Try
         If disposing Then
            If Not components Is Nothing Then
               components.Dispose()
            End If
         End If
      Finally
         MyBase.Dispose(disposing)
      End Try
   End Sub

   ' The main entry point for the process
   <System.Diagnostics.DebuggerNonUserCode()> _
   <MTAThread()> _
   Public Shared Sub Main()
      System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New SvcMain()})
   End Sub

   ' Required by the Component Designer
   Private components As System.ComponentModel.IContainer

   ' NOTE: The following procedure is required by the Component Designer
   ' It can be modified using the Component Designer.
   ' Do not modify it using the code editor.
   <System.Diagnostics.DebuggerStepThrough()> _
   Private Sub InitializeComponent()
      components = New System.ComponentModel.Container()
      Me.ServiceName = "ZenvilixDockDoorsService"
   End Sub

#End Region
End Class
