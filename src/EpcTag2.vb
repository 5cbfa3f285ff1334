' Models an EPC tag whose identity is held as a bit vector of a declared bit length, with a
' protocol-control word kept by the inherited base. Construction always goes through Initialize,
' which checks the bit length against the word count in the PC word and against the supplied
' words, then builds the private bit vector. Parse turns raw URI text into a tag, and ToString and
' BuildUrn turn a tag back into text. Derived types read and write their own fields through the
' protected GetField and SetField overloads, which address bits by offset and count in that same
' vector.
Imports System.Text.RegularExpressions

''' <summary>
''' CLSCompliant(False) is needed because UShort and ULong appear in the public and protected
''' signatures; the debugger shows the same text as ToString.
''' </summary>
<CLSCompliant(False)> _
<DebuggerDisplay("{ToString(),nq}")> _
Friend Class EpcTag2
    Inherits BitVector3

    ' <Fields>
#Region "Fields"

    ' <Constants>
#Region "Constants"

    Public Const UrnScheme As String = "urn"
    Public Const EpcScheme As String = "epc"
    Public Const EpcUrnPrefix As String = UrnScheme & ":" & EpcScheme & ":"

    ' Raw
    Public Const RawScheme As String = "raw"
    Public Const RawUrnPrefix As String = EpcUrnPrefix & RawScheme & ":"

    ''' <summary>
    ''' Matches a decimal bit length from 1 to 496 with no leading zero; the five alternatives cover
    ''' 1-9, 10-99, 100-399, 400-489 and 490-496.
    ''' </summary>
    Public Const PartitionPattern As String = "([1-9]|[1-9][0-9]|[1-3][0-9][0-9]|4[0-8][0-9]|49[0-6])"
    Public Const HexFilterPattern As String = "x[0-9A-Fa-f]{2}"
    ''' <summary>
    ''' Allows 1 to 124 hex digits, and 124 digits times 4 bits gives 496, the top of the partition
    ''' range.
    ''' </summary>
    Public Const HexValuePattern As String = "x[0-9A-Fa-f]{1,124}"

    Public Const CompanyPrefixPattern As String = PartitionPattern & "\." & HexValuePattern
    ''' <summary>
    ''' The extended form puts a two-digit hex filter between the bit length and the value, as in
    ''' "96.x1F.xABCD".
    ''' </summary>
    Public Const ExtendedCompanyPrefixPattern As String = PartitionPattern & "\." & HexFilterPattern & "\." & HexValuePattern

    ''' <summary>
    ''' Each pattern is anchored with ^ and $, so extra text before or after the raw identity makes
    ''' the match fail.
    ''' </summary>
    Public Const RawUrnPattern As String = "^" & RawUrnPrefix & CompanyPrefixPattern & "$"
    Public Const RawExtendedUrnPattern As String = "^" & RawUrnPrefix & ExtendedCompanyPrefixPattern & "$"
    Public Const RawPattern As String = "^" & RawScheme & ":" & CompanyPrefixPattern & "$"
    Public Const RawExtendedPattern As String = "^" & RawScheme & ":" & ExtendedCompanyPrefixPattern & "$"

#End Region
    ' </ Constants >

    Private _bitVector As BitVector

#End Region
    ' </ Fields >

    ' <Constructors Region>
#Region "Constructors Region"

    ''' <summary>
    ''' Leaves the bit vector unset, so any member that reads it fails until Initialize has run.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Constructor. The bit length is taken from the length field of the
    ''' protocol-control word.
    ''' </summary>
    ''' <param name="pcWord"></param>
    ''' <param name="wordValues"></param>
    Protected Sub New(ByVal pcWord As UShort, ByVal wordValues() As UShort)

        ' The PC word gives a count of 16-bit words, so a PC length of 6 gives 96 bits here.
        Dim bitLength As Integer = TagBits.GetPcLength(pcWord) * 16
        Me.Initialize(bitLength, pcWord, wordValues)

    End Sub

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="bitLength">NOTE that this should always be specified in bits.</param>
    ''' <param name="pcWord"></param>
    ''' <param name="wordValues"></param>
    Protected Sub New(ByVal bitLength As Integer, ByVal pcWord As UShort, ByVal wordValues() As UShort)

        Me.Initialize(bitLength, pcWord, wordValues)

    End Sub

#End Region
    ' </ Constructors Region >

    ' <Properties Region>
#Region "Properties"

    ''' <summary>
    ''' Returns the bit length given to the bit vector in Initialize, not a value read from the tag
    ''' bits.
    ''' </summary>
    Public ReadOnly Property Partition() As Integer
        Get
            Return _bitVector.Length
        End Get
    End Property

    ''' <summary>
    ''' Provides the encoding scheme identifier.
    ''' </summary>
    Public ReadOnly Property Scheme() As String
        Get
            Return Me.SchemeName
        End Get
    End Property

    ''' <summary>
    ''' The base type has no prefix or scheme name; derived types override these members to supply
    ''' them.
    ''' </summary>
    Public Overridable ReadOnly Property UriPrefix() As String
        Get
            Return Nothing
        End Get
    End Property

    Protected Overridable ReadOnly Property SchemeName() As String
        Get
            Return Nothing
        End Get
    End Property

#End Region
    ' </ Properties >

    ' <Methods Region>
#Region "Methods Region"

    Public Overrides Function ToBitString() As String
        Return _bitVector.ToBinaryString()
    End Function

    Public Overrides Function ToHexString() As String
        Return _bitVector.ToWordString()
    End Function

    Public Overrides Function ToDisplayString() As String

        Dim pcValue As UShort = Header
        ' Formats the PC header as a single value, then a separator, then the identity words.
        Return pcValue.ToString(StringResources.ReadString(2234)) & StringResources.ReadString(2903) & _bitVector.ToWordString()

    End Function

    ''' <summary>
    ''' Builds the fallback text form used by ToString when no derived body exists; a parity segment
    ''' is added only when the sign bit is clear.
    ''' </summary>
    Public Function BuildUrn() As String

        Dim body As String = ""

        If Not IsSignBitSet Then
            body = StringResources.ReadString(22990) & Parity.ToString(StringResources.ReadString(461)) & StringResources.ReadString(2903)
        End If

        body = body & StringResources.ReadString(22990) & _bitVector.ToWordString()
        ' Partition, the stored bit length, goes first, so the text shows the length along with
        ' the word values.
        Return StringResources.ReadString(22993) & Partition.ToString() & StringResources.ReadString(2903) & body

    End Function

#Region "Abstract / Virtual Definitions"

    Public Overridable Function GetTagPattern() As String
        Return Nothing
    End Function

    Public Overridable Function GetRawPattern() As String
        Return Nothing
    End Function

    Public Overridable Function GetBody() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the Uri representing the current instance.
    ''' </summary>
    Public Overridable Function GetFullBody() As String

        ' A derived type that returns Nothing from GetBody gets Nothing here too, which makes
        ' ToString fall back to BuildUrn.
        Dim body As String = Me.GetBody()
        If body Is Nothing Then Return Nothing
        Return Me.UriPrefix & body

    End Function

#End Region

    ''' <summary>
    ''' Provides a human-readable String representation of this instance.
    ''' </summary>
    Public Overrides Function ToString() As String

        ' In the base type GetBody always returns Nothing, so a plain EpcTag2 always prints
        ' through BuildUrn.
        Dim result As String = Me.GetFullBody()
        If result Is Nothing Then
            result = Me.BuildUrn()
        End If
        Return result

    End Function

#Region "Encoding Pattern Matching - Raw"

    ''' <summary>
    ''' Creates a tag from the supplied raw URI string.
    ''' </summary>
    ''' <param name="uri"></param>
    Public Shared Shadows Function Parse(ByVal uri As String) As EpcTag2

        ' The raw form without the URN prefix is given.
        If Regex.IsMatch(uri, StringResources.ReadString(23018)) OrElse Regex.IsMatch(uri, StringResources.ReadString(23182)) Then
            ' Input without the prefix is normalized first, so both branches below only ever see
            ' the prefixed form.
            uri = StringResources.ReadString(23380) & uri
        End If

        If Regex.IsMatch(uri, StringResources.ReadString(23397)) Then

            ' Split EPC general tag URI into components
            Dim uriParts As String() = uri.Split(":"c)
            ' The identity is the fourth colon-separated segment; for "a:b:c:96.xABCD" it is
            ' "96.xABCD", which splits on the dot into "96" and "xABCD".
            Dim rawIdentity As String = uriParts(3)
            Dim rawParts As String() = rawIdentity.Split("."c)

            Dim bitLength As Integer = Integer.Parse(rawParts(0))
            ' Substring(1) drops the leading "x" of the hex segment, so "xABCD" becomes "ABCD"
            ' before hex parsing.
            Dim bits As BitVector = BitVector.ParseHex(rawParts(1).Substring(1))
            ' The PC word length comes from the number of words the hex value fills, not from the
            ' decimal bit length, so Initialize rejects input where the two disagree.
            Dim pcWord As UShort = TagBits.BuildPcWord(bits.WordCount, EmbeddedData.ReadInt32(9596) <> 0, CByte(EmbeddedData.ReadInt32(9600)))
            Dim wordValues As UShort() = bits.GetWords()
            Return New EpcTag2(bitLength, pcWord, wordValues)

        End If

        If Regex.IsMatch(uri, StringResources.ReadString(23577)) Then

            ' Split EPC general tag URI into components
            Dim uriParts As String() = uri.Split(":"c)
            Dim rawIdentity As String = uriParts(3)
            Dim rawParts As String() = rawIdentity.Split("."c)

            Dim bitLength As Integer = Integer.Parse(rawParts(0))
            ' The filter must fit in one byte; Convert.ToByte throws for a hex value above FF.
            Dim filter As Byte = Convert.ToByte(rawParts(1).Substring(1), 16)
            Dim bits As BitVector = BitVector.ParseHex(rawParts(2).Substring(1))
            Dim pcWord As UShort = TagBits.BuildPcWord(bits.WordCount, EmbeddedData.ReadInt32(9656) <> 0, filter)
            Dim wordValues As UShort() = bits.GetWords()
            Return New EpcTag2(bitLength, pcWord, wordValues)

        End If

        ' Reached when neither pattern matches, including text that is well formed but not a raw
        ' identity.
        Throw New NamedResolverException(StringResources.ReadString(23791), uri)

    End Function

    ''' <summary>
    ''' Creates a tag from the supplied raw URI string.
    ''' </summary>
    ''' <param name="uri"></param>
    ''' <param name="result"></param>
    Public Shared Function TryParse(ByVal uri As String, ByRef result As EpcTag2) As Boolean

        ' Every exception is caught, including the ArgumentNullException that Regex.IsMatch raises
        ' for a null uri and the range and length errors from Initialize.
        Try

            result = Parse(uri)
            Return True

        Catch ex As Exception

            result = Nothing
            Return False

        End Try

    End Function

#End Region

    Protected Overloads Sub Initialize(ByVal bitLength As Integer, ByVal pcWord As UShort, ByVal wordValues() As UShort)

        Dim wordCount As Integer

        ' Or evaluates both sides, which is harmless here because both comparisons only read
        ' values.
        If bitLength < EmbeddedData.ReadInt32(9668) Or EmbeddedData.ReadInt32(9672) < bitLength Then
            Dim rangeMessage As String = String.Format(StringResources.ReadString(23798), StringResources.ReadString(23873), bitLength, EmbeddedData.ReadInt32(9692), EmbeddedData.ReadInt32(9700))
            Throw New ArgumentOutOfRangeException(StringResources.ReadString(23873), rangeMessage)
        End If

        ' The PC word is the single source of the word count; the next two checks tie the bit
        ' length and the supplied array to it.
        wordCount = TagBits.GetPcLength(pcWord)

        ' The word count derived from bitLength must equal the PC length, so a length that needs
        ' one word more or fewer than the PC states is rejected.
        If TagBits.CeilingDivide(bitLength) <> wordCount Then
            Dim lengthMessage As String = String.Format(StringResources.ReadString(23888), bitLength, pcWord)
            Throw New ArgumentException(lengthMessage, StringResources.ReadString(23873))
        End If

        ' A Nothing wordValues fails here with a NullReferenceException, before any state is
        ' changed.
        If wordCount <> wordValues.Length Then
            Dim wordsMessage As String = String.Format(StringResources.ReadString(24028), wordValues.Length, pcWord)
            Throw New ArgumentException(wordsMessage, StringResources.ReadString(5233))
        End If

        ' The base overload runs first, and only after it does the bit vector get built from the
        ' inherited Words, so reversing these two lines would build the vector from words that are
        ' not yet set.
        Me.Initialize(pcWord, wordValues)
        _bitVector = New BitVector(bitLength, Words, EmbeddedData.ReadInt32(9704) <> 0)

    End Sub

#Region "Protected Get / Set Methods"

    ''' <summary>
    ''' Called internally to get field values.
    ''' </summary>
    Protected Function GetField(ByVal fieldName As String, ByVal offset As Integer, ByVal bitCount As Integer) As ULong

        ' The field name is not used for reading; it only matters to the range-checking overloads,
        ' which put it in the exception.
        Dim value As ULong = _bitVector.ReadBits(offset, bitCount)
        Return value

    End Function

    ''' <summary>
    ''' Called internally to set field values.
    ''' </summary>
    Protected Sub SetField(ByVal fieldName As String, ByVal offset As Integer, ByVal bitCount As Integer, ByVal value As ULong)

        _bitVector.WriteBits(offset, bitCount, value)

    End Sub

    Protected Function GetField(ByVal fieldName As String, ByVal offset As Integer, ByVal bitCount As Integer, _
                ByVal minimum As ULong, ByVal maximum As ULong) As ULong

        ' Reads first and then checks, so an out-of-range value already in the bits raises
        ' OffsetResolverException instead of being returned.
        Dim value As ULong = Me.GetField(fieldName, offset, bitCount)
        Me.CheckRange(fieldName, value, minimum, maximum)
        Return value

    End Function

    Protected Sub SetField(ByVal fieldName As String, ByVal offset As Integer, ByVal bitCount As Integer, _
                ByVal minimum As ULong, ByVal maximum As ULong, ByVal value As ULong)

        ' Checks before writing, so a rejected value never changes the bit vector.
        Me.CheckRange(fieldName, value, minimum, maximum)
        Me.SetField(fieldName, offset, bitCount, value)

    End Sub

    Protected Function IsBitsValid(ByVal fieldName As String, ByVal offset As Integer, ByVal bitCount As Integer, _
                ByVal minimum As ULong, ByVal maximum As ULong) As Boolean

        Dim value As ULong = Me.GetField(fieldName, offset, bitCount)
        ' Returns True when the stored value lies within the inclusive bounds and never throws for
        ' a bad value.
        Return Me.IsOutOfRange(fieldName, value, minimum, maximum) = False

    End Function

    Protected Function IsOutOfRange(ByVal fieldName As String, ByVal value As ULong, ByVal minimum As ULong, ByVal maximum As ULong) As Boolean

        ' Both bounds are inclusive; with minimum 1 and maximum 7, values 0 and 8 are out of range
        ' and 1 and 7 are not.
        If value < minimum Or maximum < value Then
            Return True
        End If
        Return False

    End Function

    Protected Sub CheckRange(ByVal fieldName As String, ByVal value As ULong, ByVal minimum As ULong, ByVal maximum As ULong)

        If Me.IsOutOfRange(fieldName, value, minimum, maximum) Then
            ' The exception carries the scheme, the field name, the value and both bounds, so the
            ' caller can report exactly which field failed.
            Throw New OffsetResolverException(Me.Scheme, fieldName, value, minimum, maximum)
        End If

    End Sub

    Protected Function GetField(ByVal fieldName As String, ByVal offset As Integer, ByVal bitCount As Integer, _
                ByVal formatter As ValueFormatter) As String

        Dim value As ULong = Me.GetField(fieldName, offset, bitCount)
        Return formatter(value)

    End Function

    Protected Sub SetField(ByVal fieldName As String, ByVal offset As Integer, ByVal bitCount As Integer, _
                ByVal parser As ValueParser, ByVal text As String)

        Dim value As ULong = parser(text)
        Me.SetField(fieldName, offset, bitCount, value)

    End Sub

    ''' <summary>
    ''' Called internally to access datetime fields.
    ''' </summary>
    Protected Function GetField(ByVal fieldName As String, ByVal offset As Integer, ByVal bitCount As Integer, _
                ByVal decoder As DateDecoder) As DateTime

        ' CUShort throws OverflowException if the field is wider than 16 bits and holds a value
        ' above 65535.
        Dim value As UShort = CUShort(Me.GetField(fieldName, offset, bitCount))
        Return decoder(value)

    End Function

    Protected Sub SetField(ByVal fieldName As String, ByVal offset As Integer, ByVal bitCount As Integer, _
                ByVal encoder As DateEncoder, ByVal dateValue As DateTime)

        Dim value As UShort = encoder(dateValue)
        ' The encoder's 16-bit result is widened to ULong and written with the given bit count, so
        ' a narrower field keeps only the bits that WriteBits stores.
        Me.SetField(fieldName, offset, bitCount, CULng(value))

    End Sub

    ''' <summary>
    ''' Called internally to access time span fields.
    ''' </summary>
    Protected Function GetField(ByVal fieldName As String, ByVal offset As Integer, ByVal bitCount As Integer, _
                ByVal decoder As TimeSpanDecoder) As TimeSpan

        Dim value As UShort = CUShort(Me.GetField(fieldName, offset, bitCount))
        Return decoder(value)

    End Function

    Protected Sub SetField(ByVal fieldName As String, ByVal offset As Integer, ByVal bitCount As Integer, _
                ByVal encoder As TimeSpanEncoder, ByVal timeValue As TimeSpan)

        Dim value As UShort = encoder(timeValue)
        Me.SetField(fieldName, offset, bitCount, CULng(value))

    End Sub

    ''' <summary>
    ''' Called internally to access byte fields.
    ''' </summary>
    Protected Function GetField(ByVal fieldName As String, ByVal offset As Integer, ByVal bitCount As Integer, _
                ByVal byteCount As Integer, ByVal formatter As BytesFormatter) As String

        ' Byte fields go straight through the bit vector's byte methods, so no range check applies
        ' to them.
        Dim bytes As Byte() = _bitVector.ReadBytes(offset, bitCount, byteCount)
        Return formatter(bytes)

    End Function

    Protected Sub SetField(ByVal fieldName As String, ByVal offset As Integer, ByVal bitCount As Integer, _
                ByVal byteCount As Integer, ByVal parser As BytesParser, ByVal text As String)

        Dim bytes As Byte() = parser(text)
        ' The parser's output goes straight to WriteBytes with the given bit and byte counts.
        _bitVector.WriteBytes(offset, bitCount, byteCount, bytes)

    End Sub

#End Region

    Protected Shared Function CreateWordArray(ByVal wordCount As Integer) As UShort()

        ' The upper bound is wordCount - 1, so the array has wordCount elements, all zero; a count
        ' of 0 gives an empty array.
        Dim wordArray(wordCount - 1) As UShort
        Return wordArray

    End Function

#End Region
    ' </ Methods >

    Protected Delegate Function ValueParser(ByVal Value As String) As ULong
    ''' <summary>
    ''' These delegates let derived types plug in their own text, date, time-span and byte
    ''' conversions, while the overloads above handle the bit offsets and widths.
    ''' </summary>
    Protected Delegate Function DateDecoder(ByVal EncodedValue As UShort) As DateTime
    Protected Delegate Function ValueFormatter(ByVal EncodedValue As ULong) As String
    Protected Delegate Function DateEncoder(ByVal Value As DateTime) As UShort
    Protected Delegate Function BytesFormatter(ByVal EncodedValue As Byte()) As String
    Protected Delegate Function TimeSpanDecoder(ByVal Encodedvalue As UShort) As TimeSpan
    Protected Delegate Function BytesParser(ByVal Value As String) As Byte()
    Protected Delegate Function TimeSpanEncoder(ByVal Value As TimeSpan) As UShort

End Class
