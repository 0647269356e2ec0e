Imports MELLELIO.CabineTrack.TagStructure
Imports RenleTro.RFID.EPCglobal.TDS
Imports Xunit

Public Class TagStructureTests

    ' IdType 2 sits in bits 36..30 and UnitId 15 in bits 29..0 of the eight EPC words.
    Private Const Urn As String = "urn:mellelio:tag:zenvilix-128:"
    ''' <summary>
    ''' The URI fields read filter.IdType.UnitId; here they are filter 0 (SingleItem), IdType 2 and
    ''' UnitId 15, as the first test asserts.
    ''' </summary>
    Private Const Uri As String = Urn & "0.002.0000000015"
    ''' <summary>
    ''' Worked value: 0x8000000F = 2 &lt;&lt; 30 Or 15. PC 0x4108 announces 0x4108 &gt;&gt; 11 = 8
    ''' EPC words, which is the 32 hex digits after it.
    ''' </summary>
    Private Const Hex As String = "4108" & "000000000000000000000000" & "8000000F"

    ''' <summary>
    ''' xUnit runs the constructor before each test, so the factory is registered before any
    ''' EPCEncodingFactory call is expected to return a Zenvilix128.
    ''' </summary>
    Public Sub New()
        Zenvilix128Factory.Register()
    End Sub

    ''' <summary>
    ''' Turns each four hex digits into one UShort, taking HexText.Length \ 4 words. The 36-digit
    ''' Hex gives 9 words with the PC first; trailing digits short of a whole word are dropped.
    ''' </summary>
    Private Shared Function Words(ByVal HexText As String) As UShort()
        Return Enumerable.Range(0, HexText.Length \ 4).Select(Function(i) Convert.ToUInt16(HexText.Substring(i * 4, 4), 16)).ToArray()
    End Function

    <Fact>
    Public Sub ParsesTagUriToItsHex()
        Dim Tag As Zenvilix128 = Zenvilix128.ParseTagEncodingURI(Uri)
        Assert.Equal(2S, Tag.IdType)
        Assert.Equal(15, Tag.UnitId)
        Assert.Equal(Zenvilix128.FilterValues.SingleItem, Tag.FilterValue)
        Assert.Equal(Hex, Tag.GetHexStringFull())
        Assert.Equal("2.15", Tag.GetEncodingString())
        ' The UnitId field may carry leading zeros, and IdType 127 is accepted.
        Assert.Equal(123456789, Zenvilix128.ParseTagEncodingURI(Urn & "1.127.0123456789").UnitId)
    End Sub

    <Fact>
    Public Sub DecodesFromHex()
        ' Lowercase hex decodes to the same tag.
        Dim Tag As Zenvilix128 = Zenvilix128.TryConvertTagHexToZenvilix128(Hex.ToLower())
        Assert.Equal(2S, Tag.IdType)
        Assert.Equal(15, Tag.UnitId)
        Assert.True(Tag.Equals(Zenvilix128.ParseTagEncodingURI(Uri)))
        ' A bare body gets the PC; a 96-bit EPC tag with its PC is not a Zenvilix-128 tag.
        Assert.Equal(Tag, Zenvilix128.TryConvertTagHexToZenvilix128(Hex.Substring(4)))
        ' PC 0x3000 with six words is a 96-bit EPC, not the eight words this type needs, so the
        ' result is Nothing.
        Assert.Null(Zenvilix128.TryConvertTagHexToZenvilix128("3000E2000017221101441890ABCD"))
    End Sub

    <Fact>
    Public Sub DecodesFromPCAndWords()
        Dim Expected As Zenvilix128 = Zenvilix128.ParseTagEncodingURI(Uri)
        Assert.Equal(Expected, Zenvilix128.TryConvertTagDataToZenvilix128(Words(Hex)))
        Assert.Equal(Expected, Zenvilix128.TryConvertTagDataToZenvilix128(&H4108US, Words(Hex.Substring(4))))
        ' Take(8) leaves the PC and seven words, one short of what PC 0x4108 announces, so the
        ' result is Nothing.
        Assert.Null(Zenvilix128.TryConvertTagDataToZenvilix128(Words(Hex).Take(8).ToArray()))
    End Sub

    <Fact>
    Public Sub DecodesFromRawUri()
        ' The raw URI carries the AFI as x08, the low byte of PC 0x4108, ahead of the eight-word
        ' body.
        Dim Tag As Zenvilix128 = Zenvilix128.TryConvertRawURItoZenvilix128("urn:epc:raw:128.x08.x" & Hex.Substring(4))
        Assert.Equal(Zenvilix128.ParseTagEncodingURI(Uri), Tag)
        ' Without an AFI the raw URI is a plain EPC tag.
        Assert.Null(Zenvilix128.TryConvertRawURItoZenvilix128("urn:epc:raw:128.x" & Hex.Substring(4)))
    End Sub

    <Fact>
    Public Sub TryParseRefusesOtherSchemes()
        Dim Tag As Zenvilix128 = Nothing
        Assert.True(Zenvilix128.TryParseTagEncodingURI(Uri, Tag))
        Assert.False(Zenvilix128.TryParseTagEncodingURI("urn:epc:id:sgtin:0614141.812345.6789", Tag))
        ' A failed TryParse resets Tag to Nothing even though the previous call had filled it.
        Assert.Null(Tag)
        ' Unlike TryParse, Parse throws on a scheme it does not own.
        Assert.Throws(Of EPCUriInvalidException)(Function() Zenvilix128.ParseTagEncodingURI("urn:epc:tag:grai:0.1.2"))
    End Sub

    <Fact>
    Public Sub FactoryCreatesRegisteredTags()
        Dim Encoding As EPCEncoding = Nothing
        Assert.True(EPCEncodingFactory.TryParseHex(Hex, Encoding))
        Assert.IsType(Of Zenvilix128)(Encoding)
        Assert.IsType(Of Zenvilix128)(Zenvilix128Factory.Instance.Create(&H4108US, Words(Hex.Substring(4))))
        Assert.True(Zenvilix128Factory.Instance.IsValidTagEncoding(Uri))
        ' A tag the sub-factory refuses (Unit Id 0) stays a plain tag as read, but does not parse.
        Dim Refused As String = Hex.Substring(0, 32) & "0000"
        ' Refused swaps the last word 000F for 0000, so the final 32 bits read 0x80000000: still
        ' IdType 2, but UnitId 0. Create falls back to a plain encoding that keeps the hex as
        ' read.
        Dim Plain As EPCEncoding = EPCEncodingFactory.Create(&H4108US, Words(Refused.Substring(4)))
        Assert.IsNotType(Of Zenvilix128)(Plain)
        Assert.Equal(Refused, Plain.GetHexStringFull())
        ' TryParseHex fails and also sets Encoding to Nothing, despite its earlier success.
        Assert.False(EPCEncodingFactory.TryParseHex(Refused, Encoding))
        Assert.Null(Encoding)
    End Sub

    <Theory>
    <InlineData(0, 15)>
    <InlineData(128, 15)>
    <InlineData(2, 0)>
    <InlineData(2, &H40000000)>
    Public Sub FieldsOutOfRangeRaise(ByVal IdType As Integer, ByVal UnitId As Integer)
        ' The cases are IdType 0 or 128, where 127 passes in the parse test, and UnitId 0 or
        ' 0x40000000. That last value is 2^30 and no longer fits 30 bits. The lambda sets UnitId
        ' first, so each case throws from the setter of the field it breaks.
        Dim Tag As Zenvilix128 = Zenvilix128.ParseTagEncodingURI(Uri)
        Assert.Throws(Of EPCFieldOutOfRangeException)(Sub()
                                                          Tag.UnitId = UnitId
                                                          Tag.IdType = CShort(IdType)
                                                      End Sub)
        Assert.Throws(Of EPCFieldOutOfRangeException)(Function() New Zenvilix128(IdType, UnitId))
    End Sub

    <Theory>
    <InlineData(Zenvilix128.FilterValues.Grouping, &H4109)>
    <InlineData(Zenvilix128.FilterValues.Pallet, &H410A)>
    Public Sub FilterValueSetsPCWord(ByVal Value As Zenvilix128.FilterValues, ByVal PC As Integer)
        ' The filter value rides in the PC's low byte: SingleItem leaves 0x4108, Grouping gives
        ' 0x4109 and Pallet gives 0x410A. A value of 8 throws.
        Dim Tag As Zenvilix128 = Zenvilix128.ParseTagEncodingURI(Uri)
        Tag.FilterValue = Value
        Assert.Equal(CUShort(PC), Tag.ProtocolControl)
        Assert.Equal(Value, Zenvilix128.TryConvertTagHexToZenvilix128(Tag.GetHexStringFull()).FilterValue)
        Assert.Throws(Of EPCFieldOutOfRangeException)(Sub() Tag.FilterValue = CType(8, Zenvilix128.FilterValues))
    End Sub

    ''' <summary>
    ''' The PC's top five bits give the EPC word count, so 0x4108 &gt;&gt; 11 = 8 and 0x3908
    ''' &gt;&gt; 11 = 7.
    ''' </summary>
    <Theory>
    <InlineData("410800000000000000000000000080000000")>
    <InlineData("41080000000000000000000000000000000F")>
    <InlineData("41080000000000000000000000008000000F0")>
    <InlineData("39080000000000000000000000008000000F")>
    <InlineData("41080000000000000000000000000000008000000F")>
    Public Sub InvalidOrMisSizedTagsAreRefused(ByVal TagHex As String)
        ' Unit Id 0, Id Type 0, half a word, a PC of seven words, nine words for a PC of eight.
        Assert.Null(Zenvilix128.TryConvertTagHexToZenvilix128(TagHex))
    End Sub

    <Theory>
    <InlineData(&H7, False)>
    <InlineData(&H8, True)>
    <InlineData(&HA, True)>
    <InlineData(&HB, False)>
    Public Sub FactoryChecksAFI(ByVal AFI As Byte, ByVal Valid As Boolean)
        ' 0x08 and 0x0A pass while 0x07 and 0x0B fail. The AFI is the PC's low byte, which the
        ' filter value raises from 0x08.
        Assert.Equal(Valid, Zenvilix128Factory.Instance.IsValidAFI(AFI))
    End Sub

    <Fact>
    Public Sub AnAFIOutsideZenvilixGivesNothing()
        ' 0x410B carries AFI 0x0B, which the factory refuses, so the result is Nothing even though
        ' the body is valid.
        Assert.Null(Zenvilix128.TryConvertTagHexToZenvilix128("410B" & Hex.Substring(4)))
    End Sub

    <Fact>
    Public Sub ComparesByPCThenWords()
        Dim Tag As Zenvilix128 = Zenvilix128.ParseTagEncodingURI(Uri)
        ' UnitId 15 sorts below 16 in the last word. IdType 2 with UnitId 15 still sorts above
        ' IdType 1 with UnitId 99, because IdType sits in the bits above UnitId's 30.
        Assert.True(Tag.CompareTo(Zenvilix128.ParseTagEncodingURI(Urn & "0.002.0000000016")) < 0)
        Assert.True(Tag.CompareTo(Zenvilix128.ParseTagEncodingURI(Urn & "0.001.0000000099")) > 0)
        ' Any object that is not a tag compares lower than a tag.
        Assert.True(Tag.CompareTo(CObj("not a tag")) > 0)
        Assert.False(Tag.Equals(Zenvilix128.ParseTagEncodingURI(Urn & "0.003.0000000015")))
        ' The tag from the URI and the tag decoded from its hex compare as 0.
        Assert.Equal(0, Tag.CompareTo(Zenvilix128.TryConvertTagHexToZenvilix128(Hex)))
    End Sub

End Class
