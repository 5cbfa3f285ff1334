' Models a tag whose serial is held by the MellelioTag base as a packed bit field and converted to
' and from text on each access. Text comes in through ParseUrn, TryParse, FromText or FromUrn, and
' raw words through FromBytes and FromHeaderAndBytes, which rebuild a text form and pass it to
' AddressParser. The From and OrNull methods turn bad input or exceptions into Nothing, while
' ParseUrn throws. ParseSerialBits, FormatSerialBits and IsValidSerialBits convert between serial
' text and bits for the TagUri property and IsValid, and all comparison and equality goes through
' the shared Compare.
Imports System.Text
Imports System.Text.RegularExpressions


<CLSCompliant(False)> _
Friend NotInheritable Class CalvenexEmployeeTag
    Inherits MellelioTag
    Implements IComparable(Of CalvenexEmployeeTag), IEquatable(Of CalvenexEmployeeTag)

#Region " Constants "

    Public Const CompanyPrefix As UShort = 12551
    Public Const SchemeHeader As Integer = 96
    Public Const SchemeName12 As String = "CALVENEX-Employee"
    Public Const SchemeNameLowerCase As String = "calvenex-employee"
    Public Const UriPrefix4 As String = "urn:mellelio:tag:calvenex-employee:"
    Private Const CategoryPattern As String = "(1)"
    Private Const CodePattern As String = "(1)"
    Private Const SerialPattern As String = "[0-9A-Z]{1,8}"
    ''' <summary>
    ''' The body is two groups that each admit only the character 1, then one to eight digits or
    ''' uppercase letters, all separated by dots.
    ''' </summary>
    Public Const TagBodyPattern As String = "(1)\.(1)\.[0-9A-Z]{1,8}"
    ''' <summary>
    ''' (?i) makes only the prefix case-insensitive and (?-i) restores case-sensitivity for the
    ''' body, so "URN:MELLELIO:TAG:CALVENEX-EMPLOYEE:1.1.AB12" matches but
    ''' "urn:mellelio:tag:calvenex-employee:1.1.ab12" does not; the anchors reject any surrounding
    ''' text.
    ''' </summary>
    Public Const UrnPattern3 As String = "^(?i)urn:mellelio:tag:calvenex-employee:(?-i)(1)\.(1)\.[0-9A-Z]{1,8}$"
    Public Const SchemePattern As String = "^(?i)calvenex-employee:(?-i)(1)\.(1)\.[0-9A-Z]{1,8}$"
    Public Const DefaultFilter As Byte = 1
    Public Const DefaultPartition As Byte = 1
    ''' <summary>
    ''' Minimum and maximum filter are both 1, so the constants allow no other filter value.
    ''' </summary>
    Public Const MinimumFilter As Byte = 1
    Public Const MaximumFilter As Byte = 1
    Public Const MinimumLength As Integer = 1
    Public Const MaximumLength As Integer = 8
    Public Const MinimumSerial As ULong = 0UL
    Public Const MaximumSerial As ULong = 18446744073709551615UL

#End Region

#Region " Constructors "

    ''' <summary>
    ''' The value goes through the TagUri setter, so ParseSerialBits parses it and it must be a bare
    ''' serial rather than a full URN; ParseUrn relies on this by passing only the serial part.
    ''' </summary>
    Public Sub New(ByVal tagValue As String)
        MyBase.New(EmbeddedData.ReadInt32(3172), CByte(EmbeddedData.ReadInt32(3176)), CByte(EmbeddedData.ReadInt32(3180)), CByte(EmbeddedData.ReadInt32(3184)))
        Me.TagUri = tagValue
    End Sub

    ''' <summary>
    ''' An id whose low byte is not the expected header value is rejected with ArgumentException
    ''' before the base Validate ever sees the words.
    ''' </summary>
    Protected Friend Sub New(ByVal id As UShort, ByVal bytes() As UShort)
        MyBase.New()
        Dim headereValue As Byte = TagBits.GetLowByte(id)
        If headereValue <> EmbeddedData.ReadInt32(3244) Then Throw New ArgumentException(String.Format(StringResources.ReadString(5130), id, headereValue), StringResources.ReadString(5233))
        Validate(EmbeddedData.ReadInt32(3248), id, bytes)
    End Sub

#End Region


    ''' <summary>
    ''' The serial is not kept as a string: the getter decodes a bit field with FormatSerialBits and
    ''' the setter encodes with ParseSerialBits, so every read decodes again and can throw if the
    ''' stored bits are not a valid serial.
    ''' </summary>
    Public Property TagUri() As String
        Get
            Return Me.GetField(StringResources.ReadString(5267), EmbeddedData.ReadInt32(2948), EmbeddedData.ReadInt32(2952), AddressOf FormatSerialBits)
        End Get
        Set(ByVal Value As String)
            Me.SetField(StringResources.ReadString(5267), EmbeddedData.ReadInt32(2956), EmbeddedData.ReadInt32(2960), AddressOf ParseSerialBits, Value)
        End Set
    End Property

    ''' <summary>
    ''' Reading TagUri here means GetBody can throw the same exception as that getter.
    ''' </summary>
    Public Overrides Function GetBody() As String
        Return String.Format(StringResources.ReadString(2861), Me.Category, Me.Code, Me.TagUri)
    End Function

#Region " IComparable, IEquatable "

    Public Shadows Function CompareTo2(ByVal obj As Object) As Integer
        ' TryCast passes Nothing to Compare when obj is not a MellelioTag, instead of throwing.
        Return CalvenexEmployeeTag.Compare(Me, TryCast(obj, MellelioTag))
    End Function

    Public Function CompareTo(ByVal other As CalvenexEmployeeTag) As Integer Implements IComparable(Of CalvenexEmployeeTag).CompareTo
        Return CalvenexEmployeeTag.Compare(Me, other)
    End Function

    ''' <summary>
    ''' Equality is the shared Compare result tested against a fixed value, so it always agrees with
    ''' CompareTo and CompareTo2.
    ''' </summary>
    Public Shadows Function Equals(ByVal other As CalvenexEmployeeTag) As Boolean Implements IEquatable(Of CalvenexEmployeeTag).Equals
        Return CalvenexEmployeeTag.Compare(Me, other) = EmbeddedData.ReadInt32(2964)
    End Function

    ''' <summary>
    ''' Accepts any MellelioTag, not only this type, and leaves the ordering rules to
    ''' BitVector3.Compare.
    ''' </summary>
    Public Overloads Shared Function Compare(ByVal tag1 As MellelioTag, ByVal tag2 As MellelioTag) As Integer
        Return BitVector3.Compare(tag1, tag2)
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure, because each later one is guarded
    ''' by If valid; the first IsBitsValid call always overwrites the initial assignment. The third
    ''' check decodes the serial field rather than testing a numeric range.
    ''' </summary>
    Public Shadows Function IsValid() As Boolean
        Dim valid As Boolean = EmbeddedData.ReadInt32(2968) <> 0
        valid = Me.IsBitsValid(StringResources.ReadString(5284), EmbeddedData.ReadInt32(2972), EmbeddedData.ReadInt32(2976), CULng(EmbeddedData.ReadInt32(2980)), CULng(EmbeddedData.ReadInt32(2984)))
        If valid Then valid = IsBitsValid(StringResources.ReadString(5297), EmbeddedData.ReadInt32(2988), EmbeddedData.ReadInt32(2992), CULng(EmbeddedData.ReadInt32(2996)), CULng(EmbeddedData.ReadInt32(3000)))
        If valid Then valid = CalvenexEmployeeTag.IsValidSerialBits(Me.GetField(StringResources.ReadString(5267), EmbeddedData.ReadInt32(3004), EmbeddedData.ReadInt32(3008)))
        If valid Then valid = Me.IsBitsValid(StringResources.ReadString(5316), EmbeddedData.ReadInt32(3012), EmbeddedData.ReadInt32(3016), CULng(EmbeddedData.ReadInt32(3020)), CULng(EmbeddedData.ReadInt32(3024)))
        Return valid
    End Function

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Nothing or a wrong-length array yields Nothing rather than an error; one element becomes the
    ''' header and a slice becomes the data, which FromHeaderAndBytes checks for length again.
    ''' </summary>
    Public Shared Function FromBytes(ByVal bytes() As UShort) As CalvenexEmployeeTag
        If bytes Is Nothing Then Return Nothing
        If bytes.Length <> EmbeddedData.ReadInt32(3028) Then Return Nothing

        Dim header As UShort = bytes(EmbeddedData.ReadInt32(3032))
        Dim data = ArrayOps.SliceArray(bytes, EmbeddedData.ReadInt32(3036), EmbeddedData.ReadInt32(3040))
        Return CalvenexEmployeeTag.FromHeaderAndBytes(header, data)
    End Function

    Public Shared Function FromHeaderAndBytes(ByVal id As UShort, ByVal bytes() As UShort) As CalvenexEmployeeTag
        If bytes Is Nothing Then Return Nothing
        If bytes.Length <> EmbeddedData.ReadInt32(3044) Then Return Nothing

        ' TryCast yields Nothing when the parsed tag belongs to another scheme, so callers cannot
        ' tell a parse failure from a scheme mismatch.
        Return TryCast(CreateTagOrNull(id, bytes), CalvenexEmployeeTag)
    End Function

    ''' <summary>
    ''' FromText uses the named parser and FromUrn the local parser; both return Nothing for Nothing
    ''' or empty input without parsing.
    ''' </summary>
    Public Shared Function FromText(ByVal tagData As String) As CalvenexEmployeeTag
        If String.IsNullOrEmpty(tagData) Then Return Nothing
        Return TryCast(TryParseOrNull(tagData), CalvenexEmployeeTag)
    End Function

    Public Shared Function FromUrn(ByVal uriString As String) As CalvenexEmployeeTag
        If String.IsNullOrEmpty(uriString) Then Return Nothing

        Return TryCast(ParseOrNull(uriString), CalvenexEmployeeTag)
    End Function

    ''' <summary>
    ''' Header and words are formatted with the same resource format and joined by a resource
    ''' separator, so byte input follows the text parsing path. The Boolean from TryParseLocal is
    ''' ignored; tag starts as Nothing, and any exception also gives Nothing.
    ''' </summary>
    Public Shared Function CreateTagOrNull(ByVal id As UShort, ByVal bytes() As UShort) As EpcTag2
        Dim result As EpcTag2
        Try
            Dim tag As EpcTag2
            Dim text As String = id.ToString(StringResources.ReadString(2234)) & StringResources.ReadString(2903) & ArrayOps.JoinFormatted(bytes, StringResources.ReadString(2234), "")
            tag = Nothing
            AddressParser.TryParseLocal(text, tag)
            result = tag
        Catch ex As Exception
            result = Nothing
        End Try
        Return result
    End Function

    Public Shared Function ParseOrNull(ByVal text As String) As EpcTag2
        Dim result As EpcTag2
        Try
            Dim tag As EpcTag2 = Nothing
            AddressParser.TryParseLocal(text, tag)
            result = tag
        Catch ex As Exception
            result = Nothing
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Unlike ParseOrNull this calls TryParseNamed, and parsed is never consulted, only what tag
    ''' holds afterwards.
    ''' </summary>
    Public Shared Function TryParseOrNull(ByVal tagData As String) As EpcTag2
        Dim result As EpcTag2
        Try
            Dim tag As EpcTag2 = Nothing
            Dim parsed As Boolean = AddressParser.TryParseNamed(tagData, tag)
            result = tag
        Catch ex As Exception
            result = Nothing
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Input matching the first pattern gets a resource prefix added before the full pattern is
    ''' tested, so a shorter form can be accepted. Input failing the full pattern raises
    ''' NamedResolverException carrying the scheme name and the text.
    ''' </summary>
    Public Shared Function ParseUrn(ByVal urn As String) As CalvenexEmployeeTag
        If Regex.IsMatch(urn, StringResources.ReadString(5333)) Then
            urn = StringResources.ReadString(3646) & urn
        End If
        Dim tag As CalvenexEmployeeTag
        If Regex.Match(urn, StringResources.ReadString(5428)).Success Then
            Dim serial As String
            Dim parts() As String
            Dim categoryValue, codeValue As Byte
            Dim fields() As String
            Dim separators() As Char = New Char(EmbeddedData.ReadInt32(3048) - 1) {}
            separators(EmbeddedData.ReadInt32(3052)) = ChrW(EmbeddedData.ReadInt32(3056))
            ' The first split isolates the body field, and the second splits that body into
            ' category, code and serial by configured positions.
            fields = urn.Split(separators)
            Dim tagBodyText As String = fields(EmbeddedData.ReadInt32(3060))
            separators = New Char(EmbeddedData.ReadInt32(3064) - 1) {}
            separators(EmbeddedData.ReadInt32(3068)) = ChrW(EmbeddedData.ReadInt32(3072))
            parts = tagBodyText.Split(separators)
            ' CByte throws when a part is not a number in Byte range, and that exception leaves
            ' ParseUrn.
            categoryValue = CByte(parts(EmbeddedData.ReadInt32(3076)))
            codeValue = CByte(parts(EmbeddedData.ReadInt32(3080)))
            serial = parts(EmbeddedData.ReadInt32(3084))
            Try
                tag = New CalvenexEmployeeTag(serial)
            Catch ex As Exception
                Throw ex
            End Try
        Else
            Throw New NamedResolverException(StringResources.ReadString(5551), urn)
        End If
        Return tag
    End Function

    ''' <summary>
    ''' Any exception from ParseUrn is swallowed, and tag is reset to Nothing so a failed parse
    ''' never hands back a value.
    ''' </summary>
    Public Overloads Shared Function TryParse(ByVal text As String, ByRef tag As CalvenexEmployeeTag) As Boolean
        Dim result As Boolean
        Try
            tag = ParseUrn(text)
            result = EmbeddedData.ReadInt32(3088) <> 0
        Catch ex As Exception
            tag = Nothing
            result = EmbeddedData.ReadInt32(3092) <> 0
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Each of the three checks can end early: the PC length must equal CeilingDivide of a
    ''' configured value, the word must pass IsValidPcWord, and only then is its low byte compared.
    ''' </summary>
    Public Shared Function IsValidHeader(ByVal header As UShort) As Boolean
        Dim headerValue As Byte
        Dim pcLength As Integer = TagBits.GetPcLength(header)
        If pcLength <> TagBits.CeilingDivide(EmbeddedData.ReadInt32(3096)) Then
            Return EmbeddedData.ReadInt32(3100) <> 0
        End If
        If Not TagBits.IsValidPcWord(header) Then
            Return EmbeddedData.ReadInt32(3104) <> 0
        End If
        headerValue = TagBits.GetLowByte(header)
        Return headerValue = EmbeddedData.ReadInt32(3108)
    End Function

    ''' <summary>
    ''' Trimming comes first, so surrounding whitespace counts neither toward the length nor against
    ''' the pattern. Each failure sets message to a resource text, and success sets it to Nothing so
    ''' a reused variable never keeps an old message.
    ''' </summary>
    Public Shared Function ValidateSerial(ByVal serial As String, Optional ByRef message As String = Nothing) As Boolean
        If serial Is Nothing Then
            message = StringResources.ReadString(5576)
            Return EmbeddedData.ReadInt32(3112) <> 0
        End If
        serial = serial.Trim()
        If serial.Length = EmbeddedData.ReadInt32(3116) Then
            message = StringResources.ReadString(5615)
            Return EmbeddedData.ReadInt32(3120) <> 0
        End If
        If serial.Length > EmbeddedData.ReadInt32(3124) Then
            message = StringResources.ReadString(5650)
            Return EmbeddedData.ReadInt32(3128) <> 0
        End If
        If Not Regex.IsMatch(serial, StringResources.ReadString(5691)) Then
            message = StringResources.ReadString(5718)
            Return EmbeddedData.ReadInt32(3132) <> 0
        End If
        message = Nothing
        Return EmbeddedData.ReadInt32(3136) <> 0
    End Function

#End Region

#Region " Scheme "

    Protected Overrides ReadOnly Property SchemeName() As String
        Get
            Return StringResources.ReadString(5551)
        End Get
    End Property

    Protected Overrides ReadOnly Property Body() As String
        Get
            Return StringResources.ReadString(5791)
        End Get
    End Property

    ''' <summary>
    ''' Masks the bits, writes them with EndianWriter and decodes the bytes as UTF-8 from a
    ''' configured offset; Trim and Replace strip filler before the pattern test. Returns a Boolean
    ''' where FormatSerialBits throws on the same failure.
    ''' </summary>
    Protected Shared Function IsValidSerialBits(ByVal bits As ULong) As Boolean
        Dim text As String
        Dim writer As New EndianWriter()
        writer.Write(bits And CULng(EmbeddedData.ReadInt32(3140)))
        text = Encoding.UTF8.GetString(writer.Data, EmbeddedData.ReadInt32(3144), writer.Data.Length).Trim().Replace(StringResources.ReadString(5816), "")
        Return Regex.IsMatch(text, StringResources.ReadString(5691))
    End Function

    ''' <summary>
    ''' Length and pattern are checked before encoding, each failure raising
    ''' DetailedResolverException with scheme, field, text and a reason. The serial is then
    ''' right-padded to a fixed width, turned into ASCII bytes and read as one ULong, so the field
    ''' holds the character bytes.
    ''' </summary>
    Protected Shared Function ParseSerialBits(ByVal serial As String) As ULong
        If serial.Length < EmbeddedData.ReadInt32(3148) Then
            Throw New DetailedResolverException(StringResources.ReadString(5551), StringResources.ReadString(5267), serial, StringResources.ReadString(4494))
        End If
        If serial.Length > EmbeddedData.ReadInt32(3152) Then
            Throw New DetailedResolverException(StringResources.ReadString(5551), StringResources.ReadString(5267), serial, StringResources.ReadString(4519))
        End If
        If Not Regex.IsMatch(serial, StringResources.ReadString(5691)) Then
            Throw New DetailedResolverException(StringResources.ReadString(5551), StringResources.ReadString(5267), serial, StringResources.ReadString(5819))
        End If
        Dim reader As EndianReader
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(serial.PadRight(EmbeddedData.ReadInt32(3156), ChrW(EmbeddedData.ReadInt32(3160))))
        reader = New EndianReader(bytes)
        Dim bits As ULong = reader.ReadUInt64()
        Return bits
    End Function

    ''' <summary>
    ''' Repeats the mask, write and decode steps of IsValidSerialBits, but text failing the pattern
    ''' raises DetailedResolverException with the raw bits, so the TagUri getter reports corrupt
    ''' bits as an exception.
    ''' </summary>
    Protected Shared Function FormatSerialBits(ByVal bits As ULong) As String
        Dim text As String
        Dim writer As New EndianWriter()
        writer.Write(bits And CULng(EmbeddedData.ReadInt32(3164)))
        text = Encoding.UTF8.GetString(writer.Data, EmbeddedData.ReadInt32(3168), writer.Data.Length).Trim().Replace(StringResources.ReadString(5816), "")
        If Not Regex.IsMatch(text, StringResources.ReadString(5691)) Then
            Throw New DetailedResolverException(StringResources.ReadString(5551), StringResources.ReadString(5868), bits, StringResources.ReadString(5903))
        End If
        Return text
    End Function

#End Region

End Class
