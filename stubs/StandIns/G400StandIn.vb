' Stand-in for the G400 I/O board: takes packet lines (type, argument, OutputChange XML) and prints each output change.
Public Class G400StandIn
    Inherits StandIn

    Private Shared ReadOnly ChannelNames As String() = {"green", "amber", "red", "buzzer", "ready"}

    Protected Overrides Sub Serve(Input As IO.StreamReader, Output As IO.StreamWriter)
        Do
            Dim Line As String = Input.ReadLine()
            If Line Is Nothing Then Return
            Dim Parts As String() = Line.Split(New Char() {" "c}, 3)
            If Parts.Length < 3 OrElse Parts(0) <> "Output" Then
                Print("G400: unknown packet {0}", Line)
                Continue Do
            End If
            Dim Change As XElement = XElement.Parse(Parts(2))
            Dim Channel As Integer = CInt(Change.Attribute("Channel"))
            Dim Described As String = "channel " & Channel
            If Channel >= 0 AndAlso Channel < ChannelNames.Length Then
                Described &= " (" & ChannelNames(Channel) & ")"
            End If
            Dim Flashing As String = String.Format("flashing {0} ms on, {1} ms off, count {2}",
                                                   CStr(Change.Attribute("OnTime")), CStr(Change.Attribute("OffTime")), CStr(Change.Attribute("Count")))
            Select Case CStr(Change.Attribute("State"))
                Case "On" : Print("G400: {0} on", Described)
                Case "Off" : Print("G400: {0} off", Described)
                Case "Flash" : Print("G400: {0} {1}", Described, Flashing)
                Case "Flash_Off" : Print("G400: {0} {1}, then off", Described, Flashing)
                Case Else : Print("G400: {0} state {1}", Described, CStr(Change.Attribute("State")))
            End Select
        Loop
    End Sub
End Class
