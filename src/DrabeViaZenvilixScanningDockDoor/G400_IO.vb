''' <summary>
''' Drives a networked I/O unit by turning output-state requests into XML-serialized output packets
''' sent through the inherited IOControl connection. Every method builds one
''' RenleTro.MicroIO.OutputChange per output, serializes it, and passes it to SendPacket with packet
''' type Output and the constant 1. The LED_* presets each set outputs 0, 1 and 2 with three
''' separate sends, so those outputs change one after another rather than in a single packet.
''' Outputs 3 and 4 are reached only through SetAudibleState and SetSystemReadyState. The class
''' keeps no state of its own; the connection details go to the base class at construction.
''' </summary>
Public Class G400_IO
    Inherits RenleTro.MicroIO.IOControl
    ''' <summary>
    ''' Address and port are handed straight to the base IOControl, which owns the connection that
    ''' every SendPacket call here uses.
    ''' </summary>
    Public Sub New(IPAddress As String, Port As Integer)
        MyBase.New(IPAddress, Port)
    End Sub

    Public Sub SetAudibleState(state As Boolean)
        Dim AudOC As New RenleTro.MicroIO.OutputChange(3, state)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, AudOC.XmlSerialize())
    End Sub

    Public Sub SetSystemReadyState(State As Boolean)
        Dim ReadyOC As New RenleTro.MicroIO.OutputChange(4, State)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, ReadyOC.XmlSerialize())
    End Sub

    ''' <summary>
    ''' Clears outputs 1, 2 and 0, in that order, with one packet each.
    ''' </summary>
    Public Sub LED_Off()
        Dim AmberOC As New RenleTro.MicroIO.OutputChange(1, False)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, AmberOC.XmlSerialize())

        Dim RedOC As New RenleTro.MicroIO.OutputChange(2, False)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, RedOC.XmlSerialize())

        Dim GreenOC As New RenleTro.MicroIO.OutputChange(0, False)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, GreenOC.XmlSerialize())


    End Sub
    ''' <summary>
    ''' Flashes output 2 with 500 on, 500 off and a count of 5, in the same argument order as
    ''' Blink's OnTime, OffTime and Count. It also switches outputs 1 and 0 off.
    ''' </summary>
    Public Sub LED_Startup()
        Dim RedOC As New RenleTro.MicroIO.OutputChange(2, RenleTro.MicroIO.OutputChange.LEDStates.Flash, 500, 500, 5)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, RedOC.XmlSerialize())

        Dim AmberOC As New RenleTro.MicroIO.OutputChange(1, False)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, AmberOC.XmlSerialize())

        Dim GreenOC As New RenleTro.MicroIO.OutputChange(0, False)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, GreenOC.XmlSerialize())


    End Sub
    ''' <summary>
    ''' Uses the same flash settings as LED_Startup, but on output 1, with outputs 2 and 0 off.
    ''' </summary>
    Public Sub LED_Idle()
        Dim RedOC As New RenleTro.MicroIO.OutputChange(2, False)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, RedOC.XmlSerialize())

        Dim AmberOC As New RenleTro.MicroIO.OutputChange(1, RenleTro.MicroIO.OutputChange.LEDStates.Flash, 500, 500, 5)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, AmberOC.XmlSerialize())

        Dim GreenOC As New RenleTro.MicroIO.OutputChange(0, False)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, GreenOC.XmlSerialize())
    End Sub
    ''' <summary>
    ''' Clears outputs 2 and 1 first, then leaves only output 0 on steadily.
    ''' </summary>
    Public Sub LED_Running()
        Dim RedOC As New RenleTro.MicroIO.OutputChange(2, False)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, RedOC.XmlSerialize())

        Dim AmberOC As New RenleTro.MicroIO.OutputChange(1, False)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, AmberOC.XmlSerialize())

        Dim GreenOC As New RenleTro.MicroIO.OutputChange(0, True)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, GreenOC.XmlSerialize())


    End Sub
    ''' <summary>
    ''' Sets output 2 steadily on with outputs 1 and 0 off; unlike LED_Startup, output 2 does not
    ''' flash here.
    ''' </summary>
    Public Sub LED_Faulted()
        Dim RedOC As New RenleTro.MicroIO.OutputChange(2, True)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, RedOC.XmlSerialize())

        Dim AmberOC As New RenleTro.MicroIO.OutputChange(1, False)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, AmberOC.XmlSerialize())

        Dim GreenOC As New RenleTro.MicroIO.OutputChange(0, False)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, GreenOC.XmlSerialize())


    End Sub
    ''' <summary>
    ''' Idx is not range-checked here. When Count is omitted it is -1, and it is passed on
    ''' unchanged, as in Flash_Off.
    ''' </summary>
    Public Sub Blink(Idx As Integer, OnTime As Integer, OffTime As Integer, Optional Count As Integer = -1)
        Dim BlinkOC As New RenleTro.MicroIO.OutputChange(Idx, RenleTro.MicroIO.OutputChange.LEDStates.Flash, OnTime, OffTime, Count)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, BlinkOC.XmlSerialize())

    End Sub
    Public Sub LED_OnOff(LED As Integer, State As String)

        ' This starting value is replaced in both branches below.
        Dim OnOffOC As New RenleTro.MicroIO.OutputChange(LED, 0)
        ' The test ignores case, so "on" and "On" both match. Any other text, including "OFF" or a
        ' typo, gives 0, and a Nothing State throws on ToUpper.
        If State.ToUpper = "ON" Then
            OnOffOC = New RenleTro.MicroIO.OutputChange(LED, 1)
        Else
            OnOffOC = New RenleTro.MicroIO.OutputChange(LED, 0)
        End If
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, OnOffOC.XmlSerialize())
    End Sub
    ''' <summary>
    ''' Takes the same timing arguments as Blink but sends the Flash_Off state instead of Flash.
    ''' </summary>
    Public Sub Flash_Off(LED As Integer, OnTime As Integer, OffTime As Integer, Optional Count As Integer = -1)
        Dim OffOC As New RenleTro.MicroIO.OutputChange(LED, RenleTro.MicroIO.OutputChange.LEDStates.Flash_Off, OnTime, OffTime, Count)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, OffOC.XmlSerialize())

    End Sub

    ''' <summary>
    ''' Each of these three setters changes only one of outputs 0, 1 or 2 and leaves the other two
    ''' untouched, unlike the LED_* presets.
    ''' </summary>
    Public Sub SetSLGreen(State As Boolean)
        Dim GreenOC As New RenleTro.MicroIO.OutputChange(0, State)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, GreenOC.XmlSerialize())
    End Sub
    Public Sub SetSLAmber(State As Boolean)
        Dim AmberOC As New RenleTro.MicroIO.OutputChange(1, State)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, AmberOC.XmlSerialize())
    End Sub
    Public Sub SetSLRed(State As Boolean)
        Dim RedOC As New RenleTro.MicroIO.OutputChange(2, State)
        SendPacket(RenleTro.MicroIO.Packet.PacketType.Output, 1, RedOC.XmlSerialize())
    End Sub
End Class
