' Stand-in for the vendor's RenleTro.CabineTrack.Zenvilix.Core: the client of the CabineTrack core server. It finds
' the server as WCF would, at the address of its endpoint in the program's .config file, and talks to it in text
' lines over TCP: one request a line, fields separated by tabs, and one answer a line, "OK" or "ERROR" then fields.
Imports System.Globalization
Imports System.Net.Sockets

Namespace CabineTrack.Zenvilix.Core

    Public Class CoreAuthResponse
        Public Property IsError As Boolean
        Public Property ErrMsg As String
        Public Property AuthToken As String
    End Class

    Public Class StationMaster
        Public Property Name As String
        ''' <summary>
        ''' Seconds.
        ''' </summary>
        Public Property TagMgrDupTime As Integer
    End Class

    Public Class AntennaMaster
        Public Property AntennaID As String
        Public Property RFIDAntenna As Integer
        Public Property PortalName As String
        Public Property Enabled As Integer
        Public Property TxPower As Double
        Public Property RxSensitivity As Integer
    End Class

    Public Class Observation
        Public Enum ObservationType
            TagInventory
            ObservationError
        End Enum

        Public Property ObservationTime As Date
        ''' <summary>
        ''' The EPC as hex, or the EPCEncoding itself.
        ''' </summary>
        Public Property TagId As Object
        Public Property SerializedTID As String
        Public Property StationName As String
        Public Property Antenna As Integer
        Public Property ObsType As ObservationType
        Public Property AntennaID As String
        Public Property Portal As Integer
        Public Property RSSI As Integer
        Public Property PortalName As String
        Public Property ErrorCode As Integer
        Public Property IdType As Integer
        Public Property UnitId As Integer
        Public Property Code1 As String
        Public Property UserId As String

        Public Sub New()
        End Sub

        Public Sub New(ObservationTime As Date, TagId As Object, SerializedTID As String, StationName As String,
                       Antenna As Integer, ObsType As ObservationType, AntennaID As String, Portal As Integer,
                       RSSI As Integer, PortalName As String, ErrorCode As Integer, IdType As Integer, UnitId As Integer,
                       Code1 As String)
            Me.ObservationTime = ObservationTime
            Me.TagId = TagId
            Me.SerializedTID = SerializedTID
            Me.StationName = StationName
            Me.Antenna = Antenna
            Me.ObsType = ObsType
            Me.AntennaID = AntennaID
            Me.Portal = Portal
            Me.RSSI = RSSI
            Me.PortalName = PortalName
            Me.ErrorCode = ErrorCode
            Me.IdType = IdType
            Me.UnitId = UnitId
            Me.Code1 = Code1
        End Sub

        Public ReadOnly Property TagIdHex As String
            Get
                Dim Encoding As RFID.EPCglobal.TDS.EPCEncoding = TryCast(TagId, RFID.EPCglobal.TDS.EPCEncoding)
                Return If(Encoding Is Nothing, CStr(TagId), Encoding.GetHexStringFull())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Connects, authenticates with the activation key and raises AuthenticationChanged with the reply, then, when it
    ''' was accepted, ConnectionStatusChanged(True). A lost or unreachable core raises ConnectionStatusChanged(False)
    ''' once, and the link is tried again every second; a refused key is tried again after AuthRetryInterval_ms.
    ''' </summary>
    Public Class CoreClientControl
        Inherits Threading.ThreadManager

        Private Const RetryInterval_ms As Integer = 1000
        Private Const AuthRetryInterval_ms As Integer = 30000
        Private Const AnswerTimeout_ms As Integer = 5000

        Private mHost As String
        Private mPort As Integer
        Private mActivationKey As String
        Private mLink As New Object
        Private mClient As TcpClient
        Private mReader As IO.StreamReader
        Private mWriter As IO.StreamWriter

        Public Event AuthenticationChanged(sender As Object, AuthReply As CoreAuthResponse)
        Public Event ConnectionStatusChanged(sender As Object, IsConnected As Boolean)

        Public Sub New(EndPointName As String, ActivationKey As String)
            Dim ConfigFile As String = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
            Dim EndPoint As XElement = XDocument.Load(ConfigFile).Root.Elements("system.serviceModel").Elements("client").Elements("endpoint").
                FirstOrDefault(Function(e) CStr(e.Attribute("name")) = EndPointName)
            If EndPoint Is Nothing Then
                Throw New InvalidOperationException(String.Format("No client endpoint named {0} in {1}", EndPointName, ConfigFile))
            End If
            ' Only the endpoint's address attribute is used here; its binding and contract are
            ' ignored, whereas a WCF client builds its channel from the binding the endpoint
            ' names.
            Dim Address As New Uri(CStr(EndPoint.Attribute("address")))
            mHost = Address.Host
            mPort = Address.Port
            mActivationKey = ActivationKey
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "CoreClientControl"
            End Get
        End Property

        Protected Overrides Sub ThreadMain()
            Dim Reported As Boolean? = Nothing
            Dim Wait_ms As Integer
            Do
                Wait_ms = RetryInterval_ms
                Try
                    Open()
                    Dim Answer As String() = Ask("AUTH", mActivationKey)
                    Dim Reply As New CoreAuthResponse With {.IsError = Answer(0) <> "OK"}
                    If Reply.IsError Then
                        Reply.ErrMsg = If(Answer.Length > 1, Answer(1), String.Join(" ", Answer))
                    Else
                        Reply.ErrMsg = ""
                        Reply.AuthToken = Answer(1)
                    End If
                    Logger.AppLogger.LogMsgUncond(Logger.LogLevel.LEV_TRACE, "CoreClientControl authentication at {0}:{1}: {2}", mHost, mPort, If(Reply.IsError, Reply.ErrMsg, "accepted"))
                    RaiseEvent AuthenticationChanged(Me, Reply)
                    If Reply.IsError Then
                        Wait_ms = AuthRetryInterval_ms
                    Else
                        Reported = True
                        RaiseEvent ConnectionStatusChanged(Me, True)
                        Do Until ShutdownEvent.WaitOne(RetryInterval_ms) OrElse Not LinkIsUp()
                        Loop
                    End If
                Catch ex As Exception
                    Logger.AppLogger.LogMsgUncond(Logger.LogLevel.LEV_TRACE, "CoreClientControl link to {0}:{1}: {2}", mHost, mPort, ex.Message)
                End Try
                Close()
                If ShutdownEvent.WaitOne(0) Then Exit Do
                If Reported.GetValueOrDefault(True) Then
                    Reported = False
                    RaiseEvent ConnectionStatusChanged(Me, False)
                End If
            Loop Until ShutdownEvent.WaitOne(Wait_ms)
        End Sub

        ''' <summary>
        ''' Station is replaced by the station the activation key belongs to.
        ''' </summary>
        Public Sub GetStationByAuth(ByRef Station As StationMaster)
            Dim Answer As String() = AskOK("STATION")
            Station = New StationMaster With {.Name = Answer(0), .TagMgrDupTime = CInt(Answer(1))}
        End Sub

        Public Function GetAntennaListByStation(Name As String) As List(Of AntennaMaster)
            Dim Antennas As New List(Of AntennaMaster)
            For Each Item As String In AskOK("ANTENNAS", Name)
                Dim Fields As String() = Item.Split(","c)
                Antennas.Add(New AntennaMaster With {.AntennaID = Fields(0),
                                                     .RFIDAntenna = CInt(Fields(1)),
                                                     .PortalName = Fields(2),
                                                     .Enabled = CInt(Fields(3)),
                                                     .TxPower = Double.Parse(Fields(4), CultureInfo.InvariantCulture),
                                                     .RxSensitivity = CInt(Fields(5))})
            Next
            Return Antennas
        End Function

        Public Sub SetStationStatus(Running As Boolean, ReaderRunning As Boolean)
            AskOK("STATUS", Running, ReaderRunning)
        End Sub

        ''' <summary>
        ''' True when the core accepted the observation.
        ''' </summary>
        Public Function LogObservation(Obs As Observation) As Boolean
            Return Ask("OBS",
                       "Time=" & Obs.ObservationTime.ToString("o"),
                       "TagId=" & Obs.TagIdHex,
                       "TID=" & Obs.SerializedTID,
                       "Station=" & Obs.StationName,
                       "Antenna=" & Obs.Antenna,
                       "Type=" & Obs.ObsType.ToString(),
                       "AntennaID=" & Obs.AntennaID,
                       "Portal=" & Obs.Portal,
                       "RSSI=" & Obs.RSSI,
                       "PortalName=" & Obs.PortalName,
                       "ErrorCode=" & Obs.ErrorCode,
                       "IdType=" & Obs.IdType,
                       "UnitId=" & Obs.UnitId,
                       "Code1=" & Obs.Code1,
                       "UserId=" & Obs.UserId)(0) = "OK"
        End Function

        Private Sub Open()
            Dim Client As New TcpClient()
            Client.Connect(mHost, mPort)
            Dim Stream As NetworkStream = Client.GetStream()
            Stream.ReadTimeout = AnswerTimeout_ms
            SyncLock mLink
                mClient = Client
                mReader = New IO.StreamReader(Stream)
                mWriter = New IO.StreamWriter(Stream) With {.AutoFlush = True, .NewLine = vbLf}
            End SyncLock
        End Sub

        Private Sub Close()
            SyncLock mLink
                If mClient IsNot Nothing Then mClient.Close()
                mClient = Nothing
                mReader = Nothing
                mWriter = Nothing
            End SyncLock
        End Sub

        Private Function LinkIsUp() As Boolean
            SyncLock mLink
                Return mClient IsNot Nothing AndAlso Not (mClient.Client.Poll(0, SelectMode.SelectRead) AndAlso mClient.Available = 0)
            End SyncLock
        End Function

        ''' <summary>
        ''' Sends one request and returns the answer's fields, the first being OK or ERROR. A failed link is closed,
        ''' so the thread sees it drop.
        ''' </summary>
        Private Function Ask(ParamArray Fields As Object()) As String()
            SyncLock mLink
                If mWriter Is Nothing Then
                    Throw New InvalidOperationException("Not connected to the core")
                End If
                Try
                    mWriter.WriteLine(String.Join(vbTab, Fields.Select(Function(f) Convert.ToString(f, CultureInfo.InvariantCulture).Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " "))))
                    Dim Answer As String = mReader.ReadLine()
                    If Answer Is Nothing Then
                        Throw New IO.IOException("The core closed the link")
                    End If
                    Return Answer.Split(CChar(vbTab))
                Catch ex As IO.IOException
                    Close()
                    Throw
                End Try
            End SyncLock
        End Function

        Private Function AskOK(ParamArray Fields As Object()) As String()
            Dim Answer As String() = Ask(Fields)
            If Answer(0) <> "OK" Then
                Throw New InvalidOperationException("The core refused " & CStr(Fields(0)) & ": " & String.Join(" ", Answer.Skip(1)))
            End If
            Return Answer.Skip(1).ToArray()
        End Function
    End Class

End Namespace
