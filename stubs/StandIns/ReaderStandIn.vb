' Stand-in for the Impinj reader (LLRP port): LLRP's requests and answers as plain text lines, one a message
' (NAME MessageID key=value ... [# description], the format of the stubs library's LLRP client). It answers from the
' station's reader settings, keeps the ROSpecs it is sent, and reports each tag it sees (SeeTag) on an antenna that an
' enabled ROSpec covers. Transmit power table: 10.00 to 32.50 dBm in 0.25 dB steps, in hundredths of a dBm.
' Receive sensitivity table: -80 to -30 dBm in 1 dB steps, in dB above -80 dBm.
Public Class ReaderStandIn
    Inherits StandIn

    Private Const MANUFACTURER As UInteger = 25882UI
    Private Const MODEL As UInteger = 2001002UI
    Private Const FIRMWARE As String = "5.12.0.240"
    Private Const TX_LEVELS As Integer = 91
    Private Const RX_LEVELS As Integer = 51

    Private mStation As StationData
    Private mROSpecs As New Dictionary(Of UInteger, ROSpecHeld)
    Private mOutputs As New List(Of IO.StreamWriter)
    Private mNextMessageID As Integer

    Private Class ROSpecHeld
        Public Enabled As Boolean
        Public Immediate As Boolean
        Public Antennas As New List(Of Integer)
        Public Content As New List(Of String)
        Public Tid As Boolean
    End Class

    Public Sub New(Station As StationData)
        mStation = Station
    End Sub

    Protected Overrides Sub Serve(Input As IO.StreamReader, Output As IO.StreamWriter)
        Dim Extensions As Boolean = False
        Dim VersionAsked As Boolean = False
        Send(Output, "READER_EVENT_NOTIFICATION {0} ConnectionAttemptEvent=Success", NextMessageID())
        SyncLock mOutputs
            mOutputs.Add(Output)
        End SyncLock
        Try
            Do
                Dim Line As String = Input.ReadLine()
                If Line Is Nothing Then Return
                Dim Tokens As String() = Line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If Tokens.Length < 2 Then
                    Print("reader: unreadable line {0}", Line)
                    Continue Do
                End If
                Dim Name As String = Tokens(0)
                Dim Id As String = Tokens(1)
                Dim Fields As New Dictionary(Of String, List(Of String))
                For Each KeyValue As String() In Tokens.Skip(2).Select(Function(t) t.Split(New Char() {"="c}, 2)).Where(Function(kv) kv.Length = 2)
                    If Not Fields.ContainsKey(KeyValue(0)) Then Fields(KeyValue(0)) = New List(Of String)
                    Fields(KeyValue(0)).Add(KeyValue(1))
                Next
                Dim Field As Func(Of String, String) = Function(Key) If(Fields.ContainsKey(Key), Fields(Key)(0), "")
                Try
                    Select Case Name
                        Case "SET_READER_CONFIG"
                            If Field("reset") = "1" Then
                                SyncLock mROSpecs
                                    mROSpecs.Clear()
                                End SyncLock
                                Print("reader: SET_READER_CONFIG reset to factory defaults")
                            Else
                                Print("reader: SET_READER_CONFIG {0}", String.Join(" ", Tokens.Skip(2)))
                            End If
                            Reply(Output, Name, Id, If(Fields.ContainsKey("antenna"), CheckAntennas(Fields("antenna")), Nothing))
                        Case "IMPINJ_ENABLE_EXTENSIONS"
                            Extensions = True
                            Print("reader: {0}", Name)
                            Reply(Output, Name, Id, Nothing)
                        Case "GET_READER_CAPABILITIES"
                            Print("reader: {0} {1}", Name, Field("requested"))
                            Reply(Output, Name, Id, Nothing, Capabilities(Field("requested"), Extensions))
                        Case "GET_READER_CONFIG"
                            Print("reader: {0} {1}", Name, Field("requested"))
                            Dim Identification As String = ""
                            If Field("requested") = "All" OrElse Field("requested") = "Identification" Then
                                Identification = "Identification=MAC_Address:" & mStation.ReaderMAC.Replace("-", "").Replace(":", "")
                            End If
                            Reply(Output, Name, Id, Nothing, Identification)
                        Case "GET_SUPPORTED_VERSION"
                            ' The station probes the link with this request several times a second: only the first of a
                            ' connection is printed.
                            If Not VersionAsked Then Print("reader: {0} (printed once a connection)", Name)
                            VersionAsked = True
                            Reply(Output, Name, Id, Nothing, "current=1 supported=2")
                        Case "ENABLE_EVENTS_AND_REPORTS"
                            Print("reader: {0}", Name)
                        Case "DELETE_ACCESSSPEC"
                            Print("reader: {0} {1}", Name, If(Field("accessspec") = "0", "all", Field("accessspec")))
                            Reply(Output, Name, Id, If(Field("accessspec") = "0", Nothing, "no AccessSpec " & Field("accessspec")))
                        ' An ENABLE_ROSPEC or DISABLE_ROSPEC with ROSpecID 0 finds no ROSpec 0
                        ' here and is refused, unlike LLRP, where ID 0 names all ROSpecs in those
                        ' messages as it does in DELETE_ROSPEC.
                        Case "DELETE_ROSPEC", "ENABLE_ROSPEC", "DISABLE_ROSPEC"
                            Dim SpecId As UInteger = UInteger.Parse(Field("rospec"))
                            Dim Refusal As String = Nothing
                            SyncLock mROSpecs
                                If Name = "DELETE_ROSPEC" AndAlso SpecId = 0UI Then
                                    mROSpecs.Clear()
                                ElseIf Not mROSpecs.ContainsKey(SpecId) Then
                                    Refusal = "no ROSpec " & SpecId
                                ElseIf Name = "DELETE_ROSPEC" Then
                                    mROSpecs.Remove(SpecId)
                                Else
                                    mROSpecs(SpecId).Enabled = (Name = "ENABLE_ROSPEC")
                                End If
                            End SyncLock
                            Print("reader: {0} {1}{2}", Name, If(SpecId = 0UI, "all", SpecId.ToString()), If(Refusal Is Nothing, "", " refused: " & Refusal))
                            Reply(Output, Name, Id, Refusal)
                        Case "ADD_ROSPEC"
                            AddROSpec(Output, Id, Fields, Field)
                        Case "CLOSE_CONNECTION"
                            Print("reader: {0}", Name)
                            Reply(Output, Name, Id, Nothing)
                            Return
                        Case "KEEPALIVE_ACK"
                            Print("reader: {0}", Name)
                        Case Else
                            Print("reader: {0} refused: unsupported", Name)
                            Send(Output, "ERROR_MESSAGE {0} status=M_UnsupportedMessage # {1} is not supported", Id, Name)
                    End Select
                Catch ex As Exception
                    Print("reader: {0} refused: {1}", Name, ex.Message)
                    Send(Output, "{0}_RESPONSE {1} status=M_ParameterError # {2}", Name, Id, ex.Message)
                End Try
            Loop
        Finally
            SyncLock mOutputs
                mOutputs.Remove(Output)
            End SyncLock
        End Try
    End Sub

    Private Sub AddROSpec(Output As IO.StreamWriter, Id As String, Fields As Dictionary(Of String, List(Of String)), Field As Func(Of String, String))
        Dim SpecId As UInteger = UInteger.Parse(Field("rospec"))
        Dim Spec As New ROSpecHeld With {
            .Immediate = Field("start") = "Immediate",
            .Tid = Field("tid") = "Enabled",
            .Content = Field("content").Split(","c).ToList()}
        Spec.Antennas = Field("antennas").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(a) Integer.Parse(a)).ToList()
        Dim Refusal As String = If(Fields.ContainsKey("antenna"), CheckAntennas(Fields("antenna")), Nothing)
        If Spec.Antennas.Any(Function(a) a < 0 OrElse a > mStation.ReaderAntennas) Then Refusal = "the reader has antennas 1 to " & mStation.ReaderAntennas
        SyncLock mROSpecs
            If SpecId = 0UI Then
                Refusal = "ROSpecID 0 is not allowed"
            ElseIf mROSpecs.ContainsKey(SpecId) Then
                Refusal = "ROSpec " & SpecId & " exists"
            End If
            If Refusal Is Nothing Then mROSpecs(SpecId) = Spec
        End SyncLock
        Dim Powers As IEnumerable(Of String) = If(Fields.ContainsKey("antenna"), Fields("antenna"), New List(Of String)).Select(Function(a) TxPower_dBm(a.Split(","c)(2)).ToString("0.00"))
        Print("reader: ADD_ROSPEC {0} antennas {1} tid {2} power {3} dBm mode {4} session {5} search {6}{7}", SpecId, String.Join(",", Spec.Antennas.OrderBy(Function(a) a)),
              If(Spec.Tid, "on", "off"), String.Join(",", Powers), Field("mode"), Field("session"), Field("search"), If(Refusal Is Nothing, "", " refused: " & Refusal))
        Reply(Output, "ADD_ROSPEC", Id, Refusal)
    End Sub

    ''' <summary>
    ''' Nothing when each antenna=AntennaID,rx index,tx index names an antenna (0 = all) and levels the reader has.
    ''' </summary>
    Private Function CheckAntennas(Configs As List(Of String)) As String
        For Each Config As String() In Configs.Select(Function(c) c.Split(","c))
            Dim Antenna As Integer = Integer.Parse(Config(0))
            Dim Rx As Integer = Integer.Parse(Config(1))
            Dim Tx As Integer = Integer.Parse(Config(2))
            If Antenna < 0 OrElse Antenna > mStation.ReaderAntennas Then Return "no antenna " & Antenna
            If Rx < 1 OrElse Rx > RX_LEVELS Then Return "no receive sensitivity index " & Rx
            If Tx < 1 OrElse Tx > TX_LEVELS Then Return "no transmit power index " & Tx
        Next
        Return Nothing
    End Function

    Private Shared Function TxPower_dBm(Index As String) As Double
        Return (1000 + (Integer.Parse(Index) - 1) * 25) / 100.0
    End Function

    Private Function Capabilities(Requested As String, Extensions As Boolean) As String
        Dim Parts As New List(Of String)
        If Requested = "All" OrElse Requested = "General_Device_Capabilities" Then
            Dim RxTable As String = String.Join(",", Enumerable.Range(1, RX_LEVELS).Select(Function(i) i & ":" & (i - 1)))
            Parts.Add(String.Format("GeneralDeviceCapabilities={0},{1},{2},{3};{4}", MANUFACTURER, MODEL, mStation.ReaderAntennas, FIRMWARE, RxTable))
            ' The Impinj detailed version comes only once the Impinj extensions are enabled.
            If Extensions Then Parts.Add("ImpinjDetailedVersion=" & mStation.ReaderSerial)
        End If
        If Requested = "All" OrElse Requested = "Regulatory_Capabilities" Then
            Parts.Add("RegulatoryCapabilities=" & String.Join(",", Enumerable.Range(1, TX_LEVELS).Select(Function(i) i & ":" & (1000 + (i - 1) * 25))))
        End If
        Return String.Join(" ", Parts)
    End Function

    ''' <summary>
    ''' One tag seen: "antenna PC EPC-hex TID-hex RSSI" (TID "-" for none). It is reported when an enabled ROSpec
    ''' covers the antenna, with the fields that ROSpec asks for.
    ''' </summary>
    Public Sub SeeTag(Line As String)
        Dim Parts As String() = Line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        Dim Antenna As Integer, PC As UShort, Rssi As SByte
        If Parts.Length <> 5 OrElse Not Integer.TryParse(Parts(0), Antenna) OrElse Not UShort.TryParse(Parts(1), Globalization.NumberStyles.HexNumber, Nothing, PC) OrElse
            Not IsWords(Parts(2)) OrElse Not (Parts(3) = "-" OrElse IsWords(Parts(3))) OrElse Not SByte.TryParse(Parts(4), Rssi) Then
            Print("reader: not a tag line (antenna PC EPC-hex TID-hex RSSI): {0}", Line)
            Return
        End If
        ' Only an enabled ROSpec with an Immediate start trigger reports tags here, and
        ' START_ROSPEC falls to the unsupported case, unlike LLRP, where START_ROSPEC starts an
        ' enabled ROSpec that has no immediate trigger.
        Dim Spec As ROSpecHeld
        SyncLock mROSpecs
            Spec = mROSpecs.Values.FirstOrDefault(Function(s) s.Enabled AndAlso s.Immediate AndAlso (s.Antennas.Contains(Antenna) OrElse s.Antennas.Contains(0)))
        End SyncLock
        If Spec Is Nothing OrElse Antenna < 1 OrElse Antenna > mStation.ReaderAntennas Then
            Print("reader: tag on antenna {0} not read: no enabled ROSpec covers it", Antenna)
            Return
        End If
        Dim Report As New List(Of String) From {"RO_ACCESS_REPORT", NextMessageID().ToString()}
        If Spec.Content.Contains("AntennaID") Then Report.Add("AntennaID=" & Antenna)
        If Spec.Content.Contains("PeakRSSI") Then Report.Add("PeakRSSI=" & Rssi)
        If Spec.Content.Contains("AccessSpecID") Then Report.Add("AccessSpecID=0")
        If Spec.Content.Contains("C1G2PC") Then Report.Add("C1G2PC=" & PC.ToString("X4"))
        Report.Add(If(Parts(2).Length = 24, "EPC96=", "EPCData=") & Parts(2).ToUpperInvariant())
        If Spec.Tid AndAlso Parts(3) <> "-" Then Report.Add("ImpinjSerializedTID=" & Parts(3).ToUpperInvariant())
        Dim Outputs As IO.StreamWriter()
        SyncLock mOutputs
            Outputs = mOutputs.ToArray()
        End SyncLock
        For Each Output As IO.StreamWriter In Outputs
            Send(Output, "{0}", String.Join(" ", Report))
        Next
        Print("reader: tag antenna {0} PC {1} EPC {2} TID {3} RSSI {4} reported", Antenna, PC.ToString("X4"), Parts(2).ToUpperInvariant(),
              If(Spec.Tid, Parts(3).ToUpperInvariant(), "not asked"), Rssi)
    End Sub

    Private Shared Function IsWords(Hex As String) As Boolean
        Return Hex.Length > 0 AndAlso Hex.Length Mod 4 = 0 AndAlso Hex.All(Function(c) Uri.IsHexDigit(c))
    End Function

    Private Sub Reply(Output As IO.StreamWriter, Name As String, Id As String, Refusal As String, Optional Extra As String = "")
        If Refusal Is Nothing Then
            Send(Output, "{0}_RESPONSE {1} status=M_Success {2}", Name, Id, Extra)
        Else
            Send(Output, "{0}_RESPONSE {1} status=M_FieldError # {2}", Name, Id, Refusal)
        End If
    End Sub

    Private Sub Send(Output As IO.StreamWriter, Format As String, ParamArray Args As Object())
        Try
            SyncLock Output
                Output.WriteLine(String.Format(Format, Args).TrimEnd())
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    Private Function NextMessageID() As Integer
        Return Threading.Interlocked.Increment(mNextMessageID)
    End Function
End Class
