' Stand-in for the vendor's RenleTro.MicroIO: the client of a G400 I/O board. Each packet goes to the board as
' one text line over TCP: the packet type, its second argument and the payload (an OutputChange as one line of XML).
Namespace MicroIO

    Public Class Packet
        Public Enum PacketType
            Output
            Input
        End Enum
    End Class

    ''' <summary>
    ''' A change of one output channel: on, off, or flashing with on and off times in ms and a count.
    ''' </summary>
    Public Class OutputChange
        Public Enum LEDStates
            Off = 0
            [On] = 1
            Flash
            Flash_Off
        End Enum

        Public ReadOnly Property Channel As Integer
        Public ReadOnly Property State As LEDStates
        Public ReadOnly Property OnTime As Integer
        Public ReadOnly Property OffTime As Integer
        Public ReadOnly Property Count As Integer

        Public Sub New(Channel As Integer, State As Boolean)
            Me.New(Channel, If(State, LEDStates.On, LEDStates.Off), 0, 0, 0)
        End Sub

        ''' <summary>
        ''' State is 0 for off and 1 for on.
        ''' </summary>
        Public Sub New(Channel As Integer, State As Integer)
            Me.New(Channel, State <> 0)
        End Sub

        Public Sub New(Channel As Integer, State As LEDStates, OnTime As Integer, OffTime As Integer, Count As Integer)
            Me.Channel = Channel
            Me.State = State
            Me.OnTime = OnTime
            Me.OffTime = OffTime
            Me.Count = Count
        End Sub

        Public Function XmlSerialize() As String
            Return New XElement("OutputChange",
                                New XAttribute("Channel", Channel),
                                New XAttribute("State", State),
                                New XAttribute("OnTime", OnTime),
                                New XAttribute("OffTime", OffTime),
                                New XAttribute("Count", Count)).ToString(SaveOptions.DisableFormatting)
        End Function
    End Class

    ''' <summary>
    ''' Keeps a TCP link to the board and sends the queued packets over it in order, reconnecting when it drops.
    ''' A packet that cannot be sent waits for the next link.
    ''' </summary>
    Public Class IOControl
        Inherits Threading.ThreadManager

        Private Const RetryInterval_ms As Integer = 1000

        Private mIPAddress As String
        Private mPort As Integer
        Private mPackets As New Utility.BlockingQueue(Of String)
        Private mPending As String

        Public Sub New(IPAddress As String, Port As Integer)
            mIPAddress = IPAddress
            mPort = Port
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "IOControl"
            End Get
        End Property

        Public Sub SendPacket(Type As Packet.PacketType, Arg As Integer, Payload As String)
            mPackets.TryEnqueue(String.Format("{0} {1} {2}", Type, Arg, Payload.Replace(vbCr, " ").Replace(vbLf, " ")))
        End Sub

        ''' <summary>
        ''' After shutdown, what is still queued is sent before the link closes, so the last lights set reach the board.
        ''' </summary>
        Protected Overrides Sub ThreadMain()
            Dim WhatHappened As System.Threading.WaitHandle() = {ShutdownEvent, mPackets.WaitDequeue}
            Do
                Try
                    Using Client As New Net.Sockets.TcpClient()
                        Client.Connect(mIPAddress, mPort)
                        Logger.AppLogger.LogMsgUncond(Logger.LogLevel.LEV_TRACE, "IOControl connected to {0}:{1}", mIPAddress, mPort)
                        Dim Writer As New IO.StreamWriter(Client.GetStream()) With {.AutoFlush = True, .NewLine = vbLf}
                        Do
                            While mPending IsNot Nothing OrElse Not mPackets.IsEmpty
                                If mPending Is Nothing Then mPending = mPackets.Dequeue()
                                Writer.WriteLine(mPending)
                                mPending = Nothing
                            End While
                            If ShutdownEvent.WaitOne(0) Then Return
                            If Client.Client.Poll(0, Net.Sockets.SelectMode.SelectRead) AndAlso Client.Available = 0 Then
                                Throw New IO.IOException("The board closed the link")
                            End If
                            System.Threading.WaitHandle.WaitAny(WhatHappened, RetryInterval_ms)
                        Loop
                    End Using
                Catch ex As Exception
                    Logger.AppLogger.LogMsgUncond(Logger.LogLevel.LEV_TRACE, "IOControl link to {0}:{1}: {2}", mIPAddress, mPort, ex.Message)
                End Try
            Loop Until ShutdownEvent.WaitOne(RetryInterval_ms)
        End Sub
    End Class

End Namespace
