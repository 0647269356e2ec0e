' Stand-in for the vendor's RenleTro.RFID.EPCglobal.TDS: EPC tag memory (Gen2 PC word + EPC words) and its factories.
Namespace RFID.EPCglobal.TDS

    ''' <summary>
    ''' Fields of the Gen2 PC word: bits 15..11 the EPC length in words, bit 8 the NSI toggle
    ''' (1 = non-EPC/ISO tag, with its AFI in bits 7..0).
    ''' </summary>
    Public Class Functions
        Public Const NSIToggleBit As UShort = &H100

        Public Shared Function GetNumWordsFromPC(ByVal Gen2PC As UShort) As Integer
            Return Gen2PC >> 11
        End Function

        Public Shared Function GetNSIToggleBitFromPC(ByVal Gen2PC As UShort) As Boolean
            Return (Gen2PC And NSIToggleBit) <> 0
        End Function

        Public Shared Function GetAFIFromPC(ByVal Gen2PC As UShort) As Byte
            Return CByte(Gen2PC And &HFF)
        End Function

        Public Shared Function EncodeProtocolControl(ByVal NumWords As Integer, ByVal Toggle As Boolean, ByVal AFI As Byte) As UShort
            If NumWords < 0 OrElse NumWords > &H1F Then
                Throw New ArgumentOutOfRangeException("NumWords", NumWords, "The PC length field holds 0..31 words.")
            End If
            Return CUShort((NumWords << 11) Or If(Toggle, NSIToggleBit, 0) Or AFI)
        End Function

        Public Shared Function WordsForNumBits(ByVal NumBits As Integer) As Integer
            Return (NumBits + 15) \ 16
        End Function
    End Class

    ''' <summary>
    ''' The EPC memory of a tag: its PC word and the EPC words that follow it.
    ''' </summary>
    Public Class EPCMemory
        Protected mProtocolControl As UShort
        Protected mEPCWords As UShort() = New UShort() {}

        Protected Sub New()
        End Sub

        Public Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
            mProtocolControl = Gen2PC
            mEPCWords = If(EPCData Is Nothing, New UShort() {}, CType(EPCData.Clone(), UShort()))
        End Sub

        ''' <summary>
        ''' Orders by PC word, then word by word, then the shorter first; Nothing sorts first.
        ''' </summary>
        Public Shared Function Compare(ByVal v1 As EPCMemory, ByVal v2 As EPCMemory) As Integer
            If v1 Is Nothing OrElse v2 Is Nothing Then
                Return If(v1 Is Nothing, 0, 1) - If(v2 Is Nothing, 0, 1)
            End If
            Dim Result As Integer = v1.mProtocolControl.CompareTo(v2.mProtocolControl)
            Dim i As Integer = 0
            Do While Result = 0 AndAlso i < Math.Min(v1.mEPCWords.Length, v2.mEPCWords.Length)
                Result = v1.mEPCWords(i).CompareTo(v2.mEPCWords(i))
                i += 1
            Loop
            If Result = 0 Then
                Result = v1.mEPCWords.Length.CompareTo(v2.mEPCWords.Length)
            End If
            Return Math.Sign(Result)
        End Function
    End Class

    Public Class EPCEncoding
        Inherits EPCMemory

        Protected Sub New()
        End Sub

        Public Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
            MyBase.New(Gen2PC, EPCData)
        End Sub

        Public ReadOnly Property ProtocolControl As UShort
            Get
                Return mProtocolControl
            End Get
        End Property

        Public Function GetEPCData() As UShort()
            Return CType(mEPCWords.Clone(), UShort())
        End Function

        ''' <summary>
        ''' The PC word then the EPC words, four upper-case hex digits a word.
        ''' </summary>
        Public Function GetHexStringFull() As String
            Return mProtocolControl.ToString("X4") & String.Concat(mEPCWords.Select(Function(w) w.ToString("X4")))
        End Function

        Public Overrides Function ToString() As String
            Return GetHexStringFull()
        End Function
    End Class

    ''' <summary>
    ''' A tag whose PC toggle bit marks it as non-EPC (ISO, with an AFI).
    ''' </summary>
    Public MustInherit Class NonEPCTag
        Inherits EPCEncoding

        Protected Sub New()
        End Sub
    End Class

    Public MustInherit Class NonEPCTagSubFactory
        Protected Sub New()
        End Sub

        Public MustOverride Function IsValidAFI(ByVal AFI As Byte) As Boolean
        Public MustOverride Function IsValidTagEncoding(ByVal Uri As String) As Boolean
        Public MustOverride Function Create(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
        Public MustOverride Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
        Public MustOverride Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
    End Class

    Public Class NonEPCTagFactory
        Private Shared mSubFactories As New List(Of NonEPCTagSubFactory)

        Public Shared Sub Register(ByVal SubFactory As NonEPCTagSubFactory)
            SyncLock mSubFactories
                If SubFactory IsNot Nothing AndAlso Not mSubFactories.Contains(SubFactory) Then
                    mSubFactories.Add(SubFactory)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' The first registered sub-factory that takes the AFI, or Nothing.
        ''' </summary>
        Friend Shared Function FindSubFactory(ByVal AFI As Byte) As NonEPCTagSubFactory
            SyncLock mSubFactories
                Return mSubFactories.FirstOrDefault(Function(f) f.IsValidAFI(AFI))
            End SyncLock
        End Function
    End Class

    Public Class EPCEncodingFactory
        Private Const RawUriPrefix As String = "urn:epc:raw:"

        ''' <summary>
        ''' A PC with the non-EPC toggle goes to the registered sub-factory that takes its AFI;
        ''' Refused is set when that sub-factory gives Nothing or fails. Any other tag is a plain EPCEncoding.
        ''' </summary>
        Private Shared Function Decode(ByVal Gen2PC As UShort, ByVal EPCData() As UShort, ByRef Refused As Boolean) As EPCEncoding
            Refused = False
            If Functions.GetNSIToggleBitFromPC(Gen2PC) Then
                Dim SubFactory As NonEPCTagSubFactory = NonEPCTagFactory.FindSubFactory(Functions.GetAFIFromPC(Gen2PC))
                If SubFactory IsNot Nothing Then
                    Dim Tag As NonEPCTag = Nothing
                    Try
                        Tag = SubFactory.Create(Gen2PC, EPCData)
                    Catch ex As Exception
                        Tag = Nothing
                    End Try
                    Refused = Tag Is Nothing
                    Return Tag
                End If
            End If
            Return New EPCEncoding(Gen2PC, EPCData)
        End Function

        ''' <summary>
        ''' A tag as read: one its sub-factory refuses is kept as a plain EPCEncoding.
        ''' </summary>
        Public Shared Function Create(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As EPCEncoding
            Dim Refused As Boolean
            Dim Encoding As EPCEncoding = Decode(Gen2PC, EPCData, Refused)
            Return If(Refused, New EPCEncoding(Gen2PC, EPCData), Encoding)
        End Function

        ''' <summary>
        ''' Hex is the PC word then the EPC words, four hex digits a word.
        ''' </summary>
        Public Shared Function TryParseHex(ByVal Hex As String, ByRef Encoding As EPCEncoding) As Boolean
            Encoding = Nothing
            Dim Words() As UShort = HexToWords(Hex)
            If Words Is Nothing OrElse Words.Length = 0 Then
                Return False
            End If
            Dim Refused As Boolean
            Encoding = Decode(Words(0), Words.Skip(1).ToArray(), Refused)
            If Refused Then Encoding = Nothing
            Return Encoding IsNot Nothing
        End Function

        ''' <summary>
        ''' Raw URI forms (the PC is rebuilt from the length in bits):
        '''   urn:epc:raw:Bits.xHex          an EPC tag (toggle 0)
        '''   urn:epc:raw:Bits.xAFI.xHex     a non-EPC tag (toggle 1) with its AFI in hex
        ''' Hex holds the EPC bits, padded with zero bits on the right to whole words.
        ''' </summary>
        Public Shared Function TryParseRawUri(ByVal Uri As String, ByRef Encoding As EPCEncoding) As Boolean
            Encoding = Nothing
            Dim M As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(If(Uri, ""),
                "^(?i)urn:epc:raw:(?-i)([1-9][0-9]{0,2})\.(?:x([0-9A-Fa-f]{1,2})\.)?x([0-9A-Fa-f]*)$")
            If Not M.Success Then
                Return False
            End If
            Dim NumBits As Integer = CInt(M.Groups(1).Value)
            Dim NumWords As Integer = Functions.WordsForNumBits(NumBits)
            Dim PayloadHex As String = M.Groups(3).Value
            If NumWords > &H1F OrElse PayloadHex.Length <> (NumBits + 3) \ 4 Then
                Return False
            End If
            Dim Toggle As Boolean = M.Groups(2).Success
            Dim AFI As Byte = If(Toggle, Convert.ToByte(M.Groups(2).Value, 16), CByte(0))
            Dim Gen2PC As UShort = Functions.EncodeProtocolControl(NumWords, Toggle, AFI)
            Return TryParseHex(Gen2PC.ToString("X4") & PayloadHex.PadRight(NumWords * 4, "0"c), Encoding)
        End Function

        ''' <summary>
        ''' Nothing unless Hex is whole words of hex digits.
        ''' </summary>
        Friend Shared Function HexToWords(ByVal Hex As String) As UShort()
            If Hex Is Nothing OrElse Hex.Length Mod 4 <> 0 OrElse
                Not Text.RegularExpressions.Regex.IsMatch(Hex, "^[0-9A-Fa-f]*$") Then
                Return Nothing
            End If
            Dim Words(Hex.Length \ 4 - 1) As UShort
            For i As Integer = 0 To Words.Length - 1
                Words(i) = Convert.ToUInt16(Hex.Substring(i * 4, 4), 16)
            Next
            Return Words
        End Function
    End Class

    Public Class EPCUriInvalidException
        Inherits Exception

        Public ReadOnly Property Scheme As String
        Public ReadOnly Property Uri As String

        Public Sub New(ByVal Scheme As String, ByVal Uri As String)
            MyBase.New(String.Format("""{1}"" is not a valid {0} URI.", Scheme, Uri))
            Me.Scheme = Scheme
            Me.Uri = Uri
        End Sub
    End Class

    Public Class EPCFieldOutOfRangeException
        Inherits Exception

        Public ReadOnly Property Scheme As String
        Public ReadOnly Property FieldName As String
        Public ReadOnly Property Value As Object
        Public ReadOnly Property Min As Object
        Public ReadOnly Property Max As Object

        Public Sub New(ByVal Scheme As String, ByVal FieldName As String, ByVal Value As Object, ByVal Min As Object, ByVal Max As Object)
            MyBase.New(String.Format("{0} field ""{1}"": value {2} is outside {3}..{4}.", Scheme, FieldName, Value, Min, Max))
            Me.Scheme = Scheme
            Me.FieldName = FieldName
            Me.Value = Value
            Me.Min = Min
            Me.Max = Max
        End Sub
    End Class

End Namespace
