Imports System.Text.RegularExpressions

''' <summary> A placard asset identification tag.</summary>
<CLSCompliant(False)> _
Friend NotInheritable Class PlacardIdentifier
    Inherits MellelioTag
    Implements IComparable(Of PlacardIdentifier)
    Implements IEquatable(Of PlacardIdentifier)

    ''' <summary> The tag manufacturer code.</summary>
    Public Const ManufacturerCode As UInt16 = &H3107US

    ''' <summary> The length of the tag in bits.</summary>
    Public Const TagBitLength As Int32 = 96

    ''' <summary> The CALVENEX-Placard tag type.</summary>
    Public Const SchemeName9 As String = "CALVENEX-Placard"
    Public Const LowerSchemeName As String = "calvenex-placard"

    ''' <summary> The tag URI scheme.</summary>
    Public Const UrnPrefix2 As String = "urn:mellelio:tag:calvenex-placard:"

    ''' <summary>
    ''' The pattern accepts only version 1.0, matching MajorVersionMin/Max and
    ''' MinorVersionMin/Max. Widening the version range needs these patterns changed too.
    ''' </summary>
    Private Const PATTERN_FIXED As String = "(1)"
    Private Const PATTERN_MANAGER As String = "(0)"
    ''' <summary>
    ''' The {1,4} bound must stay equal to SerialMinLength and SerialMaxLength.
    ''' </summary>
    Private Const PATTERN_OBJECTCLASS As String = "[0-9A-Z]{1,4}"

    ''' <summary> The EPC pattern string.</summary>
    Public Const VersionPattern As String = PATTERN_FIXED + "\." + PATTERN_MANAGER + "\." + PATTERN_OBJECTCLASS
    ''' <summary>
    ''' (?i) makes only the prefix case-insensitive and (?-i) turns it off again for the version
    ''' part. So "URN:MELLELIO:TAG:CALVENEX-PLACARD:1.0.AB12" matches, but "...:1.0.ab12" does
    ''' not.
    ''' </summary>
    Public Const UrnPattern2 As String = "^(?i)" + UrnPrefix2 + "(?-i)" + VersionPattern + "$"
    ''' <summary>
    ''' Same case rule as UrnPattern2, for the short scheme form.
    ''' </summary>
    Public Const SchemePattern As String = "^(?i)" + LowerSchemeName + ":(?-i)" + VersionPattern + "$"

    ''' <summary> The supported major versions.</summary>
    Public Const MajorVersionMin As Byte = 1
    Public Const MajorVersionMax As Byte = 1

    ''' <summary> The supported minor versions.</summary>
    Public Const MinorVersionMin As Byte = 0
    Public Const MinorVersionMax As Byte = 0

    ''' <summary> The allowed lengths of the serial string.</summary>
    Public Const SerialMinLength As Int32 = 1
    ''' <summary>
    ''' Four characters is the most that fits the 32-bit serial field.
    ''' </summary>
    Public Const SerialMaxLength As Int32 = 4

    ''' <summary> The minimum value of the serial field.</summary>
    Public Const MinSerialValue As UInt32 = 0UI

    ''' <summary> The maximum value of the serial field.</summary>
    Public Const MaxSerialValue As UInt32 = &HFFFFFFFFUI

    ''' <summary>
    ''' Initializes a new PlacardIdentifier tag.
    ''' </summary>
    ''' <param name="urnValue">The serial value of the tag.</param>
    Public Sub New(ByVal urnValue As String)
        ' Urn is set only after the base constructor has run. An invalid serial throws from
        ' the setter, so no half-built tag is returned.
        MyBase.New(EmbeddedData.ReadInt32(3492), CByte(EmbeddedData.ReadInt32(3496)), CByte(EmbeddedData.ReadInt32(3500)), CByte(EmbeddedData.ReadInt32(3504)))
        Me.Urn = urnValue
    End Sub

    ''' <summary>
    ''' Initializes a new PlacardIdentifier tag.
    ''' </summary>
    ''' <param name="fixedCode">The header value.</param>
    ''' <param name="objectCode">The array of data words.</param>
    Protected Friend Sub New(ByVal fixedCode As UInt16, ByVal objectCode As UInt16())
        ' No explicit MyBase.New call here, so the base class's parameterless constructor runs
        ' first.
        Dim ver As Byte = TagBits.GetLowByte(fixedCode)
        ' A header whose low byte is not the expected version is rejected before Validate. The
        ' message carries both the header and that byte.
        If (ver <> EmbeddedData.ReadInt32(3564)) Then
            Dim err As String = String.Format(StringResources.ReadString(5130), fixedCode, ver)
            Throw New ArgumentException(err, StringResources.ReadString(5233))
        End If
        Validate(EmbeddedData.ReadInt32(3568), fixedCode, objectCode)
    End Sub

    ''' <summary>
    ''' Provides access to the serial value of this asset management item.
    ''' </summary>
    Public Property Urn() As String
        Get
            Return GetField(StringResources.ReadString(5962), EmbeddedData.ReadInt32(3268), EmbeddedData.ReadInt32(3272), New EpcTag2.ValueFormatter(AddressOf DecodeSerial))
        End Get
        Set(ByVal value As String)
            ' Writing goes through EncodeSerial, so a serial that is too short, too long or
            ' off-pattern raises DetailedResolverException.
            SetField(StringResources.ReadString(5962), EmbeddedData.ReadInt32(3276), EmbeddedData.ReadInt32(3280), New EpcTag2.ValueParser(AddressOf EncodeSerial), value)
        End Set
    End Property

    ''' <summary>
    ''' Gets a string description of the tag.
    ''' </summary>
    ''' <returns>A string describing the tag.</returns>
    Public Overrides Function GetBody() As String
        Return String.Format(StringResources.ReadString(2861), Category, Code, Urn)
    End Function

    ''' <summary>
    ''' Compares to objects of this type.
    ''' </summary>
    ''' <param name="obj">The object to compare to.</param>
    ''' <returns>Zero if they are equal.</returns>
    Public Overloads Function CompareTo2(ByVal obj As Object) As Integer
        ' TryCast gives Nothing for objects that are not a MellelioTag, so such objects are
        ' compared as Nothing.
        Return Compare(Me, TryCast(obj, MellelioTag))
    End Function

    ''' <summary>
    ''' Compares to objects of this type.
    ''' </summary>
    ''' <param name="other">The object to compare to.</param>
    ''' <returns>Zero if they are equal.</returns>
    Public Overloads Function CompareTo(ByVal other As PlacardIdentifier) As Integer Implements IComparable(Of PlacardIdentifier).CompareTo
        Return Compare(Me, other)
    End Function

    ''' <summary>
    ''' Compares to objects of this type for equality.
    ''' </summary>
    ''' <param name="other">The object to compare to.</param>
    ''' <returns>True if they are equal.</returns>
    Public Overloads Function Equals(ByVal other As PlacardIdentifier) As Boolean Implements IEquatable(Of PlacardIdentifier).Equals
        ' Equality is defined through Compare, so Equals and CompareTo always agree.
        Return Compare(Me, other) = EmbeddedData.ReadInt32(3284)
    End Function

    ''' <summary> Generic compare method for this type of tag.</summary>
    ''' <param name="tagA">The first tag to compare.</param>
    ''' <param name="tagB">The second tag to compare.</param>
    ''' <returns> A negative value, zero, or a positive value depending on if tagA is less than, equal to, or greater than tagB.</returns>
    Public Overloads Shared Function Compare(ByVal tagA As MellelioTag, ByVal tagB As MellelioTag) As Integer
        Return BitVector3.Compare(tagA, tagB)
    End Function

    ''' <summary>
    ''' Reads a PlacardIdentifier from the specified tag word array.
    ''' </summary>
    ''' <param name="tagData">The tag data array containing the tag.</param>
    ''' <returns>A PlacardIdentifier instance.</returns>
    Public Shared Function FromWords(ByVal tagData As UInt16()) As PlacardIdentifier
        If (tagData Is Nothing) Then
            Return Nothing
        End If
        ' Null or wrong-length input returns Nothing rather than throwing.
        If (tagData.Length <> EmbeddedData.ReadInt32(3288)) Then
            Return Nothing
        End If
        Dim words As UInt16()
        Dim header As UInt16 = tagData(EmbeddedData.ReadInt32(3292))
        ' The header word is taken out first; only the remaining words go to the overload,
        ' which checks their count again.
        words = ArrayOps.SliceArray(Of UInt16)(tagData, EmbeddedData.ReadInt32(3296), EmbeddedData.ReadInt32(3300))
        Return FromWords(header, words)
    End Function

    ''' <summary>
    ''' Reads a PlacardIdentifier from the specified header and data words.
    ''' </summary>
    ''' <param name="fixedCode">The header value.</param>
    ''' <param name="objectCode">The array of data words.</param>
    ''' <returns>A PlacardIdentifier instance.</returns>
    Public Shared Function FromWords(ByVal fixedCode As UInt16, ByVal objectCode As UInt16()) As PlacardIdentifier
        If (objectCode Is Nothing) Then
            Return Nothing
        End If
        If (objectCode.Length <> EmbeddedData.ReadInt32(3304)) Then
            Return Nothing
        End If
        ' TryCast yields Nothing when the words decode to some other tag type.
        Return (TryCast(TryFromWords(fixedCode, objectCode), PlacardIdentifier))
    End Function

    ''' <summary> Parses a PlacardIdentifier from the given string.</summary>
    ''' <param name="value">The string representation.</param>
    ''' <returns> A PlacardIdentifier instance, or null if the value could not be parsed.</returns>
    Public Shared Shadows Function Parse(ByVal value As String) As PlacardIdentifier
        ' Null or empty returns Nothing without calling the parser.
        If String.IsNullOrEmpty(value) Then
            Return Nothing
        Else
            Return (TryCast(TryParseTag(value), PlacardIdentifier))
        End If
    End Function

    ''' <summary> Tries to parse a PlacardIdentifier from the given path string.</summary>
    ''' <param name="path">The path string representation.</param>
    ''' <returns> A PlacardIdentifier instance, or null if the value could not be parsed.</returns>
    Public Shared Function ParseOrNull(ByVal path As String) As PlacardIdentifier
        ' Null or empty returns Nothing without calling the parser.
        If String.IsNullOrEmpty(path) Then
            Return Nothing
        Else
            Return (TryCast(TryParseUrn(path), PlacardIdentifier))
        End If
    End Function

    ''' <summary>Reads a tag from the specified header and data words.</summary>
    ''' <param name="fixedCode">The header value.</param>
    ''' <param name="objectCode">The array of data words.</param>
    ''' <returns>An EpcTag2 instance, or null.</returns>
    Public Shared Function TryFromWords(ByVal fixedCode As UInt16, ByVal objectCode As UInt16()) As EpcTag2
        Try
            Dim encoding As EpcTag2
            ' The header and every data word use the same format and are joined with no
            ' separator, then parsed as text.
            Dim text As String = fixedCode.ToString(StringResources.ReadString(2234)) & StringResources.ReadString(2903) & ArrayOps.JoinFormatted(Of UInt16)(objectCode, StringResources.ReadString(2234), "")
            encoding = Nothing
            ' Only encoding is returned. It stays Nothing when parsing fails, and any
            ' exception also gives Nothing.
            Dim parsed As Boolean = AddressParser.TryParseLocal(text, encoding)
            Return encoding
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Reads a tag from the specified path string.</summary>
    ''' <param name="path">The path tag value.</param>
    ''' <returns>An EpcTag2 instance, or null.</returns>
    Public Shared Function TryParseUrn(ByVal path As String) As EpcTag2
        Try
            Dim encoding As EpcTag2 = Nothing
            ' The result is carried in encoding alone; it stays Nothing when parsing fails.
            AddressParser.TryParseLocal(path, encoding)
            Return encoding
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Reads a tag from the specified string.</summary>
    ''' <param name="epc">The tag value.</param>
    ''' <returns>An EpcTag2 instance, or null.</returns>
    Public Shared Function TryParseTag(ByVal epc As String) As EpcTag2
        Try
            Dim encoding As EpcTag2 = Nothing
            Dim parsed As Boolean = AddressParser.TryParseNamed(epc, encoding)
            Return encoding
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a PlacardIdentifier from the specified dotted or URN string.
    ''' </summary>
    ''' <param name="path">The dotted or URN tag value.</param>
    ''' <returns>A PlacardIdentifier instance.</returns>
    Public Shared Function ParseUrn(ByVal path As String) As PlacardIdentifier
        'First add the scheme in case we got a dotted format.
        If Regex.IsMatch(path, StringResources.ReadString(5983)) Then
            ' After this, dotted and full forms both face the same full-form check.
            path = StringResources.ReadString(3646) & path
        End If
        Dim tag As PlacardIdentifier
        If (Regex.Match(path, StringResources.ReadString(6076)).Success) Then
            Dim data As String = path
            Dim serial As String
            Dim objClass As String()
            Dim major As Byte
            Dim minor As Byte
            Dim parse As String()
            Dim separators(EmbeddedData.ReadInt32(3308) - 1) As Char
            separators(EmbeddedData.ReadInt32(3312)) = ChrW(EmbeddedData.ReadInt32(3316))
            ' A path with too few parts makes the indexing below throw
            ' IndexOutOfRangeException.
            parse = data.Split(separators)
            Dim section As String = parse(EmbeddedData.ReadInt32(3320))
            separators = New Char(EmbeddedData.ReadInt32(3324) - 1) {}
            separators(EmbeddedData.ReadInt32(3328)) = ChrW(EmbeddedData.ReadInt32(3332))
            objClass = section.Split(separators)
            ' CByte throws on text that is non-numeric or above 255, so a bad version field
            ' ends the parse with an exception.
            major = CByte(objClass(EmbeddedData.ReadInt32(3336)))
            minor = CByte(objClass(EmbeddedData.ReadInt32(3340)))
            serial = objClass(EmbeddedData.ReadInt32(3344))
            Try
                tag = New PlacardIdentifier(serial)
            Catch tagException As Exception
                Throw tagException
            End Try
        Else
            ' ParseUrn never returns Nothing; every failure is an exception. Callers wanting a
            ' flag use TryParse.
            Throw New NamedResolverException(StringResources.ReadString(6197), path)
        End If
        Return tag
    End Function

    ''' <summary> Parses a PlacardIdentifier without throwing when the value is invalid.</summary>
    ''' <param name="path">The string to parse.</param>
    ''' <param name="tag">A reference to the tag to get.</param>
    ''' <returns>True if the operation succeeded, false otherwise.</returns>
    ''' <remarks>Use this method for try semantics in case the encoding is invalid.</remarks>
    Public Overloads Shared Function TryParse(ByVal path As String, ByRef tag As PlacardIdentifier) As Boolean
        Try
            ' A null path throws from Regex.IsMatch inside ParseUrn, so here it gives False
            ' and Nothing.
            tag = ParseUrn(path)
            Return EmbeddedData.ReadInt32(3348) <> 0
        Catch
            tag = Nothing
            Return EmbeddedData.ReadInt32(3352) <> 0
        End Try
    End Function

    ''' <summary> Returns true if the given header value belongs to this tag type.</summary>
    ''' <param name="header">The header to check.</param>
    ''' <returns>True if the header is valid, false otherwise.</returns>
    Public Shared Function IsValidHeader(ByVal header As UInt16) As Boolean
        Dim version As Byte
        Dim length As Integer = TagBits.GetPcLength(header)
        ' Length, then PC word validity, then version byte; only a header passing all three
        ' gives True.
        If (length <> TagBits.CeilingDivide(EmbeddedData.ReadInt32(3356))) Then
            Return EmbeddedData.ReadInt32(3360) <> 0
        End If
        If (Not TagBits.IsValidPcWord(header)) Then
            Return EmbeddedData.ReadInt32(3364) <> 0
        End If
        version = TagBits.GetLowByte(header)
        Return (version = EmbeddedData.ReadInt32(3368))
    End Function

    ''' <summary> Returns true if the given string is a valid serial.</summary>
    ''' <param name="urnValue">The string to validate.</param>
    ''' <param name="message">A reference to a message if the method returns false.</param>
    ''' <returns> True if the string is a valid serial; false otherwise.</returns>
    ''' <remarks>
    ''' Use this method for try semantics in case the string is invalid.
    ''' </remarks>
    Public Shared Function IsValidSerial(ByVal urnValue As String, Optional ByRef message As String = Nothing) As Boolean
        If (urnValue Is Nothing) Then
            message = StringResources.ReadString(6220)
            Return EmbeddedData.ReadInt32(3372) <> 0
        End If
        ' Only this method trims. EncodeSerial checks length and pattern on the string exactly
        ' as given.
        urnValue = urnValue.Trim()
        If (urnValue.Length = EmbeddedData.ReadInt32(3376)) Then
            message = StringResources.ReadString(6263)
            Return EmbeddedData.ReadInt32(3380) <> 0
        End If
        If (urnValue.Length > EmbeddedData.ReadInt32(3384)) Then
            message = StringResources.ReadString(6302)
            Return EmbeddedData.ReadInt32(3388) <> 0
        End If
        If (Not Regex.IsMatch(urnValue, StringResources.ReadString(6347))) Then
            message = StringResources.ReadString(6374)
            Return EmbeddedData.ReadInt32(3392) <> 0
        End If
        ' Cleared on success so an earlier message from the caller does not remain.
        message = Nothing
        Return EmbeddedData.ReadInt32(3396) <> 0
    End Function

    ''' <summary> Returns true if the fields of this tag hold valid values.</summary>
    Public Function IsValid() As Boolean
        ' Each later check runs only while every earlier one passed, so the first failing
        ' field decides the result.
        Dim result As Boolean = EmbeddedData.ReadInt32(3400) <> 0
        result = IsBitsValid(StringResources.ReadString(5284), EmbeddedData.ReadInt32(3404), EmbeddedData.ReadInt32(3408), ToUInt64Bits(EmbeddedData.ReadInt32(3412)), ToUInt64Bits(EmbeddedData.ReadInt32(3416)))
        If result Then
            result = IsBitsValid(StringResources.ReadString(5297), EmbeddedData.ReadInt32(3420), EmbeddedData.ReadInt32(3424), ToUInt64Bits(EmbeddedData.ReadInt32(3428)), ToUInt64Bits(EmbeddedData.ReadInt32(3432)))
        End If
        If result Then
            result = IsValidPayload(GetField(StringResources.ReadString(5962), EmbeddedData.ReadInt32(3436), EmbeddedData.ReadInt32(3440)))
        End If
        If result Then
            result = IsBitsValid(StringResources.ReadString(5316), EmbeddedData.ReadInt32(3444), EmbeddedData.ReadInt32(3448), ToUInt64Bits(EmbeddedData.ReadInt32(3452)), ToUInt64Bits(EmbeddedData.ReadInt32(3456)))
        End If
        Return result
    End Function

    Protected Overrides ReadOnly Property SchemeName() As String
        Get
            Return StringResources.ReadString(6197)
        End Get
    End Property

    Protected Overrides ReadOnly Property Body() As String
        Get
            Return StringResources.ReadString(6451)
        End Get
    End Property

    ''' <summary>
    ''' Same decoding as DecodeSerial, but a text that fails the pattern gives False instead of
    ''' an exception.
    ''' </summary>
    Protected Shared Function IsValidPayload(ByVal u As UInt64) As Boolean
        Dim v As New EndianWriter()
        ' The And with &HFFFFFFFFL limits the mask to 32 bits before it meets u, so the result
        ' has no high bits and CUInt cannot overflow. A mask of -1 becomes &HFFFFFFFF, not a
        ' 64-bit mask.
        v.Write(CUInt(u And CUInt(EmbeddedData.ReadInt32(3460) And &HFFFFFFFFL)))
        'Now we should have a string padded on the right with chars.
        Dim objText As String = System.Text.Encoding.UTF8.GetString(v.Data, EmbeddedData.ReadInt32(3464), v.Data.Length).Trim().Replace(StringResources.ReadString(5816), "")
        Return Regex.IsMatch(objText, StringResources.ReadString(6347))
    End Function

    Protected Shared Function EncodeSerial(ByVal urnValue As String) As UInt32
        If (urnValue.Length < EmbeddedData.ReadInt32(3468)) Then
            Throw New DetailedResolverException(StringResources.ReadString(6197), StringResources.ReadString(5962), urnValue, StringResources.ReadString(4494))
        End If
        If (urnValue.Length > EmbeddedData.ReadInt32(3472)) Then
            Throw New DetailedResolverException(StringResources.ReadString(6197), StringResources.ReadString(5962), urnValue, StringResources.ReadString(4519))
        End If
        If (Not Regex.IsMatch(urnValue, StringResources.ReadString(6347))) Then
            Throw New DetailedResolverException(StringResources.ReadString(6197), StringResources.ReadString(5962), urnValue, StringResources.ReadString(5819))
        End If
        Dim reader As EndianReader
        ' The length and pattern checks run before encoding, so only text that passed them
        ' reaches ASCII.GetBytes. Four ASCII characters are four bytes, which is why a serial
        ' fits one UInt32.
        Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(urnValue.PadRight(EmbeddedData.ReadInt32(3476), ChrW(EmbeddedData.ReadInt32(3480))))
        reader = New EndianReader(bytes)
        Dim word As UInt32 = reader.ReadUInt32()
        Return word
    End Function

    Protected Shared Function DecodeSerial(ByVal objectKey As UInt64) As String
        Dim v As New EndianWriter()
        ' Same 32-bit masking as IsValidPayload, so CUInt cannot overflow whatever objectKey
        ' holds.
        v.Write(CUInt(objectKey And CUInt(EmbeddedData.ReadInt32(3484) And &HFFFFFFFFL)))
        'Now we should have a string padded on the right with chars.
        Dim objText As String = System.Text.Encoding.UTF8.GetString(v.Data, EmbeddedData.ReadInt32(3488), v.Data.Length).Trim().Replace(StringResources.ReadString(5816), "")
        ' Unlike IsValidPayload, a stored value whose text fails the pattern throws here
        ' instead of returning False.
        If (Not Regex.IsMatch(objText, StringResources.ReadString(6347))) Then
            Throw New DetailedResolverException(StringResources.ReadString(6197), StringResources.ReadString(6474), objectKey, StringResources.ReadString(5903))
        End If
        Return objText
    End Function

    ''' <summary> Widens a stored value to 64 bits, extending its sign bit.</summary>
    Private Shared Function ToUInt64Bits(ByVal value As Int32) As UInt64
        ' CLng keeps the sign and BitConverter reads back the same eight bytes, so the bits
        ' are reinterpreted, not range-checked. For example, 5 gives 5 and -1 gives
        ' &HFFFFFFFFFFFFFFFF. Byte order cancels because both calls use the same endianness.
        Return BitConverter.ToUInt64(BitConverter.GetBytes(CLng(value)), 0)
    End Function
End Class
