' Stand-in for the vendor's RenleTro.RFID.EPCglobal.LLRP: LLRP's messages and parameters as the station builds and
' reads them, and LLRPComm, an LLRP client that talks to the reader over TCP in plain text lines (not LLRP's binary
' encoding). One line a message:  NAME MessageID key=value key=value ... [# description]
'   Requests carry their fields (an ADD_ROSPEC: rospec=14220 start=Immediate antennas=1,2 antenna=1,11,81 mode=1000
'   session=0 search=Single_Target report=Upon_N_Tags_Or_End_Of_ROSpec:1 content=AntennaID,PeakRSSI tid=Enabled).
'   Answers repeat the request's id and carry status=<StatusCode name>; the reader's own messages
'   (READER_EVENT_NOTIFICATION, RO_ACCESS_REPORT, KEEPALIVE) carry ids of their own. A key registered with
'   RegisterParameter is decoded into that parameter (EPC96=hex, AntennaID=1, ImpinjSerializedTID=hex ...).
Imports System.Net.Sockets

Namespace RFID.EPCglobal.LLRP

    Public Enum ParameterType As UShort
        AntennaID = 1
        FirstSeenTimestampUTC = 2
        FirstSeenTimestampUptime = 3
        LastSeenTimestampUTC = 4
        LastSeenTimestampUptime = 5
        PeakRSSI = 6
        ChannelIndex = 7
        TagSeenCount = 8
        ROSpecID = 9
        InventoryParameterSpecID = 10
        C1G2CRC = 11
        C1G2PC = 12
        EPC96 = 13
        SpecIndex = 14
        ClientRequestOpSpecResult = 15
        AccessSpecID = 16
        GeneralDeviceCapabilities = 137
        ReceiveSensitivityTableEntry = 139
        RegulatoryCapabilities = 143
        UHFBandCapabilities = 144
        TransmitPowerLevelTableEntry = 145
        ROSpec = 177
        ROBoundarySpec = 178
        ROSpecStartTrigger = 179
        ROSpecStopTrigger = 182
        AISpec = 183
        AISpecStopTrigger = 184
        InventoryParameterSpec = 186
        Identification = 218
        GPOWriteData = 219
        AntennaConfiguration = 222
        RFReceiver = 223
        RFTransmitter = 224
        ROReportSpec = 237
        TagReportContentSelector = 238
        TagReportData = 240
        EPCData = 241
        ReaderEventNotificationSpec = 244
        EventNotificationState = 245
        ReaderEventNotificationData = 246
        ROSpecEvent = 249
        AntennaEvent = 255
        ConnectionAttemptEvent = 256
        ConnectionCloseEvent = 257
        LLRPStatus = 287
        C1G2InventoryCommand = 330
        C1G2RFControl = 335
        C1G2SingulationControl = 336
        C1G2EPCMemorySelector = 348
        C1G2ReadOpSpecResult = 349
        C1G2WriteOpSpecResult = 350
        C1G2KillOpSpecResult = 351
        Custom = 1023
    End Enum

    Public Enum StatusCode As UShort
        M_Success = 0
        M_ParameterError = 100
        M_FieldError = 101
        M_UnsupportedMessage = 109
        R_DeviceError = 401
    End Enum

    Public Enum GetReaderConfigRequestedData
        All = 0
        Identification = 1
    End Enum

    Public Enum GetReaderCapabilitiesRequestedData
        All = 0
        General_Device_Capabilities = 1
        Regulatory_Capabilities = 3
    End Enum

    Public Enum IdentificationType
        MAC_Address = 0
        EPC = 1
    End Enum

    Public Enum NotificationEventType
        ROSpec_Event = 2
        Report_Buffer_Fill_Warning = 3
        Reader_Exception_Event = 4
        AISpec_Event = 6
        Antenna_Event = 8
    End Enum

    Public Enum ROSpecState
        Disabled = 0
        Inactive = 1
        Active = 2
    End Enum

    Public Enum ROSpecStartTriggerType
        Null = 0
        Immediate = 1
    End Enum

    Public Enum ROSpecStopTriggerType
        Null = 0
    End Enum

    Public Enum AISpecStopTriggerType
        Null = 0
    End Enum

    Public Enum AirProtocols
        Unspecified = 0
        EPCGlobalClass1Gen2 = 1
    End Enum

    Public Enum ROReportTriggerType
        None = 0
        Upon_N_Tags_Or_End_Of_AISpec = 1
        Upon_N_Tags_Or_End_Of_ROSpec = 2
    End Enum

    Public Enum ROSpecEventType
        Start_Of_ROSpec = 0
        End_Of_ROSpec = 1
        Preemption_Of_ROSpec = 2
    End Enum

    Public Enum AntennaEventType
        Antenna_Disconnected = 0
        Antenna_Connected = 1
    End Enum

    Public Enum ConnectionAttemptStatusType
        Success = 0
        Failed_Reader_Initiated_Connection_Already_Exists = 1
        Failed_Client_Initiated_Connection_Already_Exists = 2
        Failed_Any_Other_Reason = 3
        Another_Connection_Attempted = 4
    End Enum

#Region "Messages"

    Public Class Message
        Friend MessageID As UInteger
        Friend Name As String
        ''' <summary>
        ''' An answer decoded without a status= field keeps this M_Success, so Succeeded accepts it;
        ''' in LLRP every response carries its own LLRPStatus parameter.
        ''' </summary>
        Friend Status As New LLRPStatus(StatusCode.M_Success, "")
        Friend Fields As New Dictionary(Of String, String)
        Friend Parameters As New List(Of Parameter)
        Friend FieldsText As String = ""

        Friend Sub New(Name As String, MessageID As UInteger)
            Me.Name = If(Name, [GetType]().Name)
            Me.MessageID = MessageID
        End Sub

        ''' <summary>
        ''' The request's fields as sent on the line.
        ''' </summary>
        Friend Overridable Function Encode() As String
            Return FieldsText
        End Function

        ''' <summary>
        ''' Runs once the decoder has filled in the fields and parameters of a message from the reader.
        ''' </summary>
        Friend Overridable Sub OnDecoded()
        End Sub
    End Class

    Public Class ERROR_MESSAGE
        Inherits Message

        Friend Sub New()
            MyBase.New(Nothing, 0UI)
        End Sub

        Public ReadOnly Property LLRPStatus As LLRPStatus
            Get
                Return Status
            End Get
        End Property
    End Class

    Public Class SET_READER_CONFIG
        Inherits Message
        Public ReadOnly SubParameters As New List(Of Parameter)
        Private mResetToFactoryDefault As Boolean

        Public Sub New(MessageID As UInteger, ResetToFactoryDefault As Boolean)
            MyBase.New(Nothing, MessageID)
            mResetToFactoryDefault = ResetToFactoryDefault
        End Sub

        Friend Overrides Function Encode() As String
            Return Parameter.Join(New String() {"reset=" & If(mResetToFactoryDefault, "1", "0")}.Concat(SubParameters.Select(Function(p) p.Encode())))
        End Function
    End Class

    Public Class SET_READER_CONFIG_RESPONSE
        Inherits Message

        Friend Sub New()
            MyBase.New(Nothing, 0UI)
        End Sub

        Public ReadOnly Property LLRPStatus As LLRPStatus
            Get
                Return Status
            End Get
        End Property
    End Class

    Public Class RO_ACCESS_REPORT
        Inherits Message
        Public ReadOnly TagReportData As New List(Of TagReportData)

        Friend Sub New()
            MyBase.New(Nothing, 0UI)
        End Sub

        ''' <summary>
        ''' The reader sends one tag a report line, so the line's parameters are one TagReportData.
        ''' </summary>
        Friend Overrides Sub OnDecoded()
            If Parameters.Count > 0 Then
                Dim Tag As New TagReportData()
                Tag.SubParameters.AddRange(Parameters)
                TagReportData.Add(Tag)
            End If
        End Sub
    End Class

    Public Class LLRPStatus
        Public ReadOnly StatusCode As StatusCode
        Public ReadOnly ErrorDescription As String

        Friend Sub New(StatusCode As StatusCode, ErrorDescription As String)
            Me.StatusCode = StatusCode
            Me.ErrorDescription = ErrorDescription
        End Sub

        Public Overrides Function ToString() As String
            Return StatusCode.ToString() & If(String.IsNullOrEmpty(ErrorDescription), "", ": " & ErrorDescription)
        End Function
    End Class

#End Region

#Region "Parameters"

    Public Class Parameter
        Private mType As UShort
        Public ReadOnly SubParameters As New List(Of Parameter)

        Protected Sub New(Type As ParameterType)
            mType = Type
        End Sub

        Public ReadOnly Property Type As UShort
            Get
                Return mType
            End Get
        End Property

        ''' <summary>
        ''' The parameter's fields as sent on a request line: by default those of its sub-parameters.
        ''' </summary>
        Friend Overridable Function Encode() As String
            Return Join(SubParameters.Select(Function(p) p.Encode()))
        End Function

        Friend Shared Function Join(Parts As IEnumerable(Of String)) As String
            Return String.Join(" ", Parts.Where(Function(p) Not String.IsNullOrEmpty(p)))
        End Function

        Public Overrides Function ToString() As String
            Return [GetType]().Name
        End Function
    End Class

    Public Class CustomParameter
        Inherits Parameter
        Public ReadOnly VendorIdentifier As UInteger
        Public ReadOnly ParameterSubtype As UInteger

        Protected Sub New(VendorIdentifier As UInteger, ParameterSubtype As UInteger)
            MyBase.New(ParameterType.Custom)
            Me.VendorIdentifier = VendorIdentifier
            Me.ParameterSubtype = ParameterSubtype
        End Sub
    End Class

    Public Class ROSpec
        Inherits Parameter
        Public ReadOnly ROSpecID As UInteger
        Public ReadOnly Priority As Byte
        Public ReadOnly CurrentState As ROSpecState

        Public Sub New(ROSpecID As UInteger, Priority As Byte, CurrentState As ROSpecState)
            MyBase.New(ParameterType.ROSpec)
            Me.ROSpecID = ROSpecID
            Me.Priority = Priority
            Me.CurrentState = CurrentState
        End Sub

        Friend Overrides Function Encode() As String
            ' Priority is not written to the line, so the reader never receives it, unlike LLRP,
            ' where the ROSpec carries its priority as a field.
            Return Join({"rospec=" & ROSpecID, "state=" & CurrentState.ToString(), MyBase.Encode()})
        End Function
    End Class

    Public Class ROBoundarySpec
        Inherits Parameter
        Public ROSpecStartTrigger As ROSpecStartTrigger
        Public ROSpecStopTrigger As ROSpecStopTrigger

        Public Sub New()
            MyBase.New(ParameterType.ROBoundarySpec)
        End Sub

        Friend Overrides Function Encode() As String
            Return Join({ROSpecStartTrigger?.Encode(), ROSpecStopTrigger?.Encode()})
        End Function
    End Class

    Public Class ROSpecStartTrigger
        Inherits Parameter
        Public ReadOnly TriggerType As ROSpecStartTriggerType

        Public Sub New(TriggerType As ROSpecStartTriggerType)
            MyBase.New(ParameterType.ROSpecStartTrigger)
            Me.TriggerType = TriggerType
        End Sub

        Friend Overrides Function Encode() As String
            Return "start=" & TriggerType.ToString()
        End Function
    End Class

    Public Class ROSpecStopTrigger
        Inherits Parameter
        Public ReadOnly TriggerType As ROSpecStopTriggerType
        Public ReadOnly DurationTriggerValue As UInteger

        Public Sub New(TriggerType As ROSpecStopTriggerType, DurationTriggerValue As UInteger)
            MyBase.New(ParameterType.ROSpecStopTrigger)
            Me.TriggerType = TriggerType
            Me.DurationTriggerValue = DurationTriggerValue
        End Sub

        Friend Overrides Function Encode() As String
            Return "stop=" & TriggerType.ToString() & ":" & DurationTriggerValue
        End Function
    End Class

    Public Class AISpec
        Inherits Parameter
        Public ReadOnly AntennaIDs As New List(Of UShort)

        Public Sub New()
            MyBase.New(ParameterType.AISpec)
        End Sub

        Friend Overrides Function Encode() As String
            Return Join({"antennas=" & String.Join(",", AntennaIDs), MyBase.Encode()})
        End Function
    End Class

    ''' <summary>
    ''' With no Encode of its own, this class sends only its sub-parameters, so its trigger type and
    ''' duration never reach the reader, unlike LLRP, where they are fields of the AISpec's stop
    ''' trigger.
    ''' </summary>
    Public Class AISpecStopTrigger
        Inherits Parameter
        Public ReadOnly TriggerType As AISpecStopTriggerType
        Public ReadOnly DurationTrigger As UInteger

        Public Sub New(TriggerType As AISpecStopTriggerType, DurationTrigger As UInteger)
            MyBase.New(ParameterType.AISpecStopTrigger)
            Me.TriggerType = TriggerType
            Me.DurationTrigger = DurationTrigger
        End Sub
    End Class

    ''' <summary>
    ''' Its ID and ProtocolID are not sent; the default Encode puts only its sub-parameters, such as
    ''' the antenna configurations, on the line, whereas LLRP sends both fields.
    ''' </summary>
    Public Class InventoryParameterSpec
        Inherits Parameter
        Public ReadOnly InventoryParameterSpecID As UShort
        Public ReadOnly ProtocolID As AirProtocols

        Public Sub New(InventoryParameterSpecID As UShort, ProtocolID As AirProtocols)
            MyBase.New(ParameterType.InventoryParameterSpec)
            Me.InventoryParameterSpecID = InventoryParameterSpecID
            Me.ProtocolID = ProtocolID
        End Sub
    End Class

    ''' <summary>
    ''' On the line: antenna=AntennaID,ReceiverSensitivity index,TransmitPower index, then the inventory command's fields.
    ''' </summary>
    Public Class AntennaConfiguration
        Inherits Parameter
        Public ReadOnly AntennaID As UShort
        Public ReadOnly RFReceiver As New List(Of RFReceiver)
        Public ReadOnly RFTransmitter As New List(Of RFTransmitter)
        Public ReadOnly AirProtocolInventoryCommandSettings As New List(Of C1G2InventoryCommand)

        Public Sub New(AntennaID As UShort)
            MyBase.New(ParameterType.AntennaConfiguration)
            Me.AntennaID = AntennaID
        End Sub

        Friend Overrides Function Encode() As String
            Dim Rx As String = If(RFReceiver.Count > 0, RFReceiver(0).ReceiverSensitivity.ToString(), "")
            ' Only TransmitPower is taken from the first transmitter; its HopTableID and
            ' ChannelIndex are dropped, whereas LLRP's RFTransmitter sends all three.
            Dim Tx As String = If(RFTransmitter.Count > 0, RFTransmitter(0).TransmitPower.ToString(), "")
            Return Join(New String() {"antenna=" & AntennaID & "," & Rx & "," & Tx}.Concat(AirProtocolInventoryCommandSettings.Select(Function(c) c.Encode())))
        End Function
    End Class

    Public Class RFReceiver
        Inherits Parameter
        Public ReadOnly ReceiverSensitivity As UShort

        Public Sub New(ReceiverSensitivity As UShort)
            MyBase.New(ParameterType.RFReceiver)
            Me.ReceiverSensitivity = ReceiverSensitivity
        End Sub
    End Class

    Public Class RFTransmitter
        Inherits Parameter
        Public ReadOnly HopTableID As UShort
        Public ReadOnly ChannelIndex As UShort
        Public ReadOnly TransmitPower As UShort

        Public Sub New(HopTableID As UShort, ChannelIndex As UShort, TransmitPower As UShort)
            MyBase.New(ParameterType.RFTransmitter)
            Me.HopTableID = HopTableID
            Me.ChannelIndex = ChannelIndex
            Me.TransmitPower = TransmitPower
        End Sub
    End Class

    ''' <summary>
    ''' TagInventoryStateAware is never sent, because the default Encode writes only the
    ''' sub-parameters, such as the RF and singulation controls; in LLRP the flag is a field of the
    ''' command.
    ''' </summary>
    Public Class C1G2InventoryCommand
        Inherits Parameter
        Public ReadOnly TagInventoryStateAware As Boolean

        Public Sub New(TagInventoryStateAware As Boolean)
            MyBase.New(ParameterType.C1G2InventoryCommand)
            Me.TagInventoryStateAware = TagInventoryStateAware
        End Sub
    End Class

    Public Class C1G2RFControl
        Inherits Parameter
        Public ReadOnly ModeIndex As UShort
        Public ReadOnly Tari As UShort

        Public Sub New(ModeIndex As UShort, Tari As UShort)
            MyBase.New(ParameterType.C1G2RFControl)
            Me.ModeIndex = ModeIndex
            Me.Tari = Tari
        End Sub

        Friend Overrides Function Encode() As String
            ' Tari is dropped here; LLRP's C1G2RFControl sends it along with the mode index.
            Return "mode=" & ModeIndex
        End Function
    End Class

    Public Class C1G2SingulationControl
        Inherits Parameter
        Public ReadOnly Session As Byte
        Public ReadOnly TagPopulation As UShort
        Public ReadOnly TagTransitTime As UInteger

        Public Sub New(Session As Byte, TagPopulation As UShort, TagTransitTime As UInteger)
            MyBase.New(ParameterType.C1G2SingulationControl)
            Me.Session = Session
            Me.TagPopulation = TagPopulation
            Me.TagTransitTime = TagTransitTime
        End Sub

        Friend Overrides Function Encode() As String
            ' TagPopulation and TagTransitTime are dropped here; LLRP's C1G2SingulationControl
            ' sends them along with the session.
            Return "session=" & Session
        End Function
    End Class

    ''' <summary>
    ''' On the line: content= the names of the fields asked for in each tag report.
    ''' </summary>
    Public Class TagReportContentSelector
        Inherits Parameter
        Public EnableROSpecID As Boolean
        Public EnableSpecIndex As Boolean
        Public EnableInventoryParameterSpecID As Boolean
        Public EnableAntennaID As Boolean
        Public EnableChannelIndex As Boolean
        Public EnablePeakRSSI As Boolean
        Public EnableFirstSeenTimestamp As Boolean
        Public EnableLastSeenTimestamp As Boolean
        Public EnableTagSeenCount As Boolean
        Public EnableAccessSpecID As Boolean

        Public Sub New()
            MyBase.New(ParameterType.TagReportContentSelector)
        End Sub

        Friend Overrides Function Encode() As String
            ' Only the AntennaID, PeakRSSI and AccessSpecID flags and a selector's PC-bits flag
            ' are sent. The other Enable fields and EnableCRC are ignored, and with none of them
            ' set the line says content=EPC, whereas LLRP sends every flag.
            Dim Names As New List(Of String)
            If EnableAntennaID Then Names.Add("AntennaID")
            If EnablePeakRSSI Then Names.Add("PeakRSSI")
            If EnableAccessSpecID Then Names.Add("AccessSpecID")
            For Each Selector As C1G2EPCMemorySelector In SubParameters.OfType(Of C1G2EPCMemorySelector)()
                If Selector.EnablePCBits Then Names.Add("C1G2PC")
            Next
            Return "content=" & If(Names.Count = 0, "EPC", String.Join(",", Names))
        End Function
    End Class

    Public Class C1G2EPCMemorySelector
        Inherits Parameter
        Public ReadOnly EnableCRC As Boolean
        Public ReadOnly EnablePCBits As Boolean

        Public Sub New(EnableCRC As Boolean, EnablePCBits As Boolean)
            MyBase.New(ParameterType.C1G2EPCMemorySelector)
            Me.EnableCRC = EnableCRC
            Me.EnablePCBits = EnablePCBits
        End Sub
    End Class

    Public Class ROReportSpec
        Inherits Parameter
        Public ReadOnly ROReportTrigger As ROReportTriggerType
        Public ReadOnly N As UShort

        Public Sub New(ROReportTrigger As ROReportTriggerType, N As UShort)
            MyBase.New(ParameterType.ROReportSpec)
            Me.ROReportTrigger = ROReportTrigger
            Me.N = N
        End Sub

        Friend Overrides Function Encode() As String
            Return Join({"report=" & ROReportTrigger.ToString() & ":" & N, MyBase.Encode()})
        End Function
    End Class

    Public Class ReaderEventNotificationSpec
        Inherits Parameter
        Public ReadOnly EventNotificationState As New List(Of EventNotificationState)

        Public Sub New()
            MyBase.New(ParameterType.ReaderEventNotificationSpec)
        End Sub

        Friend Overrides Function Encode() As String
            Return "events=" & String.Join(",", EventNotificationState.Select(Function(s) s.EventType.ToString() & ":" & If(s.NotificationState, "on", "off")))
        End Function
    End Class

    Public Class EventNotificationState
        Inherits Parameter
        Public ReadOnly EventType As NotificationEventType
        Public ReadOnly NotificationState As Boolean

        Public Sub New(EventType As NotificationEventType, NotificationState As Boolean)
            MyBase.New(ParameterType.EventNotificationState)
            Me.EventType = EventType
            Me.NotificationState = NotificationState
        End Sub
    End Class

    Public Class GPOWriteData
        Inherits Parameter
        Public ReadOnly GPOPortNumber As UShort
        Public ReadOnly GPOData As Boolean

        Public Sub New(GPOPortNumber As UShort, GPOData As Boolean)
            MyBase.New(ParameterType.GPOWriteData)
            Me.GPOPortNumber = GPOPortNumber
            Me.GPOData = GPOData
        End Sub

        Friend Overrides Function Encode() As String
            Return "gpo=" & GPOPortNumber & ":" & If(GPOData, "on", "off")
        End Function
    End Class

    Public Class TagReportData
        Inherits Parameter

        Public Sub New()
            MyBase.New(ParameterType.TagReportData)
        End Sub
    End Class

    Public Class AntennaID
        Inherits Parameter
        Public ReadOnly AntennaID As UShort

        Friend Sub New(Value As String)
            MyBase.New(ParameterType.AntennaID)
            AntennaID = UShort.Parse(Value)
        End Sub
    End Class

    Public Class PeakRSSI
        Inherits Parameter
        Public ReadOnly PeakRSSI As SByte

        Friend Sub New(Value As String)
            MyBase.New(ParameterType.PeakRSSI)
            PeakRSSI = SByte.Parse(Value)
        End Sub
    End Class

    Public Class C1G2PC
        Inherits Parameter
        Public ReadOnly PCBits As UShort

        Friend Sub New(Value As String)
            MyBase.New(ParameterType.C1G2PC)
            PCBits = Convert.ToUInt16(Value, 16)
        End Sub
    End Class

    Public Class EPC96
        Inherits Parameter
        Public ReadOnly EPCAsWords As UShort()

        Friend Sub New(Value As String)
            MyBase.New(ParameterType.EPC96)
            EPCAsWords = RenleTro.RFID.EPCglobal.TDS.EPCEncodingFactory.HexToWords(Value)
        End Sub
    End Class

    Public Class EPCData
        Inherits Parameter
        Public ReadOnly EPCAsWords As UShort()

        Friend Sub New(Value As String)
            MyBase.New(ParameterType.EPCData)
            EPCAsWords = RenleTro.RFID.EPCglobal.TDS.EPCEncodingFactory.HexToWords(Value)
        End Sub
    End Class

    Public Class AccessSpecID
        Inherits Parameter
        Public ReadOnly AccessSpecID As UInteger

        Friend Sub New(Value As String)
            MyBase.New(ParameterType.AccessSpecID)
            AccessSpecID = UInteger.Parse(Value)
        End Sub
    End Class

    ''' <summary>
    ''' On the line: Identification=IDType:hex bytes of the reader id.
    ''' </summary>
    Public Class Identification
        Inherits Parameter
        Public ReadOnly IDType As IdentificationType
        Public ReadOnly ReaderID As New List(Of Byte)

        Friend Sub New(Value As String)
            MyBase.New(ParameterType.Identification)
            Dim Parts As String() = Value.Split(":"c)
            IDType = DirectCast([Enum].Parse(GetType(IdentificationType), Parts(0)), IdentificationType)
            For i As Integer = 0 To Parts(1).Length - 2 Step 2
                ReaderID.Add(Convert.ToByte(Parts(1).Substring(i, 2), 16))
            Next
        End Sub
    End Class

    ''' <summary>
    ''' On the line: GeneralDeviceCapabilities=manufacturer,model,antennas,firmware;index:dB,index:dB,...
    ''' (the receive sensitivity table).
    ''' </summary>
    Public Class GeneralDeviceCapabilities
        Inherits Parameter
        Public ReadOnly DeviceManufacturerName As UInteger
        Public ReadOnly ModelName As UInteger
        Public ReadOnly MaxNumberOfAntennaSupported As UShort
        Public ReadOnly ReaderFirmwareVersion As String

        Friend Sub New(Value As String)
            MyBase.New(ParameterType.GeneralDeviceCapabilities)
            ' Only the manufacturer, model, antenna count, firmware version and receive
            ' sensitivity table are decoded; LLRP's GeneralDeviceCapabilities also carries the UTC
            ' clock and antenna property flags, the GPIO capabilities and the per-antenna air
            ' protocols.
            Dim Parts As String() = Value.Split(";"c)
            Dim Fields As String() = Parts(0).Split(","c)
            DeviceManufacturerName = UInteger.Parse(Fields(0))
            ModelName = UInteger.Parse(Fields(1))
            MaxNumberOfAntennaSupported = UShort.Parse(Fields(2))
            ReaderFirmwareVersion = Fields(3)
            If Parts.Length > 1 Then
                For Each Entry As String() In LLRPComm.Pairs(Parts(1))
                    SubParameters.Add(New ReceiveSensitivityTableEntry(UShort.Parse(Entry(0)), Short.Parse(Entry(1))))
                Next
            End If
        End Sub
    End Class

    Public Class ReceiveSensitivityTableEntry
        Inherits Parameter
        Public ReadOnly Index As UShort
        Public ReadOnly ReceiveSensitivityValue As Short

        Friend Sub New(Index As UShort, ReceiveSensitivityValue As Short)
            MyBase.New(ParameterType.ReceiveSensitivityTableEntry)
            Me.Index = Index
            Me.ReceiveSensitivityValue = ReceiveSensitivityValue
        End Sub
    End Class

    ''' <summary>
    ''' On the line: RegulatoryCapabilities=index:hundredths of dBm,... (the UHF band's transmit power table).
    ''' </summary>
    Public Class RegulatoryCapabilities
        Inherits Parameter

        Friend Sub New(Value As String)
            MyBase.New(ParameterType.RegulatoryCapabilities)
            ' Only the transmit power table is built here. LLRP's RegulatoryCapabilities also
            ' carries the country code and communications standard, and its UHF band capabilities
            ' hold the frequency information and the air protocol's RF mode table.
            Dim Band As New UHFBandCapabilities()
            For Each Entry As String() In LLRPComm.Pairs(Value)
                Band.SubParameters.Add(New TransmitPowerLevelTableEntry(UShort.Parse(Entry(0)), Short.Parse(Entry(1))))
            Next
            SubParameters.Add(Band)
        End Sub
    End Class

    Public Class UHFBandCapabilities
        Inherits Parameter

        Friend Sub New()
            MyBase.New(ParameterType.UHFBandCapabilities)
        End Sub
    End Class

    Public Class TransmitPowerLevelTableEntry
        Inherits Parameter
        Public ReadOnly Index As UShort
        Public ReadOnly TransmitPowerValue As Short

        Friend Sub New(Index As UShort, TransmitPowerValue As Short)
            MyBase.New(ParameterType.TransmitPowerLevelTableEntry)
            Me.Index = Index
            Me.TransmitPowerValue = TransmitPowerValue
        End Sub
    End Class

    Public Class ReaderEventNotificationData
        Inherits Parameter

        Friend Sub New()
            MyBase.New(ParameterType.ReaderEventNotificationData)
        End Sub
    End Class

    Public Class ROSpecEvent
        Inherits Parameter
        Public ReadOnly EventType As ROSpecEventType
        Public ReadOnly ROSpecID As UInteger
        Public ReadOnly PreemptingROSpecID As UInteger

        Friend Sub New(Value As String)
            MyBase.New(ParameterType.ROSpecEvent)
            Dim Fields As String() = Value.Split(","c)
            EventType = DirectCast([Enum].Parse(GetType(ROSpecEventType), Fields(0)), ROSpecEventType)
            ROSpecID = UInteger.Parse(Fields(1))
            PreemptingROSpecID = If(Fields.Length > 2, UInteger.Parse(Fields(2)), 0UI)
        End Sub
    End Class

    Public Class AntennaEvent
        Inherits Parameter
        Public ReadOnly EventType As AntennaEventType
        Public ReadOnly AntennaID As UShort

        Friend Sub New(Value As String)
            MyBase.New(ParameterType.AntennaEvent)
            Dim Fields As String() = Value.Split(","c)
            EventType = DirectCast([Enum].Parse(GetType(AntennaEventType), Fields(0)), AntennaEventType)
            AntennaID = UShort.Parse(Fields(1))
        End Sub
    End Class

    Public Class ConnectionAttemptEvent
        Inherits Parameter
        Public ReadOnly Status As ConnectionAttemptStatusType

        Friend Sub New(Value As String)
            MyBase.New(ParameterType.ConnectionAttemptEvent)
            Status = DirectCast([Enum].Parse(GetType(ConnectionAttemptStatusType), Value), ConnectionAttemptStatusType)
        End Sub
    End Class

    Public Class ConnectionCloseEvent
        Inherits Parameter

        Friend Sub New(Value As String)
            MyBase.New(ParameterType.ConnectionCloseEvent)
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' A table of the reader's levels by index; callers ask in dBm and get the closest level the reader has (the lower
    ''' index on a tie), or index 0 and the dBm asked for when the table is empty.
    ''' </summary>
    Public MustInherit Class LevelTable
        Private mLevels As New SortedDictionary(Of UShort, Short)

        Public Sub Add(Index As UShort, Value As Short)
            mLevels(Index) = Value
        End Sub

        Public Sub Clear()
            mLevels.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mLevels.Count
            End Get
        End Property

        Protected MustOverride Function To_dBm(Value As Short) As Double

        Protected Function ClosestIndex(Level_dBm As Double) As UShort
            If mLevels.Count = 0 Then Return 0US
            Return mLevels.OrderBy(Function(l) Math.Abs(To_dBm(l.Value) - Level_dBm)).First().Key
        End Function

        Protected Function Closest(Level_dBm As Double) As Double
            If mLevels.Count = 0 Then Return Level_dBm
            Return To_dBm(mLevels(ClosestIndex(Level_dBm)))
        End Function
    End Class

    ''' <summary>
    ''' Transmit power levels in LLRP's own unit, hundredths of a dBm (3000 = 30.00 dBm).
    ''' </summary>
    Public Class TransmitPowerTable
        Inherits LevelTable

        Protected Overrides Function To_dBm(Value As Short) As Double
            Return Value / 100.0
        End Function

        Public Function GetTxPowerIndex(TxPower_dBm As Double) As UShort
            Return ClosestIndex(TxPower_dBm)
        End Function

        Public Function FindClosestTxPower(TxPower_dBm As Double) As Double
            Return Closest(TxPower_dBm)
        End Function
    End Class

    ''' <summary>
    ''' Receive sensitivity levels as LLRP gives them, in dB above the reader's most sensitive level of -80 dBm
    ''' (0 = -80 dBm, 10 = -70 dBm).
    ''' </summary>
    Public Class ReceiveSensitivityTable
        Inherits LevelTable

        Public Const Floor_dBm As Integer = -80

        Protected Overrides Function To_dBm(Value As Short) As Double
            Return Value + Floor_dBm
        End Function

        Public Function GetRxSensitivityIndex(RxSensitivity_dBm As Integer) As UShort
            Return ClosestIndex(RxSensitivity_dBm)
        End Function

        Public Function FindClosestRxSensitivity(RxSensitivity_dBm As Integer) As Integer
            Return CInt(Closest(RxSensitivity_dBm))
        End Function
    End Class

    Public Delegate Sub RoAccessReportHandler(sender As LLRPComm, report As RO_ACCESS_REPORT)
    Public Delegate Sub ReaderEventNotificationHandler(sender As LLRPComm, data As ReaderEventNotificationData)
    Public Delegate Sub KeepAliveHandler(sender As LLRPComm)

    ''' <summary>
    ''' An LLRP client over TCP. Requests are sent one at a time and their answers awaited; what the reader sends
    ''' unasked raises the On* events on the connection's reader thread.
    ''' </summary>
    Public Class LLRPComm
        Public Const LLRP_PORT As Integer = 5084
        Public Const DEFAULT_TIMEOUT_MS As Integer = 3000

        Private Shared mMessageTypes As New Dictionary(Of String, Func(Of Message)) From {
            {"ERROR_MESSAGE", Function() New ERROR_MESSAGE()},
            {"SET_READER_CONFIG_RESPONSE", Function() New SET_READER_CONFIG_RESPONSE()},
            {"RO_ACCESS_REPORT", Function() New RO_ACCESS_REPORT()}}
        Private Shared mParameterTypes As New Dictionary(Of String, Func(Of String, Parameter)) From {
            {"AntennaID", Function(v) New AntennaID(v)},
            {"PeakRSSI", Function(v) New PeakRSSI(v)},
            {"C1G2PC", Function(v) New C1G2PC(v)},
            {"EPC96", Function(v) New EPC96(v)},
            {"EPCData", Function(v) New EPCData(v)},
            {"AccessSpecID", Function(v) New AccessSpecID(v)},
            {"Identification", Function(v) New Identification(v)},
            {"GeneralDeviceCapabilities", Function(v) New GeneralDeviceCapabilities(v)},
            {"RegulatoryCapabilities", Function(v) New RegulatoryCapabilities(v)},
            {"ROSpecEvent", Function(v) New ROSpecEvent(v)},
            {"AntennaEvent", Function(v) New AntennaEvent(v)},
            {"ConnectionAttemptEvent", Function(v) New ConnectionAttemptEvent(v)},
            {"ConnectionCloseEvent", Function(v) New ConnectionCloseEvent(v)}}

        Private mClient As TcpClient
        Private mWriter As IO.StreamWriter
        Private mConnected As Boolean
        Private mAttempt As ConnectionAttemptEvent
        Private mAttempted As New System.Threading.ManualResetEvent(False)
        Private mSendLock As New Object
        Private mNextMessageID As Integer
        Private mPendingID As UInteger
        Private mReply As Message
        Private mReplied As New System.Threading.ManualResetEvent(False)

        Public Event OnRoAccessReportReceived As RoAccessReportHandler
        Public Event OnReaderEventNotification As ReaderEventNotificationHandler
        Public Event OnKeepAlive As KeepAliveHandler

        ''' <summary>
        ''' Lets the decoder build Create() for a message of this name from the reader (vendor messages register here).
        ''' </summary>
        Friend Shared Sub RegisterMessage(Name As String, Create As Func(Of Message))
            SyncLock mMessageTypes
                mMessageTypes(Name) = Create
            End SyncLock
        End Sub

        ''' <summary>
        ''' Lets the decoder build Decode(value) for each key=value of this name in a line from the reader.
        ''' </summary>
        Friend Shared Sub RegisterParameter(Name As String, Decode As Func(Of String, Parameter))
            SyncLock mParameterTypes
                mParameterTypes(Name) = Decode
            End SyncLock
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mConnected
            End Get
        End Property

        ''' <summary>
        ''' Opens the link to Address ("host" or "host:port"; LLRP's port 5084 when none is named) and waits for the
        ''' reader's ConnectionAttemptEvent; True when the reader accepted the connection.
        ''' </summary>
        Public Function ConnectAndWait(Address As String, Optional Timeout_ms As Integer = DEFAULT_TIMEOUT_MS) As Boolean
            Disconnect()
            Dim Host As String = Address
            Dim Port As Integer = LLRP_PORT
            Dim Colon As Integer = Address.LastIndexOf(":"c)
            If Colon > 0 Then
                Host = Address.Substring(0, Colon)
                Port = Integer.Parse(Address.Substring(Colon + 1))
            End If
            Dim Client As New TcpClient()
            Try
                If Not Client.ConnectAsync(Host, Port).Wait(Timeout_ms) Then
                    Client.Close()
                    Return False
                End If
            Catch ex As Exception
                Client.Close()
                Return False
            End Try
            mClient = Client
            mWriter = New IO.StreamWriter(Client.GetStream()) With {.AutoFlush = True, .NewLine = vbLf}
            mAttempt = Nothing
            mAttempted.Reset()
            mConnected = True
            Dim Reader As New System.Threading.Thread(AddressOf ReadLines) With {.IsBackground = True, .Name = "LLRPComm " & Address}
            Reader.Start(Client)
            If Not mAttempted.WaitOne(Timeout_ms) OrElse mAttempt Is Nothing OrElse mAttempt.Status <> ConnectionAttemptStatusType.Success Then
                Disconnect()
            End If
            Return mConnected
        End Function

        ''' <summary>
        ''' Asks the reader to close the connection, then closes the link.
        ''' </summary>
        Public Sub Disconnect()
            If mConnected Then
                Transact(New Message("CLOSE_CONNECTION", 0UI), 1000)
            End If
            mConnected = False
            If mClient IsNot Nothing Then
                mClient.Close()
                mClient = Nothing
            End If
            mReplied.Set()
        End Sub

        Public Function ResetToFactoryDefaults() As Boolean
            Return Succeeded(Transact(New SET_READER_CONFIG(0UI, True)))
        End Function

        ''' <summary>
        ''' ROSpecID 0 deletes every ROSpec the reader holds.
        ''' </summary>
        Public Function DeleteROSpec(ROSpecID As UInteger) As Boolean
            Return Succeeded(Request("DELETE_ROSPEC", "rospec=" & ROSpecID))
        End Function

        Public Function DeleteAccessSpec(AccessSpecID As UInteger) As Boolean
            Return Succeeded(Request("DELETE_ACCESSSPEC", "accessspec=" & AccessSpecID))
        End Function

        Public Function AddROSpec(Spec As ROSpec) As Boolean
            Return Succeeded(Request("ADD_ROSPEC", Spec.Encode()))
        End Function

        Public Function EnableROSpec(ROSpecID As UInteger) As Boolean
            Return Succeeded(Request("ENABLE_ROSPEC", "rospec=" & ROSpecID))
        End Function

        Public Function DisableROSpec(ROSpecID As UInteger) As Boolean
            Return Succeeded(Request("DISABLE_ROSPEC", "rospec=" & ROSpecID))
        End Function

        Public Function GetReaderCapabilities(RequestedData As GetReaderCapabilitiesRequestedData, ByRef Params As List(Of Parameter)) As Boolean
            Return Succeeded(Request("GET_READER_CAPABILITIES", "requested=" & RequestedData.ToString()), Params)
        End Function

        Public Function GetReaderConfig(RequestedData As GetReaderConfigRequestedData, ByRef Params As List(Of Parameter), AntennaID As UShort, GPIPortNum As UShort, GPOPortNum As UShort) As Boolean
            Return Succeeded(Request("GET_READER_CONFIG", String.Format("requested={0} antenna={1} gpi={2} gpo={3}", RequestedData, AntennaID, GPIPortNum, GPOPortNum)), Params)
        End Function

        ''' <summary>
        ''' Also serves as a probe of the link: False when the reader does not answer.
        ''' </summary>
        Public Function GetSupportedVersion(ByRef CurrentVersion As UShort, ByRef SupportedVersion As UShort) As Boolean
            Dim Reply As Message = Request("GET_SUPPORTED_VERSION", "")
            If Not Succeeded(Reply) Then Return False
            CurrentVersion = UShort.Parse(Reply.Fields("current"))
            SupportedVersion = UShort.Parse(Reply.Fields("supported"))
            Return True
        End Function

        ''' <summary>
        ''' LLRP gives this message no answer: True when it was sent.
        ''' </summary>
        Public Function EnableEventsAndReports() As Boolean
            Return Send(New Message("ENABLE_EVENTS_AND_REPORTS", NextMessageID()))
        End Function

        ''' <summary>
        ''' Sends Request and waits for its answer: Response gets an answer of type T, ErrorMsg an ERROR_MESSAGE.
        ''' </summary>
        Public Function SendMessage(Of T As Message)(Request As Message, ByRef Response As T, ByRef ErrorMsg As ERROR_MESSAGE) As Boolean
            Dim Reply As Message = Transact(Request)
            ErrorMsg = TryCast(Reply, ERROR_MESSAGE)
            Response = If(ErrorMsg Is Nothing, TryCast(Reply, T), Nothing)
            Return Response IsNot Nothing
        End Function

        Public Function SendMessage(Request As Message, ByRef Response As Message) As Boolean
            Dim ErrorMsg As ERROR_MESSAGE = Nothing
            Return SendMessage(Of Message)(Request, Response, ErrorMsg)
        End Function

        Private Function Request(Name As String, Fields As String) As Message
            Return Transact(New Message(Name, 0UI) With {.FieldsText = Fields})
        End Function

        ''' <summary>
        ''' The reader's answer to Request, or Nothing when the link is down or no answer came within Timeout_ms.
        ''' </summary>
        Private Function Transact(Request As Message, Optional Timeout_ms As Integer = DEFAULT_TIMEOUT_MS) As Message
            SyncLock mSendLock
                If Request.MessageID = 0UI Then Request.MessageID = NextMessageID()
                mReply = Nothing
                mPendingID = Request.MessageID
                mReplied.Reset()
                If Not Send(Request) Then Return Nothing
                mReplied.WaitOne(Timeout_ms)
                mPendingID = 0UI
                Return mReply
            End SyncLock
        End Function

        Private Function Send(Msg As Message) As Boolean
            Dim Writer As IO.StreamWriter = mWriter
            If Not mConnected OrElse Writer Is Nothing Then Return False
            Try
                SyncLock Writer
                    Writer.WriteLine(Parameter.Join({Msg.Name, Msg.MessageID.ToString(), Msg.Encode()}))
                End SyncLock
                Return True
            Catch ex As Exception
                mConnected = False
                Return False
            End Try
        End Function

        Private Function NextMessageID() As UInteger
            Return CUInt(System.Threading.Interlocked.Increment(mNextMessageID))
        End Function

        Private Shared Function Succeeded(Reply As Message, Optional ByRef Params As List(Of Parameter) = Nothing) As Boolean
            If Reply Is Nothing OrElse TypeOf Reply Is ERROR_MESSAGE OrElse Reply.Status.StatusCode <> StatusCode.M_Success Then Return False
            Params = Reply.Parameters
            Return True
        End Function

        Private Sub ReadLines(State As Object)
            Dim Client As TcpClient = DirectCast(State, TcpClient)
            Try
                Dim Input As New IO.StreamReader(Client.GetStream())
                Do
                    Dim Line As String = Input.ReadLine()
                    If Line Is Nothing Then Exit Do
                    Dim Msg As Message = Decode(Line)
                    If Msg IsNot Nothing Then Dispatch(Msg)
                Loop
            Catch ex As Exception
            End Try
            If Client Is mClient Then
                mConnected = False
                mAttempted.Set()
                mReplied.Set()
            End If
        End Sub

        Private Sub Dispatch(Msg As Message)
            If Msg.MessageID = mPendingID AndAlso Msg.MessageID <> 0UI AndAlso (Msg.Name.EndsWith("_RESPONSE") OrElse TypeOf Msg Is ERROR_MESSAGE) Then
                mReply = Msg
                mReplied.Set()
                Return
            End If
            Select Case Msg.Name
                Case "RO_ACCESS_REPORT"
                    RaiseEvent OnRoAccessReportReceived(Me, DirectCast(Msg, RO_ACCESS_REPORT))
                Case "READER_EVENT_NOTIFICATION"
                    Dim Data As New ReaderEventNotificationData()
                    Data.SubParameters.AddRange(Msg.Parameters)
                    Dim Attempt As ConnectionAttemptEvent = Msg.Parameters.OfType(Of ConnectionAttemptEvent)().FirstOrDefault()
                    If Attempt IsNot Nothing Then
                        mAttempt = Attempt
                        mAttempted.Set()
                    End If
                    RaiseEvent OnReaderEventNotification(Me, Data)
                Case "KEEPALIVE"
                    Send(New Message("KEEPALIVE_ACK", Msg.MessageID))
                    RaiseEvent OnKeepAlive(Me)
            End Select
        End Sub

        ''' <summary>
        ''' Builds the message of one line from the reader; Nothing for a line that is not one.
        ''' </summary>
        Private Shared Function Decode(Line As String) As Message
            Dim Description As String = ""
            Dim Hash As Integer = Line.IndexOf(" # ")
            If Hash >= 0 Then
                Description = Line.Substring(Hash + 3).Trim()
                Line = Line.Substring(0, Hash)
            End If
            Dim Tokens As String() = Line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim MessageID As UInteger
            If Tokens.Length < 2 OrElse Not UInteger.TryParse(Tokens(1), MessageID) Then Return Nothing
            Dim Create As Func(Of Message) = Nothing
            SyncLock mMessageTypes
                mMessageTypes.TryGetValue(Tokens(0), Create)
            End SyncLock
            Dim Msg As Message = If(Create Is Nothing, New Message(Tokens(0), MessageID), Create())
            Msg.Name = Tokens(0)
            Msg.MessageID = MessageID
            For Each Token As String In Tokens.Skip(2)
                Dim KeyValue As String() = Token.Split(New Char() {"="c}, 2)
                If KeyValue.Length < 2 Then Continue For
                Dim DecodeParameter As Func(Of String, Parameter) = Nothing
                SyncLock mParameterTypes
                    mParameterTypes.TryGetValue(KeyValue(0), DecodeParameter)
                End SyncLock
                If DecodeParameter IsNot Nothing Then
                    Msg.Parameters.Add(DecodeParameter(KeyValue(1)))
                Else
                    Msg.Fields(KeyValue(0)) = KeyValue(1)
                End If
            Next
            If Msg.Fields.ContainsKey("status") Then
                Dim Code As StatusCode = StatusCode.R_DeviceError
                [Enum].TryParse(Msg.Fields("status"), Code)
                Msg.Status = New LLRPStatus(Code, Description)
            End If
            Msg.OnDecoded()
            Return Msg
        End Function

        ''' <summary>
        ''' "a:b,c:d" as {a, b}, {c, d}.
        ''' </summary>
        Friend Shared Function Pairs(Text As String) As IEnumerable(Of String())
            Return Text.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) p.Split(":"c))
        End Function
    End Class

End Namespace
