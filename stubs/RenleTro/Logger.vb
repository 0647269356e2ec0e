' Stand-in for the vendor's RenleTro.Logger: a shared logger list and the Windows event log logger,
' which writes its entries to standard output here.
Namespace Logger

    Public Enum LogLevel
        Verbose = 0
        LEV_TRACE = 0
        Debug = 1
        Info = 2
        LEV_INFO = 2
        Warning = 3
        LEV_WARN = 3
        [Error] = 4
        LEV_ERROR = 4
        Critical = 5
    End Enum

    Public MustInherit Class LoggerBase
        Public Property Level As LogLevel

        Protected Sub New(Level As LogLevel)
            Me.Level = Level
        End Sub

        Public Sub Log(Level As LogLevel, Msg As String)
            If Level >= Me.Level Then
                Write(Level, Msg)
            End If
        End Sub

        Protected MustOverride Sub Write(Level As LogLevel, Msg As String)
    End Class

    ''' <summary>
    ''' There is no Windows event log here: each entry goes to standard output with its log and source names.
    ''' </summary>
    Public Class WindowsEventLogLogger
        Inherits LoggerBase

        Private mLogName As String
        Private mSource As String

        Public Sub New(Level As LogLevel, LogName As String, Source As String)
            MyBase.New(Level)
            mLogName = LogName
            mSource = Source
        End Sub

        Protected Overrides Sub Write(Level As LogLevel, Msg As String)
            Console.Out.WriteLine("{0:yyyy-MM-dd HH:mm:ss.fff} {1}/{2} {3}: {4}", Now, mLogName, mSource, Level, Msg)
            Console.Out.Flush()
        End Sub
    End Class

    Public Class AppLogger
        Private Shared mLoggers As New List(Of LoggerBase)

        Public Shared Sub Add(Logger As LoggerBase)
            SyncLock mLoggers
                mLoggers.Add(Logger)
            End SyncLock
        End Sub

        Public Shared Sub Clear()
            SyncLock mLoggers
                mLoggers.Clear()
            End SyncLock
        End Sub

        Public Shared Sub LogMsg(Level As LogLevel, Format As String, ParamArray Args As Object())
            LogMsgUncond(Level, Format, Args)
        End Sub

        Public Shared Sub LogMsgUncond(Level As LogLevel, Format As String, ParamArray Args As Object())
            Dim Msg As String = Format
            If Args IsNot Nothing AndAlso Args.Length > 0 Then
                Try
                    Msg = String.Format(Format, Args)
                Catch ex As FormatException
                End Try
            End If
            SyncLock mLoggers
                For Each Logger As LoggerBase In mLoggers
                    Logger.Log(Level, Msg)
                Next
            End SyncLock
        End Sub
    End Class

End Namespace
