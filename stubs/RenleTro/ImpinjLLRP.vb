' Stand-in for the vendor's RenleTro.RFID.Impinj.LLRP: the Impinj LLRP extensions the station uses (custom message
' and parameters of vendor 25882), and the factories that teach LLRPComm's decoder to build them from the reader's lines.
Imports RenleTro.RFID.EPCglobal.LLRP

Namespace RFID.Impinj.LLRP

    Public Class ParameterFactory
        Public Const IMPINJ_VENDOR_ID As UInteger = 25882UI

        Public Shared Sub Register()
            LLRPComm.RegisterParameter("ImpinjDetailedVersion", Function(v) New ImpinjDetailedVersion(v))
            LLRPComm.RegisterParameter("ImpinjSerializedTID", Function(v) New ImpinjSerializedTID(v))
        End Sub
    End Class

    Public Class MessageFactory
        Public Shared Sub Register()
            LLRPComm.RegisterMessage("IMPINJ_ENABLE_EXTENSIONS_RESPONSE", Function() New IMPINJ_ENABLE_EXTENSIONS_RESPONSE())
        End Sub
    End Class

    Public Class IMPINJ_ENABLE_EXTENSIONS
        Inherits Message

        Public Sub New(MessageID As UInteger)
            MyBase.New(Nothing, MessageID)
        End Sub
    End Class

    Public Class IMPINJ_ENABLE_EXTENSIONS_RESPONSE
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

    ''' <summary>
    ''' On the line: ImpinjDetailedVersion=serial number.
    ''' </summary>
    Public Class ImpinjDetailedVersion
        Inherits CustomParameter
        ''' <summary>
        ''' Only the serial number is kept here; Impinj's ImpinjDetailedVersion also reports the
        ''' model name and the software, firmware, FPGA and PCBA versions.
        ''' </summary>
        Public ReadOnly SerialNumber As String

        Friend Sub New(Value As String)
            MyBase.New(ParameterFactory.IMPINJ_VENDOR_ID, 29UI)
            SerialNumber = Value
        End Sub
    End Class

    Public Enum ImpinjInventorySearchType
        Reader_Selected = 0
        Single_Target = 1
        Dual_Target = 2
        Single_Target_With_Suppression = 3
    End Enum

    Public Class ImpinjInventorySearchMode
        Inherits CustomParameter
        Public ReadOnly InventorySearchMode As ImpinjInventorySearchType

        Public Sub New(InventorySearchMode As ImpinjInventorySearchType)
            MyBase.New(ParameterFactory.IMPINJ_VENDOR_ID, 23UI)
            Me.InventorySearchMode = InventorySearchMode
        End Sub

        Friend Overrides Function Encode() As String
            Return "search=" & InventorySearchMode.ToString()
        End Function
    End Class

    Public Class ImpinjTagReportContentSelector
        Inherits CustomParameter

        Public Sub New()
            MyBase.New(ParameterFactory.IMPINJ_VENDOR_ID, 50UI)
        End Sub
    End Class

    Public Enum ImpinjSerializedTIDMode
        Disabled = 0
        Enabled = 1
    End Enum

    Public Class ImpinjEnableSerializedTID
        Inherits CustomParameter
        Public ReadOnly SerializedTIDMode As ImpinjSerializedTIDMode

        Public Sub New(SerializedTIDMode As ImpinjSerializedTIDMode)
            MyBase.New(ParameterFactory.IMPINJ_VENDOR_ID, 51UI)
            Me.SerializedTIDMode = SerializedTIDMode
        End Sub

        Friend Overrides Function Encode() As String
            Return "tid=" & SerializedTIDMode.ToString()
        End Function
    End Class

    ''' <summary>
    ''' On the line: ImpinjSerializedTID=the TID's words in hex.
    ''' </summary>
    Public Class ImpinjSerializedTID
        Inherits CustomParameter
        Public ReadOnly TID As List(Of UShort)

        Friend Sub New(Value As String)
            MyBase.New(ParameterFactory.IMPINJ_VENDOR_ID, 55UI)
            TID = New List(Of UShort)(RenleTro.RFID.EPCglobal.TDS.EPCEncodingFactory.HexToWords(Value))
        End Sub
    End Class

End Namespace
