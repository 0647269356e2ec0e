Imports System.Numerics
Imports RenleTro.RFID.EPCglobal.TDS

Namespace MelleLio

    ''' <summary>
    ''' Base of the MelleLio non-EPC tags: the PC word and NumBits of EPC data, read and written as named bit fields.
    ''' Bit NumBits - 1 is the top bit of the first EPC word, bit 0 the lowest bit of the last.
    ''' </summary>
    Public MustInherit Class MelleLioTag

        Inherits NonEPCTag

        Protected Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' Must run before any field is read or written, because it fills mEPCWords; a derived
        ''' constructor passes its own bit count, so NumBits 128 wants exactly 8 words.
        ''' </summary>
        Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
            If EPCData Is Nothing Then
                Throw New ArgumentNullException("EPCData")
            End If
            ' Integer division drops any remainder: NumBits 130 also asks for 8 words, and
            ' CheckBits then refuses bits 128 and 129, since only 8 × 16 = 128 bits exist.
            If NumBits <= 0 OrElse EPCData.Length <> NumBits \ 16 Then
                Throw New ArgumentException(String.Format("{0} needs {1} EPC words, not {2}.", _EncodingScheme, NumBits \ 16, EPCData.Length), "EPCData")
            End If
            mProtocolControl = Gen2PC
            ' The words are cloned, so later changes to the caller's array do not reach the tag,
            ' and the field setters never touch the caller's array.
            mEPCWords = CType(EPCData.Clone(), UShort())
        End Sub

        Protected MustOverride ReadOnly Property _EncodingScheme As String
        Protected MustOverride ReadOnly Property _UriTagType As String

        Public MustOverride Function GetEncodingString() As String

        Public ReadOnly Property AFI As Byte
            Get
                Return Functions.GetAFIFromPC(mProtocolControl)
            End Get
        End Property

        ''' <summary>
        ''' The field's value; raises EPCFieldOutOfRangeException when it lies outside Min..Max.
        ''' </summary>
        Protected Function GetEPCField(ByVal Name As String, ByVal HighBit As Integer, ByVal LowBit As Integer, ByVal Min As Long, ByVal Max As Long) As Long
            ' The value stays a BigInteger until after the range check, so an out-of-range field
            ' raises EPCFieldOutOfRangeException rather than an overflow in CLng.
            Dim Value As BigInteger = ReadBits(HighBit, LowBit)
            If Value < Min OrElse Value > Max Then
                Throw New EPCFieldOutOfRangeException(_EncodingScheme, Name, Value, Min, Max)
            End If
            Return CLng(Value)
        End Function

        Protected Function GetEPCField(ByVal Name As String, ByVal HighBit As Integer, ByVal LowBit As Integer) As Long
            ' Without bounds, a field of 64 bits or more whose value exceeds Long.MaxValue makes
            ' CLng raise OverflowException.
            Return CLng(ReadBits(HighBit, LowBit))
        End Function

        Protected Sub SetEPCField(ByVal Name As String, ByVal HighBit As Integer, ByVal LowBit As Integer, ByVal Min As Long, ByVal Max As Long, ByVal Value As Long)
            ' The caller's Min..Max is checked here, and the overload below then checks the bit
            ' width, so both limits hold.
            If Value < Min OrElse Value > Max Then
                Throw New EPCFieldOutOfRangeException(_EncodingScheme, Name, Value, Min, Max)
            End If
            SetEPCField(Name, HighBit, LowBit, Value)
        End Sub

        ''' <summary>
        ''' Writes Value into bits HighBit..LowBit; raises EPCFieldOutOfRangeException when it does not fit the width.
        ''' </summary>
        Protected Sub SetEPCField(ByVal Name As String, ByVal HighBit As Integer, ByVal LowBit As Integer, ByVal Value As Long)
            CheckBits(HighBit, LowBit)
            ' The width is HighBit - LowBit + 1: bits 36..30 give 7 bits, so FieldMax = 2^7 - 1 =
            ' 127. A negative value is always refused, whatever Min allows.
            Dim FieldMax As BigInteger = BigInteger.Pow(2, HighBit - LowBit + 1) - 1
            If Value < 0 OrElse Value > FieldMax Then
                Throw New EPCFieldOutOfRangeException(_EncodingScheme, Name, Value, 0, FieldMax)
            End If
            Dim Rest As New BigInteger(Value)
            For Bit As Integer = LowBit To HighBit
                ' Bit numbers count back from the end of the array. With 8 words, bit 36 lies in
                ' word 8 - 1 - 2 = 5, at position 36 Mod 16 = 4, so the mask is &H10.
                Dim WordIndex As Integer = mEPCWords.Length - 1 - Bit \ 16
                Dim Mask As UShort = CUShort(1 << (Bit Mod 16))
                ' Bits are written lowest first: each pass takes Rest's low bit, then shifts Rest
                ' right. Bits outside HighBit..LowBit keep their old values.
                If Rest.IsEven Then
                    mEPCWords(WordIndex) = mEPCWords(WordIndex) And Not Mask
                Else
                    mEPCWords(WordIndex) = mEPCWords(WordIndex) Or Mask
                End If
                Rest >>= 1
            Next
        End Sub

        Private Function ReadBits(ByVal HighBit As Integer, ByVal LowBit As Integer) As BigInteger
            CheckBits(HighBit, LowBit)
            Dim Value As BigInteger = BigInteger.Zero
            ' Bits are read highest first, doubling the total at each step. Bits 3..0 of a last
            ' word &H00A5 are 0, 1, 0, 1, which gives 5.
            For Bit As Integer = HighBit To LowBit Step -1
                Dim Word As UShort = mEPCWords(mEPCWords.Length - 1 - Bit \ 16)
                Value = Value * 2 + ((Word >> (Bit Mod 16)) And 1)
            Next
            Return Value
        End Function

        Private Sub CheckBits(ByVal HighBit As Integer, ByVal LowBit As Integer)
            ' Rejects a negative LowBit, a reversed range and any bit past the last word; with 8
            ' words, a HighBit of 128 fails.
            If LowBit < 0 OrElse HighBit < LowBit OrElse HighBit >= mEPCWords.Length * 16 Then
                Throw New ArgumentOutOfRangeException("HighBit", String.Format("Bits {0}..{1} are not within the {2} EPC bits.", HighBit, LowBit, mEPCWords.Length * 16))
            End If
        End Sub

    End Class

End Namespace
