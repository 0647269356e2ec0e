' Stand-in program for what cannot be had here: the Impinj reader (LLRP port), the G400 I/O board and
' the CabineTrack core server, each on 127.0.0.1. Each line typed on standard input is a tag the reader sees.
Imports System.Net
Imports System.Net.Sockets

Public Module Program

    Public Sub Main(Args As String())
        Dim Station As StationData = StationData.Load(If(Args.Length > 0, Args(0), "station.example.txt"))
        Dim Reader As New ReaderStandIn(Station)
        Reader.Start(Station.ReaderPort)
        Dim Board As New G400StandIn()
        Board.Start(Station.G400Port)
        Dim Core As New CoreStandIn(Station)
        Core.Start(Station.CorePort)
        Console.WriteLine("reader on {0}, G400 on {1}, core on {2}; type tag lines: antenna PC EPC-hex TID-hex RSSI", Station.ReaderPort, Station.G400Port, Station.CorePort)
        Do
            Dim Line As String = Console.ReadLine()
            If Line Is Nothing Then
                Threading.Thread.Sleep(Threading.Timeout.Infinite)
            ElseIf Line.Trim() <> "" Then
                Reader.SeeTag(Line)
            End If
        Loop
    End Sub

End Module

''' <summary>
''' A TCP server on 127.0.0.1 that serves each client with plain text lines on a thread of its own and
''' prints one line for each thing it receives.
''' </summary>
Public MustInherit Class StandIn
    Public ReadOnly Lines As New List(Of String)
    Private mListener As TcpListener
    Private mClients As New List(Of TcpClient)

    Public Sub Start(Port As Integer)
        mListener = New TcpListener(IPAddress.Loopback, Port)
        mListener.Start()
        Dim Acceptor As New Threading.Thread(AddressOf AcceptClients) With {.IsBackground = True}
        Acceptor.Start(mListener)
    End Sub

    ''' <summary>
    ''' Stops listening and drops every client, as a device that is switched off.
    ''' </summary>
    Public Sub [Stop]()
        mListener.Stop()
        SyncLock mClients
            mClients.ForEach(Sub(c) c.Close())
            mClients.Clear()
        End SyncLock
    End Sub

    Private Sub AcceptClients(Listener As Object)
        Try
            Do
                Dim Client As TcpClient = DirectCast(Listener, TcpListener).AcceptTcpClient()
                SyncLock mClients
                    mClients.Add(Client)
                End SyncLock
                Dim Worker As New Threading.Thread(AddressOf ServeClient) With {.IsBackground = True}
                Worker.Start(Client)
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ServeClient(State As Object)
        Dim Client As TcpClient = DirectCast(State, TcpClient)
        Try
            Dim Stream As NetworkStream = Client.GetStream()
            Serve(New IO.StreamReader(Stream), New IO.StreamWriter(Stream) With {.AutoFlush = True, .NewLine = vbLf})
        Catch ex As Exception
        Finally
            Client.Close()
            SyncLock mClients
                mClients.Remove(Client)
            End SyncLock
        End Try
    End Sub

    Protected MustOverride Sub Serve(Input As IO.StreamReader, Output As IO.StreamWriter)

    Protected Sub Print(Format As String, ParamArray Args As Object())
        Dim Line As String = String.Format(Format, Args)
        Console.WriteLine(Line)
        SyncLock Lines
            Lines.Add(Line)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Waits until a printed line contains Text; True when one does within Timeout_ms.
    ''' </summary>
    Public Function WaitFor(Text As String, Timeout_ms As Integer) As Boolean
        Dim Deadline As Date = Now.AddMilliseconds(Timeout_ms)
        Do
            SyncLock Lines
                If Lines.Any(Function(l) l.Contains(Text)) Then Return True
            End SyncLock
            Threading.Thread.Sleep(50)
        Loop While Now < Deadline
        Return False
    End Function
End Class

''' <summary>
''' The station the stand-ins serve, read from a file of Key=Value lines (see stubs/station.example.txt).
''' </summary>
Public Class StationData
    Public ActivationKey As String = ""
    Public StationName As String = ""
    Public DuplicateTime As Integer = 5
    Public ReaderAntennas As Integer = 4
    Public ReaderSerial As String = ""
    Public ReaderMAC As String = ""
    Public ReaderPort As Integer = 5084
    Public G400Port As Integer = 14220
    Public CorePort As Integer = 14221
    ''' <summary>
    ''' One entry an antenna: AntennaID, RFIDAntenna, PortalName, Enabled, TxPower, RxSensitivity.
    ''' </summary>
    Public Antennas As New List(Of String())

    Public Shared Function Load(Path As String) As StationData
        Dim Data As New StationData
        For Each Line As String In IO.File.ReadAllLines(Path)
            Dim Parts As String() = Line.Split(New Char() {"="c}, 2)
            If Line.TrimStart().StartsWith("#") OrElse Parts.Length < 2 Then Continue For
            Dim Value As String = Parts(1).Trim()
            Select Case Parts(0).Trim()
                Case "ActivationKey" : Data.ActivationKey = Value
                Case "StationName" : Data.StationName = Value
                Case "DuplicateTime" : Data.DuplicateTime = CInt(Value)
                Case "ReaderAntennas" : Data.ReaderAntennas = CInt(Value)
                Case "ReaderSerial" : Data.ReaderSerial = Value
                Case "ReaderMAC" : Data.ReaderMAC = Value
                Case "ReaderPort" : Data.ReaderPort = CInt(Value)
                Case "G400Port" : Data.G400Port = CInt(Value)
                Case "CorePort" : Data.CorePort = CInt(Value)
                Case "Antenna" : Data.Antennas.Add(Value.Split(","c).Select(Function(f) f.Trim()).ToArray())
            End Select
        Next
        Return Data
    End Function
End Class
