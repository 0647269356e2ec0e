' Stand-in for the CabineTrack core server: serves the station of the data file over text lines (a request a line,
' tab-separated fields; each answer "OK" or "ERROR" then its fields) and prints what the station tells it.
Public Class CoreStandIn
    Inherits StandIn

    Private mStation As StationData

    Public Sub New(Station As StationData)
        mStation = Station
    End Sub

    ''' <summary>
    ''' A client must authenticate with the station's activation key before anything else is answered.
    ''' </summary>
    Protected Overrides Sub Serve(Input As IO.StreamReader, Output As IO.StreamWriter)
        Dim Token As String = Nothing
        Do
            Dim Line As String = Input.ReadLine()
            If Line Is Nothing Then Return
            Dim Fields As String() = Line.Split(CChar(vbTab))
            If Fields(0) = "AUTH" Then
                Dim Key As String = If(Fields.Length > 1, Fields(1), "")
                If Key = mStation.ActivationKey Then
                    Token = Guid.NewGuid().ToString("N")
                    Print("core: authentication accepted for station {0}, key {1}", mStation.StationName, Key)
                    Output.WriteLine("OK" & vbTab & Token)
                Else
                    Token = Nothing
                    Print("core: authentication refused, key {0}", Key)
                    Output.WriteLine("ERROR" & vbTab & "Activation key " & Key & " belongs to no station")
                End If
            ElseIf Token Is Nothing Then
                Output.WriteLine("ERROR" & vbTab & "Not authenticated")
            Else
                Output.WriteLine(Answer(Fields))
            End If
        Loop
    End Sub

    Private Function Answer(Fields As String()) As String
        Select Case Fields(0)
            Case "STATION"
                Print("core: station {0} sent, duplicate time {1} s", mStation.StationName, mStation.DuplicateTime)
                Return String.Join(vbTab, "OK", mStation.StationName, mStation.DuplicateTime)
            Case "ANTENNAS"
                If Fields(1) <> mStation.StationName Then
                    Return "ERROR" & vbTab & "No station named " & Fields(1)
                End If
                Print("core: {0} antennas sent for station {1}", mStation.Antennas.Count, mStation.StationName)
                Return String.Join(vbTab, {"OK"}.Concat(mStation.Antennas.Select(Function(a) String.Join(",", a))))
            Case "STATUS"
                Print("core: station status {0} running {1} reader running {2}", mStation.StationName, Fields(1), Fields(2))
                Return "OK"
            Case "OBS"
                Dim Obs As Dictionary(Of String, String) = Fields.Skip(1).Select(Function(f) f.Split(New Char() {"="c}, 2)).
                    ToDictionary(Function(kv) kv(0), Function(kv) If(kv.Length > 1, kv(1), ""))
                Dim Text As String = String.Format("core: observation station {0} antenna {1} portal {2} TID {3} EPC {4} IdType {5} UnitId {6} RSSI {7}",
                                                   Obs("Station"), Obs("Antenna"), Obs("PortalName"), Obs("TID"), Obs("TagId"), Obs("IdType"), Obs("UnitId"), Obs("RSSI"))
                If Obs("Type") <> "TagInventory" Then
                    Text &= String.Format(" type {0} error {1} {2}", Obs("Type"), Obs("ErrorCode"), Obs("Code1"))
                End If
                Print("{0}", Text)
                Return "OK"
            Case Else
                Return "ERROR" & vbTab & "Unknown request " & Fields(0)
        End Select
    End Function
End Class
