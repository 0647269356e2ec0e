Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Logger
Imports MELLELIO.CabineTrack.TagStructure.MelleLio
Imports RenleTro.Utility

Partial Public Class Zenvilix128

    Inherits MelleLioTag

    Implements IComparable(Of Zenvilix128)
    Implements IEquatable(Of Zenvilix128)

    Enum FilterValues As Byte
        SingleItem = &H0
        Grouping = &H1
        Pallet = &H2
        _Reserved_3 = &H3
        _Reserved_4 = &H4
        _Reserved_5 = &H5
        _Reserved_6 = &H6
        _Reserved_7 = &H7
    End Enum

    Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
        MyBase.New

        Dim AFI As Byte = Functions.GetAFIFromPC(Gen2PC)
        Select Case AFI
            Case &H7, &H8, &H9, &HA
                ' OK, need to have a AFI as &H8 for single item, &H9 for grouping, &HA for pallet
            Case Else
                ' This shouldn't happen because the factory should be checking the AFI, but check here as well
                Throw New ArgumentException(String.Format("AFI {1} is not a valid value for a zenvilix-128 tag.", Gen2PC, AFI), "Gen2PC")
        End Select

        ' The fixed 128-bit size is passed here rather than a length read from the PC.
        InitMelleLioTag(NumBits, Gen2PC, EPCData)

    End Sub

    Public Const NumBits As Integer = 128      ' Number of bits
    Public Const EncodingScheme As String = "Zenvilix-128"
    Public Const UriTagType As String = "zenvilix-128"
    Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:zenvilix-128:"

    Protected Overrides ReadOnly Property _EncodingScheme As String
        Get
            Return EncodingScheme
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriTagType As String
        Get
            Return UriTagType
        End Get
    End Property

    ' Constants that define fields

    ' D0 - D1 are first byte of Gen2 PC for Gen2 standard
    ' D2 - D9 are 8 bits of RFU, Response bits (1 by, unit code/identity), Security bit (SR)
    '  Bit 15 assignment (Security bit).  0b = unsecured, 1b = secured
    '  Bits 14..13 have Optional command support: 00b = no support, 01b optional, 10b is mandatory
    '  See standard for AFI values.  Zenvilix uses AFI & H8 in single item mode.
    ' D10 - D15 are 22 bits of RFU and User Extension
    ' D16 - NumBits - 1 - Need to take ASCII

    Public Const MinChar As Byte = &H30         ' 48 decimal, & H30, Character 0
    Public Const MaxChar As Byte = &H7A         ' 122 decimal, & H7A, Character z

    Private Const cR As String = "(52)"
    Private Const cS As String = "(09)" ' Used for Sort = 1 (grouping) as well

    Private Const cIdType As String = "(?:[1][2][0-7]|[1][0-1][0-9]|[1-9][0-9]|[0][0][1-9])" ' 12 - 199, 10 - 129

    Private Const cFilterValue = "[0-3]"

    Private Const cUnitId = "[0-9]{10}"

    ' Regex Pattern Strings.  Access to determine identity via URI or other strings

    Public Const UriRegexPatternTagBody As String = cFilterValue & "\." & cIdType & "\." & cUnitId
    Public Const UriRegexPatternTag As String = "^(?i)" & UriRegexPatternPrefix & "(?-i)" & UriRegexPatternTagBody & "$"
    Public Const UriRegexPatternTagShort As String = "^(?i)" & UriTagType & ":(?-i)" & UriRegexPatternTagBody & "$"

    Public Const MinFilterValue As Byte = &H0
    Public Const MaxFilterValue As Byte = &H7
    Public Const MinIDType As Short = &H1
    Public Const MaxIDType As Short = &H7F
    Public Const MinUnitId As Integer = &H1
    Public Const MaxUnitId As Integer = &H3FFFFFFF

    Property FilterValue As FilterValues
        Get
            ' Checked on read as well as on write, so an AFI with high bits set raises instead
            ' of returning an undefined enum value.
            Dim Value As FilterValues = Zenvilix128.AFIToFilterValue(MyBase.AFI)
            ValidateFilterValue(Value)
            Return Value
        End Get
        Set(value As FilterValues)
            ValidateFilterValue(value)
            ' Replaces the entire PC word, not only its AFI bits. Length and toggle are
            ' rebuilt from NumBits at the same time.
            MyBase.mProtocolControl = Zenvilix128.FilterValueToGen2PC(value)
        End Set
    End Property

    Public Property Reserved As Integer
        Get
            ' Reserved covers bits 127..37, directly above Id Type (36..30) and Unit Id
            ' (29..0), so the three fields tile bits 127..0 with no gap.
            Return MyBase.GetEPCField("Reserved", 127, 37, 0, 0)
        End Get
        Set(value As Integer)
            MyBase.SetEPCField("Reserved", 127, 37, 0)
        End Set
    End Property

    Public Property IdType As Short
        Get
            ' Bits 36..30 are 7 bits wide, and MaxIDType &H7F is exactly the full width of
            ' that range.
            Return MyBase.GetEPCField("Id Type", 36, 30, MinIDType, MaxIDType)
        End Get
        Set(value As Short)
            MyBase.SetEPCField("Id Type", 36, 30, MinIDType, MaxIDType, value)
        End Set
    End Property

    Public Property UnitId As Integer
        Get
            ' Bits 29..0 are 30 bits wide, and MaxUnitId &H3FFFFFFF is exactly the full width
            ' of that range.
            Return MyBase.GetEPCField("Unit Id", 29, 0, MinUnitId, MaxUnitId)
        End Get
        Set(value As Integer)
            MyBase.SetEPCField("Unit Id", 29, 0, MinUnitId, MaxUnitId, value)
        End Set
    End Property


    Public Overrides Function GetEncodingString() As String
        Return String.Format("{0}.{1}", IdType, UnitId)
    End Function

    ''' <summary>
    ''' Compare this to another Zenvilix128 object to see which it should sort in front of
    ''' </summary>
    ''' <param name="obj">The object to compare to</param>
    ''' <returns>Sort order of vbLessThan, vbEqual, or vbGreaterThan for less than, equal to, or greater than</returns>
    Public Overloads Function CompareTo(obj As Object) As Integer
        ' TryCast yields Nothing for an argument that is not a MelleLioTag, and that Nothing
        ' is passed on to EPCMemory.Compare.
        Return Compare(Me, TryCast(obj, MelleLioTag))
    End Function

    ''' <summary>
    ''' Compare this to another object to see which it sorts in front of
    ''' </summary>
    ''' <param name="other">Another Zenvilix128 object to calculate sorting of</param>
    ''' <returns>Sort order of vbLessThan, vbEqual, or vbGreaterThan for less than, equal to, or greater than</returns>
    Public Overloads Function CompareTo(ByVal other As Zenvilix128) As Integer Implements System.IComparable(Of Zenvilix128).CompareTo
        Return Compare(Me, other)
    End Function

    ''' <summary>
    ''' Implementation of IEquatable(Of Zenvilix128) for this class to allow record comparison using EqualTo
    ''' </summary>
    ''' <param name="other">Other tag that might be the same as this one</param>
    ''' <returns>True if equal, false otherwise</returns>
    Public Overloads Function Equals(other As Zenvilix128) As Boolean Implements IEquatable(Of Zenvilix128).Equals
        ' Equality is defined through Compare, so Equals and CompareTo always agree.
        Return Compare(Me, other) = 0
    End Function

    ''' <summary>
    ''' Compares v1 as greater than, less than, or equal to v2.
    ''' </summary>
    ''' <param name="v1">First tag object</param>
    ''' <param name="v2">Second tag object</param>
    ''' <returns>Standard vbEqual, vbGreaterThan, or vbLessThan for greater than, less than, or equal operations</returns>
    Public Shared Shadows Function Compare(v1 As MelleLioTag, v2 As MelleLioTag) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function

    ''' <summary>
    ''' Validates that the current tag object is valid.
    ''' </summary>
    ''' <returns>True if tag object is valid.</returns>
    Public Overloads Function IsValid() As Boolean
        Dim Valid As Boolean = IsIdTypeValid(MyBase.GetEPCField("Id Type", 36, 30, MinIDType, MaxIDType))
        If Valid Then
            Valid = IsUnitIdValid(MyBase.GetEPCField("Unit Id", 29, 0))
        End If
        Return Valid
    End Function

    Public Shared Function TryConvertTagDataToZenvilix128(ByVal Data() As UShort) As Zenvilix128
        If Data Is Nothing Then
            Return Nothing
        End If

        ' Expects one PC word followed by eight EPC words.
        If Data.Length <> 9 Then
            ' Not the right length
            Return Nothing
        End If

        ' Break out the EPC Memory into the PC and the tag data
        Dim Gen2PC = Data(0)
        ' Drops the PC word. The eight words that follow must also pass the length check in the
        ' overload below.
        Dim TagData() As UShort = ArrayEx.GetSubset(Data, 1, 8)
        Return TryConvertTagDataToZenvilix128(Gen2PC, TagData)
    End Function

    Public Shared Function TryConvertTagDataToZenvilix128(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As Zenvilix128
        If EPCData Is Nothing Then
            Return Nothing
        End If

        If EPCData.Length <> 8 Then
            ' Not the right length
            Return Nothing
        End If

        ' TryCast gives Nothing when the hex decodes to some other registered tag type.
        Return TryCast(TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), Zenvilix128)
    End Function

    Public Shared Function TryConvertRawURItoZenvilix128(ByVal RawURI As String) As Zenvilix128
        If String.IsNullOrEmpty(RawURI) Then
            Return Nothing
        End If
        Return TryCast(TryConvertRawURIToEPCEncoding(RawURI), Zenvilix128)
    End Function

    Public Shared Function TryConvertTagHexToZenvilix128(ByVal HexString As String) As Zenvilix128
        If String.IsNullOrEmpty(HexString) Then
            Return Nothing
        End If
        ' A bare body of exactly 32 hex digits (8 words) gets the SingleItem PC word prepended.
        ' Any other length reaches the parser unchanged.
        If Regex.IsMatch(HexString, "^[0-9a-fA-F]{32}$") Then
            HexString = FilterValueToGen2PC(FilterValues.SingleItem).ToString("X4") & HexString
        End If
        AppLogger.LogMsg(LogLevel.Verbose, "Parsing tag hex: " & HexString)
        Dim EpcEncoding As RenleTro.RFID.EPCglobal.TDS.EPCEncoding = TryConvertTagHexToEPCEncoding(HexString)
        If EpcEncoding IsNot Nothing Then
            AppLogger.LogMsgUncond(LogLevel.Verbose, "TryConvertTagHexToEPCEncoding: " & EpcEncoding.ProtocolControl.ToString)
            AppLogger.LogMsgUncond(LogLevel.Verbose, "TryConvertTagHexToEPCEncoding: " & EpcEncoding.GetEPCData.ToString)
        End If
        Return TryCast(EpcEncoding, Zenvilix128)
    End Function

    Public Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As EPCEncoding
        Try
            ' Four hex digits for the PC, then four per data word with no separator. One PC
            ' plus eight words gives 36 digits.
            Dim DataHex As String = Gen2PC.ToString("X4") & ArrayEx.AsString(EPCData, "X4", "")
            Dim Encoding As EPCEncoding = Nothing
            ' The Boolean result is not checked. Callers see whatever Encoding holds
            ' afterwards, and any exception becomes Nothing.
            EPCEncodingFactory.TryParseHex(DataHex, Encoding)
            Return Encoding
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
        Try
            Dim Encoding As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(TagHex, Encoding)
            Return Encoding
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
        Try
            Dim Encoding As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseRawUri(RawURI, Encoding)
            Return Encoding
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As Zenvilix128

        ' Widens the short "zenvilix-128:" form to the full URN. This match is case sensitive,
        ' unlike the (?i) prefix in UriRegexPatternTag.
        If Regex.IsMatch(Uri, "^zenvilix-128:") Then
            ' Replace the short prefix with the URN prefix
            Uri = Regex.Replace(Uri, "^zenvilix-128:", UriRegexPatternPrefix)
        End If
        If Regex.Match(Uri, UriRegexPatternTag).Success Then
            ' Splitting the full URN on ":" gives "urn", "mellelio", "tag", "zenvilix-128" and
            ' the body, so index 4 is the body.
            Dim URIParts() As String = Uri.Split(":"c)
            ' For example, the body "0.002.0000000015" gives the parts "0", "002" and
            ' "0000000015": Id Type 2 and Unit Id 15.
            Dim BodyParts() As String = URIParts(4).Split("."c)
            Dim IdType As UShort = CUShort(BodyParts(1))
            Dim UnitId As UInteger = CUInt(BodyParts(2))
            Return New Zenvilix128(CInt(IdType), CInt(UnitId))
        Else
            Throw New EPCUriInvalidException(EncodingScheme, Uri)
        End If
    End Function

    Public Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As Zenvilix128) As Boolean
        Try
            Tag = ParseTagEncodingURI(Str)
            Return True
        Catch
            Tag = Nothing
            Return False
        End Try
    End Function

    Public Shared Function FilterValueToAFI(ByVal FilterValue As FilterValues) As Byte
        ' Inverse of AFIToFilterValue for 0..7. Pallet (2) gives &H8 Or 2 = &HA, and every
        ' filter value lands in &H8..&HF.
        Return &H8 Or CByte(FilterValue)
    End Function

    Public Shared Function AFIToFilterValue(ByVal AFI As Byte) As FilterValues
        ' Only bit &H8 is cleared, so &H8 gives SingleItem (0), &H9 gives Grouping (1) and &HA
        ' gives Pallet (2). Higher bits pass through, so &H18 gives &H10, which lies outside
        ' FilterValues.
        Return CType(AFI And (Not &H8), FilterValues)
    End Function

    Public Shared Function FilterValueToGen2PC(ByVal FilterValue As FilterValues) As UShort
        ' Builds the whole PC from NumBits, the toggle and the AFI. The toggle must be True
        ' because IsValidGen2PC rejects a PC without it.
        Return Functions.EncodeProtocolControl(Functions.WordsForNumBits(NumBits), True, Zenvilix128.FilterValueToAFI(FilterValue))
    End Function

    Public Shared Function Gen2PCToFilterValue(ByVal Gen2PC As UShort) As FilterValues
        Return Zenvilix128.AFIToFilterValue(Functions.GetAFIFromPC(Gen2PC))
    End Function

    Protected Overloads Shared Sub ValidateFilterValue(ByVal FilterValue As FilterValues)
        If FilterValue < MinFilterValue Or FilterValue > MaxFilterValue Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, "Filter Value", FilterValue, MinFilterValue, MaxFilterValue)
        End If
    End Sub

    Protected Overloads Shared Function IsIdTypeValid(ByVal IdType As Short) As Boolean
        ' Must be nonzero and fit in 7 bits. For example, 5 passes, while &H80 fails because
        ' the mask drops it to 0.
        Return IdType <> 0 And IdType = (IdType And MaxIDType)
    End Function

    Protected Overloads Shared Function IsUnitIdValid(ByVal UnitId As Integer) As Boolean
        ' Same rule for 30 bits. &H40000000 fails, and a negative value fails because masking
        ' clears its sign bit.
        Return UnitId <> 0 And UnitId = (UnitId And MaxUnitId)
    End Function

    Public Shared Function IsValidGen2PC(ByVal Gen2PC As UShort) As Boolean
        ' The factory relies on these checks before constructing: the word count for 128 bits,
        ' the NSI toggle, and the AFI conversion. The AFI range itself is checked by the
        ' factory's IsValidAFI.
        If Functions.GetNumWordsFromPC(Gen2PC) <> Functions.WordsForNumBits(Zenvilix128.NumBits) Then
            Return False
        End If
        If Not Functions.GetNSIToggleBitFromPC(Gen2PC) Then
            Return False
        End If
        Dim AFI As Byte = Functions.GetAFIFromPC(Gen2PC)
        Try
            Zenvilix128.AFIToFilterValue(AFI)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

End Class

Public Class Zenvilix128Factory

    Inherits NonEPCTagSubFactory

    ''' <summary>
    ''' Created once when the type loads. Register hands this same object to NonEPCTagFactory,
    ''' so Instance and the registered factory are one object.
    ''' </summary>
    Protected Shared mInstance As New Zenvilix128Factory

    Public Shared ReadOnly Property Instance As Zenvilix128Factory
        Get
            Return Zenvilix128Factory.mInstance
        End Get
    End Property

    Public Shared Sub Register()
        NonEPCTagFactory.Register(mInstance)
    End Sub

    Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
        ' The factory accepts only SingleItem, Grouping and Pallet. The constructor's own
        ' check also lets &H7 through.
        Select Case AFI
            Case &H8, &H9, &HA
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
        Return Regex.IsMatch(Uri, Zenvilix128.UriRegexPatternTag)
    End Function

    Public Overrides Function Create(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
        ' -1 is passed as NumBits. The overload it calls never reads NumBits, and the tag
        ' always uses its fixed 128 bits.
        Return Create(-1, Gen2PC, EPCData)
    End Function

    Public Overrides Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
        ' A PC that fails the length or toggle check yields Nothing before the constructor
        ' runs.
        If Not Zenvilix128.IsValidGen2PC(Gen2PC) Then
            Return Nothing
        End If
        Dim Ret As New Zenvilix128(Gen2PC, EPCData)
        If Not Ret.IsValid Then
            ' Rejected!
            Ret = Nothing
        End If
        Return Ret
    End Function

    Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
        Return Zenvilix128.ParseTagEncodingURI(Uri)
    End Function

    ''' <summary>
    ''' Protected so that outside subclasses the only instance is the one held in mInstance.
    ''' </summary>
    Protected Sub New()
        MyBase.New()
    End Sub

End Class
