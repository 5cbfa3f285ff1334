' Models one tag whose fields are packed into the bit storage of a MellelioTag, with each field
' read and written through GetField and SetField. The layout numbers come from EmbeddedData, and
' the field names and messages come from StringResources. The constructors assign every field
' through its property setter, so each value is range-checked while it is stored. Company and
' IssueDate go through converter pairs: ParseEncodedValue/FormatEncodedValue and
' EncodeDate/DecodeDate. Tags are built from raw words, URN or URI text via AddressParser, or from
' dotted text via FromString. All ordering and equality go through BitVector3.Compare.
Imports System.Globalization
Imports System.Text.RegularExpressions

<CLSCompliant(False)>
Friend NotInheritable Class Calvenex96Tag
    Inherits MellelioTag
    Implements IComparable(Of Calvenex96Tag), IEquatable(Of Calvenex96Tag)

    Public Const VersionNumber As Integer = 96
    Public Const SchemeName13 As String = "CALVENEX-96"
    Public Const SchemeNameLower As String = "calvenex-96"
    Public Const UriPrefix5 As String = "urn:mellelio:tag:calvenex-96:"
    ''' <summary>
    ''' The pattern constants below make up FullPattern: ten dot-separated fields, each written
    ''' without leading zeros except the company digits and the optional zero in the date's month
    ''' and day.
    ''' </summary>
    Private Const FilterPattern As String = "[0-3]"
    Private Const PartitionPattern As String = "[0-7]"
    ''' <summary>
    ''' One uppercase letter from W, X, T or P, then 7 to 12 digits. For example, W1234567 matches,
    ''' while w1234567 and W123456 do not.
    ''' </summary>
    Private Const CompanyPattern As String = "[WXTP][0-9]{7,12}"
    ''' <summary>
    ''' Accepts 1 to 255 with no leading zero. 255 matches the 25[0-5] branch, while 256, 0 and 007
    ''' match no branch.
    ''' </summary>
    Private Const ManufacturerPattern As String = "([1-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])"
    Private Const DayPattern As String = "([1-9]|[1-2][0-9]|3[0-1])"
    Private Const YearOffsetPattern As String = "([1-9]|[1-2][0-9]|3[0-1])"
    ''' <summary>
    ''' Year 2008 through 2031, month 1 to 12 and day 1 to 31, separated by hyphens. The pattern
    ''' does not check the day against the month's length.
    ''' </summary>
    Private Const DatePattern As String = "(200[8-9]|20[1-2][0-9]|203[0-1])-(0?[1-9]|1[0-2])-(0?[1-9]|[1-2][0-9]|3[0-1])"
    Private Const SequencePattern As String = "[1-3]"
    ''' <summary>
    ''' Accepts 1 to 16383. 1024 matches the four-digit branch and 16383 matches the last branch,
    ''' while 16384 and 01 are rejected.
    ''' </summary>
    Private Const SerialPattern As String = "([1-9]|[1-9][0-9]|[1-9][0-9][0-9]|[1-9][0-9][0-9][0-9]|1[0-5][0-9][0-9][0-9]|16[0-2][0-9][0-9]|163[0-7][0-9]|1638[0-3])"
    Public Const FullPattern As String = FilterPattern & "\." & PartitionPattern & "\." & CompanyPattern & "\." & PartitionPattern & "\." & ManufacturerPattern & "\." & DayPattern & "\." & YearOffsetPattern & "\." & DatePattern & "\." & SequencePattern & "\." & SerialPattern
    ''' <summary>
    ''' The inline (?i) and (?-i) options make only the prefix case-insensitive. An uppercase prefix
    ''' is therefore accepted, but the company letter inside FullPattern must still be uppercase.
    ''' </summary>
    Public Const UriPattern As String = "^(?i)" & UriPrefix5 & "(?-i)" & FullPattern & "$"
    ''' <summary>
    ''' Same shape as UriPattern, with the lowercase scheme name and a colon as the case-insensitive
    ''' prefix.
    ''' </summary>
    Public Const SchemePattern As String = "^(?i)" & SchemeNameLower & ":(?-i)" & FullPattern & "$"
    Public Const FilterMin As Byte = 0
    Public Const FilterMax As Byte = 7
    Public Const HeaderMin As Byte = 0
    Public Const HeaderMax As Byte = 7
    Public Const CompanyLengthMin As Integer = 7
    Public Const CompanyLengthMax As Integer = 13
    Public Const ChannelMin As Byte = 0
    Public Const ChannelMax As Byte = 3
    Public Const SerialMin As ULong = 0UL
    Public Const SerialMax As ULong = 999999999999UL
    Public Const DayMin As Byte = 1
    Public Const ManufacturerMax As Byte = 255
    Public Const MonthMin As Byte = 1
    Public Const DayMax As Byte = 31
    Public Const YearMinOffset As Byte = 1
    Public Const YearMaxOffset As Byte = 31
    Public Const SequenceMin As Byte = 1
    Public Const SequenceMax As Byte = 3
    Public Const DateBitsMin As UShort = 1
    Public Const DateBitsMax As UShort = 16383
    Public Const DateFormat As String = "yyyy-MM-dd"
    Public Const MinDate As Date = #1/1/2008#
    Public Const MaxDate As Date = #12/31/2031#

    ''' <summary>
    ''' Passes partitionValue as both the partition and the partition copy, so a tag built this way
    ''' always satisfies HasSamePartition.
    ''' </summary>
    Public Sub New(filterValue As FilterKind, partitionValue As Partition, companyValue As String, headerValue As Byte, reservedValue As Byte, channelValue As Byte, issueDateValue As DateTime, sequenceValue As Byte, serialValue As UShort)
        Me.New(filterValue, partitionValue, companyValue, partitionValue, headerValue, reservedValue, channelValue, issueDateValue, sequenceValue, serialValue)
    End Sub

    ''' <summary>
    ''' Builds from a header word plus body words. The low byte of the header, minus a value read
    ''' from EmbeddedData, must be 0, 1 or 2.
    ''' </summary>
    Protected Friend Sub New(headerWord As UShort, words As UShort())
        Dim lowByte As Byte = TagBits.GetLowByte(headerWord)
        ' Byte minus Integer widens to Integer. A low byte below the subtracted value therefore
        ' gives a negative difference and falls to Case Else instead of wrapping around.
        Select Case lowByte - EmbeddedData.ReadInt32(2912)
            Case 0, 1, 2
            Case Else
                Dim message As String = String.Format(StringResources.ReadString(5130), headerWord, lowByte)
                Throw New ArgumentException(message, StringResources.ReadString(5233))
        End Select
        ' Only reached when the header check passes. The header and words are then handed to
        ' Validate with another EmbeddedData value.
        Validate(EmbeddedData.ReadInt32(2916), headerWord, words)
    End Sub

    Public Sub New(source As Calvenex96Tag)
        ' Copies through the header and a word copy, so the copy re-runs the header check of the
        ' word constructor. A Nothing source throws NullReferenceException here.
        Me.New(source.Header, source.CopyWords())
    End Sub

    Public Sub New(filterValue As FilterKind, partitionValue As Partition, companyValue As String, partitionCopyValue As Partition, headerValue As Byte, reservedValue As Byte, channelValue As Byte, issueDateValue As DateTime, sequenceValue As Byte, serialValue As UShort)
        ' The base is given an initial header from EncodeHeader. Each assignment below then runs
        ' its property setter, so an out-of-range argument throws at that field and the tag is
        ' never returned.
        MyBase.New(EmbeddedData.ReadInt32(2920), EncodeHeader(filterValue))
        Me.Filter = filterValue
        Me.Partition26 = partitionValue
        Me.Company = companyValue
        Me.PartitionCopy = partitionCopyValue
        Me.Header6 = headerValue
        Me.Reserved = reservedValue
        Me.Channel = channelValue
        Me.IssueDate = issueDateValue
        Me.Sequence = sequenceValue
        Me.SerialNumber = serialValue
    End Sub

    Public Sub New(filterValue As FilterKind, partitionValue As Partition, companyValue As String, partitionCopyValue As Partition, headerValue As Byte, reservedValue As Byte, channelValue As Byte, issueDateText As String, sequenceValue As Byte, serialValue As UShort)
        ' Same field order as the DateTime overload, but the issue date arrives as text and is
        ' parsed before being stored.
        MyBase.New(EmbeddedData.ReadInt32(2924), EncodeHeader(filterValue))
        Try
            Me.Filter = filterValue
            Me.Partition26 = partitionValue
            Me.Company = companyValue
            Me.PartitionCopy = partitionCopyValue
            Me.Header6 = headerValue
            Me.Reserved = reservedValue
            Me.Channel = channelValue
            Dim parsedDate As DateTime
            parsedDate = Nothing
            Try
                ' ParseExact with a Nothing provider uses the current culture. The format string
                ' and the DateTimeStyles flags come from resources and EmbeddedData.
                parsedDate = DateTime.ParseExact(issueDateText, StringResources.ReadString(5246), Nothing, CType(EmbeddedData.ReadInt32(2928), DateTimeStyles))
            Catch parseError As Exception
                ' Any parse failure, including Nothing text, is replaced by a
                ' DetailedResolverException that carries the original text.
                Throw New DetailedResolverException(StringResources.ReadString(4443), StringResources.ReadString(2658), issueDateText)
            End Try
            IssueDate = parsedDate
            Me.Sequence = sequenceValue
            Me.SerialNumber = serialValue
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Property Filter As FilterKind
        Get
            ' The filter is decoded from Parity and checked on every read, so a stored value
            ' outside the allowed range throws here rather than returning silently.
            Dim kind As FilterKind = DecodeFilter(Parity)
            ValidateFilter(kind)
            Return kind
        End Get
        Set(value As FilterKind)
            ValidateFilter(value)
            ' The setter replaces HeaderWord as a whole with the word built by EncodeFilter, not
            ' just the filter bits.
            HeaderWord = EncodeFilter(value)
        End Set
    End Property

    ''' <summary>
    ''' Writes the same value to both partition fields, which keeps HasSamePartition true.
    ''' </summary>
    Public WriteOnly Property Category2 As Partition
        Set(value As Partition)
            Partition26 = value
            PartitionCopy = value
        End Set
    End Property

    Public Property Partition26 As Partition
        Get
            ' The field value is narrowed with CByte, which overflows above 255. The enum cast
            ' does not check that the byte is a defined Partition member.
            Return CType(CByte(GetField(StringResources.ReadString(2446), EmbeddedData.ReadInt32(1884), EmbeddedData.ReadInt32(1888), CULng(EmbeddedData.ReadInt32(1892)), CULng(EmbeddedData.ReadInt32(1896)))), Partition)
        End Get
        Protected Set(value As Partition)
            SetField(StringResources.ReadString(2446), EmbeddedData.ReadInt32(1900), EmbeddedData.ReadInt32(1904), CULng(EmbeddedData.ReadInt32(1908)), CULng(EmbeddedData.ReadInt32(1912)), CULng(value))
        End Set
    End Property

    Public Property Company As String
        Get
            ' The stored number is turned back into text by FormatEncodedValue, which throws when
            ' the prefix bits or the number are out of range.
            Return GetField(StringResources.ReadString(2465), EmbeddedData.ReadInt32(1916), EmbeddedData.ReadInt32(1920), New EpcTag2.ValueFormatter(AddressOf FormatEncodedValue))
        End Get
        Set(value As String)
            ' Text is converted by ParseEncodedValue before storing. A bad length, prefix letter,
            ' digit string or range therefore throws and leaves the field unchanged.
            SetField(StringResources.ReadString(2465), EmbeddedData.ReadInt32(1924), EmbeddedData.ReadInt32(1928), New EpcTag2.ValueParser(AddressOf ParseEncodedValue), value)
        End Set
    End Property

    Public ReadOnly Property CompanyPrefix As Char
        Get
            ' Takes the character at an index read from EmbeddedData from the formatted Company
            ' text. Reading it runs the full FormatEncodedValue path.
            Return Company.Chars(EmbeddedData.ReadInt32(1932))
        End Get
    End Property

    Public ReadOnly Property ItemNumber As Integer
        Get
            Return CInt(GetField(StringResources.ReadString(2488), EmbeddedData.ReadInt32(1936), EmbeddedData.ReadInt32(1940), CULng(EmbeddedData.ReadInt32(1944)), CULng(EmbeddedData.ReadInt32(1948))))
        End Get
    End Property

    Public ReadOnly Property EncodedValue As ULong
        Get
            ' Reads the raw numeric company field, with prefix bits and number still combined,
            ' without formatting it. The upper bound is a 64-bit value read with ReadInt64.
            Return GetField(StringResources.ReadString(2531), EmbeddedData.ReadInt32(1952), EmbeddedData.ReadInt32(1956), CULng(EmbeddedData.ReadInt32(1960)), CULng(EmbeddedData.ReadInt64(1964)))
        End Get
    End Property

    Public Property PartitionCopy As Partition
        Get
            Return CType(CByte(GetField(StringResources.ReadString(2568), EmbeddedData.ReadInt32(1972), EmbeddedData.ReadInt32(1976), CULng(EmbeddedData.ReadInt32(1980)), CULng(EmbeddedData.ReadInt32(1984)))), Partition)
        End Get
        Protected Set(value As Partition)
            SetField(StringResources.ReadString(2568), EmbeddedData.ReadInt32(1988), EmbeddedData.ReadInt32(1992), CULng(EmbeddedData.ReadInt32(1996)), CULng(EmbeddedData.ReadInt32(2000)), CULng(value))
        End Set
    End Property

    Public Property Header6 As Byte
        Get
            Return CByte(GetField(StringResources.ReadString(2599), EmbeddedData.ReadInt32(2004), EmbeddedData.ReadInt32(2008), CULng(EmbeddedData.ReadInt32(2012)), CULng(EmbeddedData.ReadInt32(2016))))
        End Get
        Set(value As Byte)
            SetField(StringResources.ReadString(2599), EmbeddedData.ReadInt32(2020), EmbeddedData.ReadInt32(2024), CULng(EmbeddedData.ReadInt32(2028)), CULng(EmbeddedData.ReadInt32(2032)), CULng(value))
        End Set
    End Property

    Public Property Reserved As Byte
        Get
            Return CByte(GetField(StringResources.ReadString(2616), EmbeddedData.ReadInt32(2036), EmbeddedData.ReadInt32(2040), CULng(EmbeddedData.ReadInt32(2044)), CULng(EmbeddedData.ReadInt32(2048))))
        End Get
        Set(value As Byte)
            SetField(StringResources.ReadString(2616), EmbeddedData.ReadInt32(2052), EmbeddedData.ReadInt32(2056), CULng(EmbeddedData.ReadInt32(2060)), CULng(EmbeddedData.ReadInt32(2064)), CULng(value))
        End Set
    End Property

    Public Property Channel As Byte
        Get
            Return CByte(GetField(StringResources.ReadString(2637), EmbeddedData.ReadInt32(2068), EmbeddedData.ReadInt32(2072), CULng(EmbeddedData.ReadInt32(2076)), CULng(EmbeddedData.ReadInt32(2080))))
        End Get
        Set(value As Byte)
            SetField(StringResources.ReadString(2637), EmbeddedData.ReadInt32(2084), EmbeddedData.ReadInt32(2088), CULng(EmbeddedData.ReadInt32(2092)), CULng(EmbeddedData.ReadInt32(2096)), CULng(value))
        End Set
    End Property

    Public Property IssueDate As DateTime
        Get
            ' The stored bits pass through DecodeDate, so an out-of-range day-of-year or year
            ' throws on read.
            Return GetField(StringResources.ReadString(2658), EmbeddedData.ReadInt32(2100), EmbeddedData.ReadInt32(2104), New EpcTag2.DateDecoder(AddressOf DecodeDate))
        End Get
        Set(value As DateTime)
            ' EncodeDate rejects dates outside its bounds before anything is written.
            SetField(StringResources.ReadString(2658), EmbeddedData.ReadInt32(2108), EmbeddedData.ReadInt32(2112), New EpcTag2.DateEncoder(AddressOf EncodeDate), value)
        End Set
    End Property

    Public ReadOnly Property IssueYearOffset As Byte
        Get
            ' The year of the decoded IssueDate, minus a base value from EmbeddedData. CByte
            ' throws if the difference is negative or above 255.
            Return CByte(IssueDate.Year - EmbeddedData.ReadInt32(2116))
        End Get
    End Property

    Public ReadOnly Property IssueDayOfYear As UShort
        Get
            ' DayOfYear runs from 1 to 366, so it always fits in UShort.
            Return CUShort(IssueDate.DayOfYear)
        End Get
    End Property

    Public Property Sequence As Byte
        Get
            Return CByte(GetField(StringResources.ReadString(2679), EmbeddedData.ReadInt32(2120), EmbeddedData.ReadInt32(2124), CULng(EmbeddedData.ReadInt32(2128)), CULng(EmbeddedData.ReadInt32(2132))))
        End Get
        Set(value As Byte)
            SetField(StringResources.ReadString(2679), EmbeddedData.ReadInt32(2136), EmbeddedData.ReadInt32(2140), CULng(EmbeddedData.ReadInt32(2144)), CULng(EmbeddedData.ReadInt32(2148)), CULng(value))
        End Set
    End Property

    Public Property SerialNumber As UShort
        Get
            Return CUShort(GetField(StringResources.ReadString(2690), EmbeddedData.ReadInt32(2152), EmbeddedData.ReadInt32(2156), CULng(EmbeddedData.ReadInt32(2160)), CULng(EmbeddedData.ReadInt32(2164))))
        End Get
        Set(value As UShort)
            SetField(StringResources.ReadString(2690), EmbeddedData.ReadInt32(2168), EmbeddedData.ReadInt32(2172), CULng(EmbeddedData.ReadInt32(2176)), CULng(EmbeddedData.ReadInt32(2180)), CULng(value))
        End Set
    End Property

    Public ReadOnly Property PrimaryKey As ULong
        Get
            ' Unlike the other getters, it passes only the name and two layout values, with no
            ' range bounds.
            Return GetField(StringResources.ReadString(2717), EmbeddedData.ReadInt32(2184), EmbeddedData.ReadInt32(2188))
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            Return String.Format(StringResources.ReadString(2736), Partition26, Company, PartitionCopy)
        End Get
    End Property

    Public ReadOnly Property FormattedParts As String
        Get
            Dim pattern As String = StringResources.ReadString(2767)
            ' The array size and every slot index come from EmbeddedData. Any slot left unassigned
            ' stays Nothing, which String.Format renders as empty.
            Dim values As Object() = New Object(EmbeddedData.ReadInt32(2192) - 1) {}
            values(EmbeddedData.ReadInt32(2196)) = Header6
            values(EmbeddedData.ReadInt32(2200)) = Reserved
            values(EmbeddedData.ReadInt32(2204)) = Channel
            values(EmbeddedData.ReadInt32(2208)) = IssueDate
            values(EmbeddedData.ReadInt32(2212)) = Sequence
            values(EmbeddedData.ReadInt32(2216)) = SerialNumber
            Return String.Format(pattern, values)
        End Get
    End Property

    Public ReadOnly Property ReservedCompany As String
        Get
            Dim reservedByte As Byte = Reserved
            ' The Reserved byte is formatted with a resource format string and prefixed to the
            ' formatted Company text.
            Return reservedByte.ToString(StringResources.ReadString(2856)) & Company
        End Get
    End Property

    Public Function HasSamePartition() As Boolean
        ' Compares the two partition fields, which can differ when a tag is built with separate
        ' partition and copy arguments.
        Return Partition26 = PartitionCopy
    End Function

    Public Overrides Function GetBody() As String
        ' Combines Filter, DisplayName and FormattedParts. Reading Filter, Company and IssueDate
        ' inside it can throw if the stored bits are out of range.
        Return String.Format(StringResources.ReadString(2861), Filter, DisplayName, FormattedParts)
    End Function

    Public Function ToLongString() As String
        Return String.Format(StringResources.ReadString(2888), DisplayName, FormattedParts)
    End Function

    ''' <summary>
    ''' TryCast turns any object that is not a MellelioTag into Nothing before comparing.
    ''' </summary>
    Public Shadows Function CompareTo2(obj As Object) As Integer
        Return Compare(Me, TryCast(obj, MellelioTag))
    End Function

    Public Overloads Function CompareTo(other As Calvenex96Tag) As Integer Implements IComparable(Of Calvenex96Tag).CompareTo
        ' CompareTo, CompareTo2 and Equals all go through the shared Compare, so ordering and
        ' equality agree.
        Return Compare(Me, other)
    End Function

    Public Overloads Function Equals(other As Calvenex96Tag) As Boolean Implements IEquatable(Of Calvenex96Tag).Equals
        ' Equality means Compare returns the value read from EmbeddedData at this offset.
        Return Compare(Me, other) = EmbeddedData.ReadInt32(2220)
    End Function

    Public Shared Overloads Function Compare(left As MellelioTag, right As MellelioTag) As Integer
        ' Widens both sides to MellelioTag, so a tag of another MellelioTag subtype can be
        ' compared with this one.
        Return BitVector3.Compare(left, right)
    End Function

    ''' <summary>
    ''' Checks each packed field in turn and stops at the first failure. Company is checked by
    ''' formatting it and the date by decoding it, so these two checks match what the getters would
    ''' accept.
    ''' </summary>
    Public Function IsValid() As Boolean
        Dim valid As Boolean = EmbeddedData.ReadInt32(2224) <> 0
        valid = Me.IsBitsValid(StringResources.ReadString(2446), EmbeddedData.ReadInt32(2228), EmbeddedData.ReadInt32(2232), CULng(EmbeddedData.ReadInt32(2236)), CULng(EmbeddedData.ReadInt32(2240)))
        If valid Then
            ' The raw company number is tested by trying FormatEncodedValue on it rather than by a
            ' bit-range check.
            valid = IsValidNumericId(GetField(StringResources.ReadString(2465), EmbeddedData.ReadInt32(2244), EmbeddedData.ReadInt32(2248)))
        End If
        If valid Then
            valid = Me.IsBitsValid(StringResources.ReadString(2568), EmbeddedData.ReadInt32(2252), EmbeddedData.ReadInt32(2256), CULng(EmbeddedData.ReadInt32(2260)), CULng(EmbeddedData.ReadInt32(2264)))
        End If
        If valid Then
            valid = Me.IsBitsValid(StringResources.ReadString(2599), EmbeddedData.ReadInt32(2268), EmbeddedData.ReadInt32(2272), CULng(EmbeddedData.ReadInt32(2276)), CULng(EmbeddedData.ReadInt32(2280)))
        End If
        If valid Then
            valid = Me.IsBitsValid(StringResources.ReadString(2616), EmbeddedData.ReadInt32(2284), EmbeddedData.ReadInt32(2288), CULng(EmbeddedData.ReadInt32(2292)), CULng(EmbeddedData.ReadInt32(2296)))
        End If
        If valid Then
            valid = Me.IsBitsValid(StringResources.ReadString(2637), EmbeddedData.ReadInt32(2300), EmbeddedData.ReadInt32(2304), CULng(EmbeddedData.ReadInt32(2308)), CULng(EmbeddedData.ReadInt32(2312)))
        End If
        If valid Then
            ' The raw date bits are narrowed to UShort and tried through DecodeDate.
            valid = IsValidDate(CUShort(Me.GetField(StringResources.ReadString(2658), EmbeddedData.ReadInt32(2316), EmbeddedData.ReadInt32(2320))))
        End If
        If valid Then
            valid = Me.IsBitsValid(StringResources.ReadString(2679), EmbeddedData.ReadInt32(2324), EmbeddedData.ReadInt32(2328), CULng(EmbeddedData.ReadInt32(2332)), CULng(EmbeddedData.ReadInt32(2336)))
        End If
        If valid Then
            valid = Me.IsBitsValid(StringResources.ReadString(2690), EmbeddedData.ReadInt32(2340), EmbeddedData.ReadInt32(2344), CULng(EmbeddedData.ReadInt32(2348)), CULng(EmbeddedData.ReadInt32(2352)))
        End If
        Return valid
    End Function

    Public Shared Function FromWords(words As UShort()) As Calvenex96Tag
        If words Is Nothing Then
            Return Nothing
        End If
        ' A Nothing array or a wrong length returns Nothing instead of throwing. The header word
        ' and body slice are then taken at positions read from EmbeddedData.
        If words.Length <> EmbeddedData.ReadInt32(2356) Then
            Return Nothing
        End If
        Dim body As UShort()
        Dim headerWord As UShort = words(EmbeddedData.ReadInt32(2360))
        body = ArrayOps.SliceArray(Of UShort)(words, EmbeddedData.ReadInt32(2364), EmbeddedData.ReadInt32(2368))
        Return FromWords(headerWord, body)
    End Function

    Public Shared Function FromWords(headerWord As UShort, words As UShort()) As Calvenex96Tag
        If words Is Nothing Then
            Return Nothing
        End If
        ' The body length is checked again, so this overload also returns Nothing for short or
        ' long input.
        If words.Length <> EmbeddedData.ReadInt32(2372) Then
            Return Nothing
        End If
        ' TryCast yields Nothing when parsing fails or produces another EpcTag2 subtype.
        Return TryCast(ParseWordData(headerWord, words), Calvenex96Tag)
    End Function

    Public Shared Function ParseUrnTag(urn As String) As Calvenex96Tag
        ' Empty or Nothing text returns Nothing before any parsing.
        If String.IsNullOrEmpty(urn) Then
            Return Nothing
        End If
        Return TryCast(ParseUrnData(urn), Calvenex96Tag)
    End Function

    Public Shared Function ParseUriTag(uri As String) As Calvenex96Tag
        If String.IsNullOrEmpty(uri) Then
            Return Nothing
        End If
        Return TryCast(ParseUriData(uri), Calvenex96Tag)
    End Function

    Public Shared Function ParseUrnData(text As String) As EpcTag2
        Dim result As EpcTag2
        Try
            Dim parsed As EpcTag2 = Nothing
            ' The result is whatever TryParseLocal leaves in its ByRef argument; its Boolean
            ' return is not consulted. Exceptions are swallowed into Nothing.
            AddressParser.TryParseLocal(text, parsed)
            result = parsed
        Catch ex As Exception
            result = Nothing
        End Try
        Return result
    End Function

    Public Shared Function ParseWordData(headerWord As UShort, words As UShort()) As EpcTag2
        Dim result As EpcTag2
        Try
            Dim parsed As EpcTag2
            ' Rebuilds a text form from the header word, a separator from resources and each body
            ' word formatted with the same format string, with no separator between body words.
            ' That text is then parsed like a URN.
            Dim text As String = headerWord.ToString(StringResources.ReadString(2234)) & StringResources.ReadString(2903) & ArrayOps.JoinFormatted(Of UShort)(words, StringResources.ReadString(2234), "")
            parsed = Nothing
            AddressParser.TryParseLocal(text, parsed)
            result = parsed
        Catch
            result = Nothing
        End Try
        Return result
    End Function

    Public Shared Function ParseUriData(uri As String) As EpcTag2
        Dim result As EpcTag2
        Try
            Dim parsed As EpcTag2 = Nothing
            ' Uses TryParseNamed instead of TryParseLocal and likewise reads only the ByRef
            ' result, turning exceptions into Nothing.
            AddressParser.TryParseNamed(uri, parsed)
            result = parsed
        Catch ex As Exception
            result = Nothing
        End Try
        Return result
    End Function

    Public Shared Function FromString(name As String) As Calvenex96Tag
        ' Text matching the first resource pattern gets a resource prefix prepended. The result
        ' must then match the second pattern, or NamedResolverException is thrown.
        If Regex.IsMatch(name, StringResources.ReadString(2906)) Then
            name = StringResources.ReadString(3646) & name
        End If
        Dim result As Calvenex96Tag
        If Regex.Match(name, StringResources.ReadString(3675)).Success Then
            Dim fields As String()
            Dim filterValue As FilterKind
            Dim companyValue As String
            Dim headerValue, reservedValue As Byte
            Dim partitionValue, partitionCopyValue As Partition
            Dim serialValue As UShort
            Dim sequenceValue As Byte
            Dim issueDateText As String
            Dim channelValue As Byte
            Dim parts As String()
            Dim separators As Char() = New Char(EmbeddedData.ReadInt32(2376) - 1) {}
            separators(EmbeddedData.ReadInt32(2380)) = ChrW(EmbeddedData.ReadInt32(2384))
            ' Splits on one separator character to reach the identity part. That part is split on
            ' a second character into the ten fields, each picked by an index from EmbeddedData.
            parts = name.Split(separators)
            Dim identity As String = parts(EmbeddedData.ReadInt32(2388))
            separators = New Char(EmbeddedData.ReadInt32(2392) - 1) {}
            separators(EmbeddedData.ReadInt32(2396)) = ChrW(EmbeddedData.ReadInt32(2400))
            fields = identity.Split(separators)
            ' CByte and CUShort on text throw InvalidCastException for non-numeric text and
            ' OverflowException for values out of type range, before any constructor validation
            ' runs.
            filterValue = CType(CByte(fields(EmbeddedData.ReadInt32(2404))), FilterKind)
            partitionValue = CType(CByte(fields(EmbeddedData.ReadInt32(2408))), Partition)
            companyValue = fields(EmbeddedData.ReadInt32(2412))
            partitionCopyValue = CType(CByte(fields(EmbeddedData.ReadInt32(2416))), Partition)
            headerValue = CByte(fields(EmbeddedData.ReadInt32(2420)))
            reservedValue = CByte(fields(EmbeddedData.ReadInt32(2424)))
            channelValue = CByte(fields(EmbeddedData.ReadInt32(2428)))
            issueDateText = fields(EmbeddedData.ReadInt32(2432))
            sequenceValue = CByte(fields(EmbeddedData.ReadInt32(2436)))
            serialValue = CUShort(fields(EmbeddedData.ReadInt32(2440)))
            Try
                ' The text-date constructor parses the date and range-checks every field through
                ' the setters.
                result = New Calvenex96Tag(filterValue, partitionValue, companyValue, partitionCopyValue, headerValue, reservedValue, channelValue, issueDateText, sequenceValue, serialValue)
            Catch ex As Exception
                Throw ex
            End Try
        Else
            Throw New NamedResolverException(StringResources.ReadString(4443), name)
        End If
        Return result
    End Function

    Public Shared Overloads Function TryParse(text As String, ByRef result As Calvenex96Tag) As Boolean
        Dim succeeded As Boolean
        Try
            ' Any exception from FromString is caught, including an unmatched name, a conversion
            ' error or a field out of range. In that case result becomes Nothing and the flag
            ' comes from a different EmbeddedData value than on success.
            result = FromString(text)
            succeeded = EmbeddedData.ReadInt32(2444) <> 0
        Catch
            result = Nothing
            succeeded = EmbeddedData.ReadInt32(2448) <> 0
        End Try
        Return succeeded
    End Function

    Public Shared Function EncodeHeader(filterValue As FilterKind) As Byte
        ' ORs the filter byte into a base value from EmbeddedData. DecodeFilter masks the byte to
        ' recover the filter.
        Return CByte(EmbeddedData.ReadInt32(2452) Or CByte(filterValue))
    End Function

    Public Shared Function DecodeFilter(parityValue As Byte) As FilterKind
        ' Masks and casts only; the enum cast does not check the value against the defined
        ' FilterKind members.
        Return CType(CByte(parityValue And EmbeddedData.ReadInt32(2456)), FilterKind)
    End Function

    Public Shared Function EncodeFilter(filterValue As FilterKind) As UShort
        Dim length As Integer = TagBits.CeilingDivide(EmbeddedData.ReadInt32(2460))
        ' Builds the full header word from a length derived by CeilingDivide, a flag and the
        ' header byte from EncodeHeader.
        Return TagBits.BuildPcWord(length, EmbeddedData.ReadInt32(2464) <> 0, EncodeHeader(filterValue))
    End Function

    Public Shared Function DecodeFilterFromWord(headerWord As UShort) As FilterKind
        Return DecodeFilter(TagBits.GetLowByte(headerWord))
    End Function

    Public Shared Function IsValidWord(headerWord As UShort) As Boolean
        Dim lowByte As Byte
        ' The word passes only if its length matches the expected ceiling-divided length,
        ' IsValidPcWord accepts it, and its low byte decodes. Each check returns its own
        ' EmbeddedData flag on failure.
        Dim length As Integer = TagBits.GetPcLength(headerWord)
        If length <> TagBits.CeilingDivide(EmbeddedData.ReadInt32(2468)) Then
            Return EmbeddedData.ReadInt32(2472) <> 0
        End If
        If Not TagBits.IsValidPcWord(headerWord) Then
            Return EmbeddedData.ReadInt32(2476) <> 0
        End If
        lowByte = TagBits.GetLowByte(headerWord)
        Try
            DecodeFilter(lowByte)
        Catch ex As Exception
            Return EmbeddedData.ReadInt32(2480) <> 0
        End Try
        Return EmbeddedData.ReadInt32(2484) <> 0
    End Function

    Public Shared Function IsValidSerialText(companyValue As String) As Boolean
        Try
            ' Succeeds exactly when ParseEncodedValue accepts the text as a company value.
            ParseEncodedValue(companyValue)
        Catch ex As Exception
            Return EmbeddedData.ReadInt32(2488) <> 0
        End Try
        Return EmbeddedData.ReadInt32(2492) <> 0
    End Function

    Public Shared Function IsValidChannel(channelValue As Byte) As Boolean
        ' Or evaluates both comparisons. The channel must lie between two bounds read from
        ' EmbeddedData.
        If channelValue < EmbeddedData.ReadInt32(2496) Or EmbeddedData.ReadInt32(2500) < channelValue Then
            Return EmbeddedData.ReadInt32(2504) <> 0
        End If
        Return EmbeddedData.ReadInt32(2508) <> 0
    End Function

    Protected Overrides ReadOnly Property SchemeName As String
        Get
            Return StringResources.ReadString(4443)
        End Get
    End Property

    Protected Overrides ReadOnly Property Body As String
        Get
            Return StringResources.ReadString(4456)
        End Get
    End Property

    Protected Shared Sub ValidateFilter(filterValue As FilterKind)
        ' On failure the exception carries the offending value and the lower and upper bounds,
        ' both read from EmbeddedData.
        If CByte(filterValue) < EmbeddedData.ReadInt32(2512) Or EmbeddedData.ReadInt32(2516) < CByte(filterValue) Then
            Throw New OffsetResolverException(StringResources.ReadString(4443), StringResources.ReadString(4469), filterValue, CByte(EmbeddedData.ReadInt32(2520)), CByte(EmbeddedData.ReadInt32(2524)))
        End If
    End Sub

    Protected Shared Function IsValidNumericId(value As ULong) As Boolean
        Dim valid As Boolean = EmbeddedData.ReadInt32(2528) <> 0
        Try
            ' Tests a raw company number by formatting it and treating any exception as invalid.
            FormatEncodedValue(value)
            valid = EmbeddedData.ReadInt32(2532) <> 0
        Catch ex As Exception
            valid = EmbeddedData.ReadInt32(2536) <> 0
        End Try
        Return valid
    End Function

    Protected Shared Function ParseEncodedValue(companyValue As String) As ULong
        If companyValue.Length < EmbeddedData.ReadInt32(2540) Then
            Throw New DetailedResolverException(StringResources.ReadString(4443), StringResources.ReadString(2465), companyValue, StringResources.ReadString(4494))
        End If
        If companyValue.Length > EmbeddedData.ReadInt32(2544) Then
            Throw New DetailedResolverException(StringResources.ReadString(4443), StringResources.ReadString(2465), companyValue, StringResources.ReadString(4519))
        End If
        Dim prefix As Char = companyValue.Chars(EmbeddedData.ReadInt32(2548))
        Dim prefixBits As Byte = CByte(EmbeddedData.ReadInt32(2552))
        ' The prefix letter's code minus a base from EmbeddedData picks one of four prefix codes
        ' (offsets 7, 8, 4 and 0). Any other letter throws.
        Select Case AscW(prefix) - EmbeddedData.ReadInt32(2556)
            Case 7
                prefixBits = CByte(EmbeddedData.ReadInt32(2560))
            Case 8
                prefixBits = CByte(EmbeddedData.ReadInt32(2564))
            Case 4
                prefixBits = CByte(EmbeddedData.ReadInt32(2568))
            Case 0
                prefixBits = CByte(EmbeddedData.ReadInt32(2572))
            Case Else
                Throw New DetailedResolverException(StringResources.ReadString(4443), StringResources.ReadString(2465), companyValue, StringResources.ReadString(4542))
        End Select
        Dim value, number As ULong
        Dim parsedOk As Boolean
        Dim digits As String = companyValue.Substring(EmbeddedData.ReadInt32(2576))
        parsedOk = (EmbeddedData.ReadInt32(2580) And &HFF) <> 0
        ' Only digit strings longer than a threshold get these checks: one leading character is
        ' rejected, and another is replaced by a resource string before parsing.
        If digits.Length > EmbeddedData.ReadInt32(2584) Then
            If AscW(digits.Chars(EmbeddedData.ReadInt32(2588))) = EmbeddedData.ReadInt32(2592) Then
                Throw New DetailedResolverException(StringResources.ReadString(4443), StringResources.ReadString(2465), companyValue, StringResources.ReadString(4593))
            End If
            If AscW(digits.Chars(EmbeddedData.ReadInt32(2596))) = EmbeddedData.ReadInt32(2600) Then
                digits = StringResources.ReadString(4755) & digits.Substring(EmbeddedData.ReadInt32(2604))
            End If
        End If
        Try
            ' ULong.Parse failures of any kind are folded into the parsedOk flag and reported as
            ' one DetailedResolverException.
            number = ULong.Parse(digits)
            parsedOk = (EmbeddedData.ReadInt32(2608) And &HFF) <> 0
        Catch ex As Exception
            parsedOk = (EmbeddedData.ReadInt32(2612) And &HFF) <> 0
        End Try
        If Not parsedOk Then
            Throw New DetailedResolverException(StringResources.ReadString(4443), StringResources.ReadString(2465), companyValue, StringResources.ReadString(4758))
        End If
        ' The number must lie between bounds read from EmbeddedData, with the upper bound read as
        ' 64 bits.
        If number < CULng(EmbeddedData.ReadInt32(2616)) Or CULng(EmbeddedData.ReadInt64(2620)) < number Then
            Throw New OffsetResolverException(StringResources.ReadString(4443), StringResources.ReadString(2465), companyValue, CULng(EmbeddedData.ReadInt32(2628)), CULng(EmbeddedData.ReadInt64(2632)))
        End If
        ' Packs the prefix code above the number. FormatEncodedValue recovers both by shift and
        ' mask, so the pair round-trips only while the number stays below the shifted prefix bits.
        value = (CULng(prefixBits) << EmbeddedData.ReadInt32(2640)) Or number
        Return value
    End Function

    Protected Shared Function FormatEncodedValue(value As ULong) As String
        Dim prefix As Char
        ' Reverses the packing in ParseEncodedValue: shift and mask give the prefix code, and
        ' codes 0 to 3 each map to one letter. Any other code throws.
        Dim prefixBits As Byte = CByte((value >> EmbeddedData.ReadInt32(2644)) And CULng(EmbeddedData.ReadInt32(2648)))
        Select Case prefixBits
            Case 0
                prefix = ChrW(EmbeddedData.ReadInt32(2652))
            Case 1
                prefix = ChrW(EmbeddedData.ReadInt32(2656))
            Case 2
                prefix = ChrW(EmbeddedData.ReadInt32(2660))
            Case 3
                prefix = ChrW(EmbeddedData.ReadInt32(2664))
            Case Else
                Throw New DetailedResolverException(StringResources.ReadString(4443), StringResources.ReadString(4815), value, StringResources.ReadString(4856))
        End Select
        Dim text As String
        Dim number As ULong = value And CULng(EmbeddedData.ReadInt64(2668))
        ' The masked number must lie within the same kind of EmbeddedData bounds as on parse.
        If number < CULng(EmbeddedData.ReadInt32(2676)) Or CULng(EmbeddedData.ReadInt64(2680)) < number Then
            Throw New DetailedResolverException(StringResources.ReadString(4443), StringResources.ReadString(4815), value, StringResources.ReadString(4917))
        End If
        ' Numbers below a threshold are padded with a format string. Larger ones use plain
        ' ToString, with one leading character swapped for a resource string, mirroring the
        ' substitution in ParseEncodedValue.
        If Decimal.Compare(New Decimal(number), New Decimal(CLng(EmbeddedData.ReadInt32(2688)))) < EmbeddedData.ReadInt32(2692) Then
            text = CStr(prefix) & number.ToString(StringResources.ReadString(5010))
        Else
            text = number.ToString()
            If AscW(text.Chars(EmbeddedData.ReadInt32(2696))) = EmbeddedData.ReadInt32(2700) Then
                text = StringResources.ReadString(5025) & text.Substring(EmbeddedData.ReadInt32(2704))
            End If
            text = CStr(prefix) & text
        End If
        Return text
    End Function

    Protected Shared Function IsValidDate(dateBits As UShort) As Boolean
        Dim valid As Boolean = EmbeddedData.ReadInt32(2708) <> 0
        Try
            DecodeDate(dateBits)
            valid = EmbeddedData.ReadInt32(2712) <> 0
        Catch ex As Exception
            valid = EmbeddedData.ReadInt32(2716) <> 0
        End Try
        Return valid
    End Function

    Protected Shared Function EncodeDate(issueDateValue As DateTime) As UShort
        ' Dates outside the two stored bounds throw OffsetResolverException, which carries those
        ' bounds.
        If DateTime.Compare(issueDateValue, New DateTime(EmbeddedData.ReadInt64(2720))) < EmbeddedData.ReadInt32(2728) Or DateTime.Compare(New DateTime(EmbeddedData.ReadInt64(2732)), issueDateValue) < EmbeddedData.ReadInt32(2740) Then
            Throw New OffsetResolverException(StringResources.ReadString(4443), StringResources.ReadString(2658), issueDateValue, New DateTime(EmbeddedData.ReadInt64(2744)), New DateTime(EmbeddedData.ReadInt64(2752)))
        End If
        Dim dayOfYear As Integer
        Dim year As Integer = issueDateValue.Year
        dayOfYear = issueDateValue.DayOfYear
        ' The year offset goes in the high bits and the day of year in the low bits. CUShort
        ' throws if the packed value exceeds 65535.
        Return CUShort(((year - EmbeddedData.ReadInt32(2760)) << EmbeddedData.ReadInt32(2764)) Or dayOfYear)
    End Function

    Protected Shared Function DecodeDate(dateBits As UShort) As DateTime
        Dim result As DateTime
        Dim dayOfYear, year As Integer
        Dim yearOffset As Integer = dateBits >> EmbeddedData.ReadInt32(2768)
        year = EmbeddedData.ReadInt32(2772) + yearOffset
        dayOfYear = dateBits And EmbeddedData.ReadInt32(2776)
        ' The day-of-year limit is chosen by whether the decoded year is a leap year, so a day
        ' value valid in a leap year is rejected in other years.
        If dayOfYear > CInt(IIf(DateTime.IsLeapYear(year), EmbeddedData.ReadInt32(2780), EmbeddedData.ReadInt32(2784))) Then
            Throw New DetailedResolverException(StringResources.ReadString(4443), StringResources.ReadString(5028), dateBits, StringResources.ReadString(5067))
        End If
        Dim firstDay As DateTime = New DateTime(year, EmbeddedData.ReadInt32(2788), EmbeddedData.ReadInt32(2792))
        ' Counts from a start date in the decoded year, built from EmbeddedData month and day
        ' values, adding the day-of-year minus an offset.
        result = firstDay.AddDays(CDbl(dayOfYear - EmbeddedData.ReadInt32(2796)))
        ' The decoded date is range-checked again, since offset bits can name a year beyond the
        ' allowed span.
        If result.CompareTo(New DateTime(EmbeddedData.ReadInt64(2800))) < EmbeddedData.ReadInt32(2808) OrElse result.CompareTo(New DateTime(EmbeddedData.ReadInt64(2812))) > EmbeddedData.ReadInt32(2820) Then
            Throw New OffsetResolverException(StringResources.ReadString(4443), StringResources.ReadString(2658), dateBits, New DateTime(EmbeddedData.ReadInt64(2824)), New DateTime(EmbeddedData.ReadInt64(2832)))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Defines all eight 3-bit values from 0 to 7; the declaration order does not affect the
    ''' values.
    ''' </summary>
    Public Shadows Enum Partition As Byte
        NoPartition = 0
        PartitionOne = 1
        PartitionTwo = 2
        PartitionThree = 3
        PartitionSeven = 7
        PartitionFour = 4
        PartitionFive = 5
        PartitionSix = 6
    End Enum

    ''' <summary>
    ''' Also covers 0 to 7. ValidateFilter narrows the accepted range to its EmbeddedData bounds.
    ''' </summary>
    Public Enum FilterKind As Byte
        NoFilter = 0
        FilterOne = 1
        FilterTwo = 2
        FilterThree = 3
        FilterFour = 4
        FilterFive = 5
        FilterSix = 6
        FilterSeven = 7
    End Enum
End Class
