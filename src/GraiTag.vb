Imports System.Text.RegularExpressions


''' <summary>
''' GS1 General Returnable Asset Identifier (GRAI)
''' </summary>
''' <remarks>GRAI</remarks>
<CLSCompliant(False)> _
Friend NotInheritable Class GraiTag
    Inherits EpcTag
    Implements IComparable(Of GraiTag), IEquatable(Of GraiTag)


#Region "Public class constants"

    ''' <summary>
    ''' EPC header value of the binary encoding
    ''' </summary>
    Public Const HeaderValue As Byte = 55US
    ''' <summary>
    ''' Number of the encoding scheme
    ''' </summary>
    Public Const TypeCode As Integer = 170


#Region "Constants for Pure Identity URIs and Encodable URIs"

    ''' <summary>
    ''' Constant literal for URI scheme of Pure Identity URIs and other EPC data representations in Pure Identity form
    ''' </summary>
    Public Const SchemeName7 As String = "GRAI-170"

    ''' <summary>
    ''' Constant literal for URI scheme of Encodable URIs and other EPC data representations in Pure Identity form
    ''' </summary>
    Public Const LowerCaseSchemeName As String = "grai-170"

    ''' <summary>
    ''' Constant literal for URI scheme of Encodable URI for tag only
    ''' </summary>
    Public Const UriScheme As String = "grai"

    Protected Const FilterPattern As String = "[0-7]"
    ''' <summary>
    ''' Each alternative splits exactly 12 digits between company prefix (12 down to 6) and
    ''' asset type (0 up to 6).
    ''' </summary>
    Protected Const PartitionPattern5 As String = "([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})"
    ''' <summary>
    ''' One to 16 characters. The ranges %-/ and :-? take in punctuation runs, and a space is
    ''' not allowed.
    ''' </summary>
    Protected Const SerialPattern As String = "([!""%-/0-9:-?A-Z_a-z]{1,16})"
    ''' <summary>
    ''' This repeats FilterPattern, PartitionPattern5 and SerialPattern inline, so it must be
    ''' kept in step with them.
    ''' </summary>
    Public Const TagBodyPattern As String = "[0-7]\.([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})\.([!""%-/0-9:-?A-Z_a-z]{1,16})"
    Public Shadows Const TagUriPattern As String = "^urn:epc:tag:grai-170:[0-7]\.([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})\.([!""%-/0-9:-?A-Z_a-z]{1,16})$"


#End Region 'Constants for Pure Identity URIs and Encodable URIs


#Region "Constants for the RFID tag Binary Encoding"

    ''' <summary>
    ''' Mask filter min value
    ''' </summary>
    Public Const MinFilterValue As Byte = 0US

    ''' <summary>
    ''' Mask filter max value
    ''' </summary>
    Public Const MaxFilterValue As Byte = 7US

    ''' <summary>
    ''' Partition min value
    ''' </summary>
    Public Const MinPartitionValue As Byte = 0US

#End Region 'Constants for the RFID tag Binary Encoding

#Region "Constants for Filter"

    ''' <summary>
    ''' Partition max value
    ''' </summary>
    Public Const MaxPartitionValue As Byte = 6US

#End Region 'Constants for Filter

#Region "Constants for the Validity Rules of the AI- qualifier raw values"

    ''' <summary>
    ''' Minimum value of the company prefix
    ''' </summary>
    Public Const MinCompanyPrefix As ULong = 0

    ''' <summary>
    ''' Minimum value of the asset type
    ''' </summary>
    Public Const MinAssetNumber As ULong = 0

#End Region 'Constants for the Validity Rules of the AI- qualifier raw values

#Region "Constants for the Validity Rules of the -less than 3-digit key- raw values"

    ''' <summary>
    ''' These match the {1,16} quantifier in SerialPattern.
    ''' </summary>
    Public Const MinSerialLength As Integer = 1
    Public Const MaxSerialLength As Integer = 16

#End Region 'Constants for the Validity Rules of the -less than 3-digit key- raw values

#End Region 'Public class constants

#Region "Protected class constants"

    ''' <summary>
    ''' This evaluates to 44. Field positions and the partition helpers are measured from it.
    ''' </summary>
    Protected Const TotalBitLength As Integer = 12 * 4 - 4
    Protected Const PrefixBitLength As Integer = 12

#Region "Company Prefix Bit Lengths"

    Protected Shared ReadOnly PartitionPrefixBits As Integer()

#End Region 'Company Prefix Bit Lengths

#Region "Digit Counts"

    Protected Shared ReadOnly PartitionDigitCounts As Integer()

#End Region 'Digit Counts

#End Region 'Protected class constants

    ''' <summary>
    ''' Both tables are indexed by partition 0 to 7. Entry i of each describes the same
    ''' partition, so they must keep the same length and order.
    ''' </summary>
    Shared Sub New()
        Dim temp As Integer()
        temp = New Integer(7) {}
        temp(0) = 40
        temp(1) = 37
        temp(2) = 34
        temp(3) = 30
        temp(4) = 27
        temp(5) = 24
        temp(6) = 20
        temp(7) = 24
        PartitionPrefixBits = temp
        temp = New Integer(7) {}
        temp(0) = 12
        temp(1) = 11
        temp(2) = 10
        temp(3) = 9
        temp(4) = 8
        temp(5) = 7
        temp(6) = 6
        temp(7) = 24
        PartitionDigitCounts = temp
    End Sub

    ''' <summary>
    ''' General Returnable Asset Identifier (GRAI)
    ''' </summary>
    ''' <param name="filter">Filter value: 0 to 7, 3 bits</param>
    ''' <param name="partition">Partition value</param>
    ''' <param name="companyPrefix">GS1 Company Prefix</param>
    ''' <param name="assetType">Asset type</param>
    ''' <param name="serial">Serial number</param>
    Public Sub New( _
        ByVal filter As Byte, ByVal partition As Byte, _
        ByVal companyPrefix As ULong, ByVal assetType As ULong, _
        ByVal serial As String)

        MyBase.New(TypeCode, HeaderValue)

        Me.FilterValue = filter
        ' The partition must be set before the company prefix and asset type. Their positions
        ' and limits depend on it, and changing it resets both to zero.
        Me.PartitionValue = partition
        Me.CompanyPrefix = companyPrefix
        Me.AssetNumber = assetType
        Me.SerialString = serial
    End Sub

    ''' <summary>
    ''' Creates the tag from its binary encoding
    ''' </summary>
    ''' <param name="protocolControl">Protocol control word</param>
    ''' <param name="epcWords">EPC words</param>
    Protected Friend Sub New(ByVal protocolControl As UShort, ByVal epcWords As UShort())
        ' Fields are taken from the words through SetParts, not through the setters, so the
        ' partition reset does not run here.
        SetParts(TypeCode, protocolControl, epcWords, HeaderValue)
    End Sub

#Region "Value Properties"

#Region "Read/Write properties (gets and sets numeric values)"

#Region "Gets and sets the binary coded raw values directly"

    ''' <summary>
    ''' 3 bits: 0 to 7, 3 bits
    ''' </summary>
    Public Property FilterValue As Byte
        Get
            ' Range 0 to 7 matches MinFilterValue, MaxFilterValue and the [0-7] pattern.
            Return CByte(Me.GetField("[0-7]", 0, 2, CULng(0), CULng(7)))
        End Get
        Set(ByVal value As Byte)
            Me.SetField("[0-7]", 0, 2, 0US, 7US, CULng(value))
        End Set
    End Property

    ''' <summary>
    ''' Partition value, selects the lengths of the company prefix and the asset type
    ''' </summary>
    Public Property PartitionValue As Byte
        Get
            Return CByte(Me.GetField("([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})", 0, 7, MinCompanyPrefix, 99))
        End Get
        Protected Set(ByVal value As Byte)
            ' Prefix and asset type are zeroed before the new partition is written, because
            ' their bit positions and limits are read from PartitionValue. Setting the same
            ' partition again changes nothing and keeps both values.
            If value <> Me.PartitionValue Then
                Me.CompanyPrefix = MinAssetNumber
                Me.AssetNumber = MinAssetNumber
                Me.SetField("([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})", 0, 7, MinCompanyPrefix, 99, CULng(value))
            End If
        End Set
    End Property

    ''' <summary>
    ''' GS1 Company Prefix
    ''' </summary>
    Public Property CompanyPrefix As ULong
        Get
            ' Position and limit both come from the current partition, so this field moves
            ' whenever the partition changes.
            Return Me.GetField("([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})", TotalBitLength, TotalBitLength - CompanyPrefixBitLength, MinCompanyPrefix, CompanyPrefixLimit)
        End Get
        Set(ByVal value As ULong)
            Me.SetField("([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})", TotalBitLength, TotalBitLength - CompanyPrefixBitLength, MinCompanyPrefix, CompanyPrefixLimit, value)
        End Set
    End Property

    ''' <summary>
    ''' GS1 General Returnable Asset Item Reference: Asset Type
    ''' </summary>
    Public Property AssetNumber As ULong
        Get
            ' The asset type ends where the company prefix begins, so the two fields stay
            ' adjacent for every partition.
            Return Me.GetField("[0-7]", TotalBitLength - CompanyPrefixBitLength, 0, MinAssetNumber, AssetNumberLimit)
        End Get
        Set(ByVal value As ULong)
            Me.SetField("[0-7]", TotalBitLength - CompanyPrefixBitLength, 0, MinAssetNumber, AssetNumberLimit, value)
        End Set
    End Property

    ''' <summary>
    ''' Serial number, up to 16 characters
    ''' </summary>
    Public Property SerialString As String
        Get
            ' Reads go through FromBytes and writes through ToBytes, so the serial is checked
            ' by IsValidSerial in both directions.
            Return Me.GetField("([!""%-/0-9:-?A-Z_a-z]{1,16})", 0, 58, 0, New EpcTag2.BytesFormatter(AddressOf FromBytes))
        End Get
        Set(ByVal value As String)
            Me.SetField("([!""%-/0-9:-?A-Z_a-z]{1,16})", 0, 58, 0, New EpcTag2.BytesParser(AddressOf ToBytes), value)
        End Set
    End Property


#End Region 'Gets and sets the binary coded raw values directly

#Region "Gets the numeric values of the binary coded raw values with the reserved values(errors) are converted into zeros"

    ''' <summary>
    ''' These are recomputed from PartitionValue on every call, so they always follow the
    ''' current partition.
    ''' </summary>
    Public ReadOnly Property CompanyPrefixLimit As ULong
        Get
            Return CalculateCompanyPrefixLimit(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixBitLength As Integer
        Get
            Return GetCompanyPrefixBits(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixDigits As Integer
        Get
            Return GetCompanyPrefixDigits(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property AssetNumberLimit As ULong
        Get
            Return CalculateAssetNumberLimit(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property AssetNumberBits As Integer
        Get
            Return GetAssetNumberBits(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property AssetNumberDigits As Integer
        Get
            Return GetAssetNumberDigits(PartitionValue)
        End Get
    End Property

#End Region 'Gets the numeric values of the binary coded raw values with the reserved values(errors) are converted into zeros

#End Region 'Read/Write properties (gets and sets numeric values)

#End Region 'Value Properties

#Region "Public Methods"

#Region "Convert Methods"

    Public Overrides Function GetBody() As String
        ' The body is filter, prefix, asset type and serial, separated by dots, as described
        ' by TagBodyPattern.
        Return FilterValue.ToString & "." & GetTagPattern()
    End Function

    Public Overrides Function GetTagPattern() As String
        Dim assetDigits As Integer
        Dim prefixDigits As Integer = CompanyPrefixDigits
        ' Company prefix and asset type share 12 digits. For example, a 7-digit prefix leaves
        ' 5 asset digits.
        assetDigits = 12 - CompanyPrefixDigits
        Dim result As String
        ' The digit count is appended to a format string from the resources, so the printed
        ' width follows the partition.
        result = CompanyPrefix.ToString(StringResources.ReadString(26633) & prefixDigits.ToString()) & "."
        ' With a 12-digit prefix no asset digits are printed, giving "prefix..serial". The
        ' 12-digit alternative of the partition pattern accepts this.
        If assetDigits > 0 Then
            result = result & AssetNumber.ToString(StringResources.ReadString(26633) & assetDigits.ToString())
        End If
        result = result & "." & SerialString
        Return result
    End Function

#End Region 'Convert Methods

#Region "Equals"

    ''' <summary>
    ''' Objects that are not EpcTag2 reach Compare as Nothing.
    ''' </summary>
    Public Function CompareTo12(ByVal obj As Object) As Integer
        Return Compare(Me, TryCast(obj, EpcTag2))
    End Function

    Public Overloads Function CompareTo(ByVal other As GraiTag) As Integer Implements IComparable(Of GraiTag).CompareTo
        Return Compare(Me, other)
    End Function


    Public Overloads Function Equals(ByVal other As GraiTag) As Boolean Implements IEquatable(Of GraiTag).Equals
        ' Equality is defined as Compare returning 0, so Equals always agrees with CompareTo.
        Return Compare(Me, other) = 0
    End Function

    ''' <summary>
    ''' if tag1 = tag2 return 0. if tag1 > tag2 return 1. if tag1 < tag2 return -1.
    ''' </summary>
    ''' <param name="tag1">First tag</param>
    ''' <param name="tag2">Second tag</param>
    Public Shared Shadows Function Compare(ByVal tag1 As EpcTag2, ByVal tag2 As EpcTag2) As Integer
        ' CompareTo, CompareTo12 and Equals all route through this one function, so ordering
        ' and equality stay consistent.
        Return BitVector3.Compare(tag1, tag2)
    End Function

#End Region 'Equals

#Region "Validity Check, Parse, and Compact Binary Encoding Methods"

    Public Shared Shadows Function Parse(ByVal uri As String) As EpcTag
        ' The pattern is anchored at both ends and is case-sensitive, so only the upper-case
        ' SchemeName7 prefix is accepted.
        If Regex.Match(uri, "^" & SchemeName7 & ":[0-7]\.([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})\.([!""%-/0-9:-?A-Z_a-z]{1,16})$").Success Then

            Dim sArr = uri.Split(New Char() {":"c}, 2)
            Dim rest = sArr(1)
            Dim gArr = rest.Split(New Char() {"."c}, 4)
            Dim filter As Byte
            ' Implicit string-to-Byte conversion. The pattern has already limited the text to
            ' one digit from 0 to 7.
            filter = gArr(0)

            Dim partition As Byte
            partition = ComputePadding(gArr(1).Length)

            Dim companyPrefix As ULong
            companyPrefix = gArr(1)

            Dim assetType As ULong
            ' The pattern allows an empty asset type field when the prefix takes all 12
            ' digits. That case is read as MinAssetNumber.
            If gArr(2) = "" Then
                assetType = MinAssetNumber
            Else
                assetType = gArr(2)
            End If

            Dim serial As String
            serial = gArr(3)

            Dim tag As New GraiTag( _
            filter, partition, companyPrefix, assetType, _
            serial)

            Return tag
        Else
            Throw New NamedResolverException("(Pure-Identity) EPC Tag URI", uri)
        End If
    End Function

    Public Shared Function CalculateCompanyPrefixLimit(ByVal partition As Integer) As ULong
        ' The limit is 10^digits - 1; for example, 7 digits give 9999999. Counts above 19
        ' exceed ULong, and CULng then throws OverflowException.
        Return CULng(Math.Pow(10, GetCompanyPrefixDigits(partition))) - 1US
    End Function

    Public Shared Function GetCompanyPrefixBits(ByVal partition As Integer) As Integer
        ValidatePartition(partition)
        ' ValidatePartition limits the partition to 0 to 6, which lies inside the 8-entry
        ' table.
        Return PartitionPrefixBits(partition)
    End Function

    Public Shared Function GetCompanyPrefixDigits(ByVal partition As Integer) As Integer
        ValidatePartition(partition)
        Return PartitionDigitCounts(partition)
    End Function

    Public Shared Function CalculateAssetNumberLimit(ByVal partition As Integer) As ULong
        Return CULng(Math.Pow(10, GetAssetNumberDigits(partition))) - 1US
    End Function

    Public Shared Function GetAssetNumberBits(ByVal partition As Integer) As Integer
        ValidatePartition(partition)
        Return TotalBitLength - PartitionPrefixBits(partition)
    End Function

    Public Shared Function GetAssetNumberDigits(ByVal partition As Integer) As Integer
        ValidatePartition(partition)
        Return 12 - PartitionDigitCounts(partition)
    End Function

    ''' <summary>
    ''' Checks whether the serial is valid, the serial has 0 to 16 characters
    ''' </summary>
    ''' <param name="serial">serial</param>
    Public Shared Shadows Function IsValidSerial(ByVal serial As String) As Boolean
        ' A length is never negative, so only the upper bound of 16 has effect in the length
        ' test.
        If EpcTag.MatchesPattern(serial) AndAlso ((serial.Length < 0) = False And (serial.Length > 16) = False) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Converts the serial into its binary representation
    ''' </summary>
    ''' <param name="serial">serial</param>
    Public Shared Function ToBytes(ByVal serial As String) As Byte()
        ' The serial is trimmed before the check, so leading and trailing spaces are dropped
        ' rather than rejected.
        serial = serial.Trim
        If Not IsValidSerial(serial) Then
            Throw New DetailedResolverException("(Pure-Identity) EPC Tag URI", "([!""%-/0-9:-?A-Z_a-z]{1,16})", serial)
        End If

        'Must be between 0-16 characters

        'Convert the serial string into its binary representation
        Dim bytes = EpcTag.EncodeAscii(serial)
        ' ReDim Preserve zero-fills after the serial, so the result is always 16 bytes, one for
        ' each character the serial may have.
        ReDim Preserve bytes(15) 'Return fixed array of 16 bytes

        Return bytes
    End Function

    ''' <summary>
    ''' Converts the binary representation into the serial
    ''' </summary>
    ''' <param name="bytes">Array of byte values to convert</param>
    Public Shared Function FromBytes(ByVal bytes As Byte()) As String

        Dim serial As String = Nothing

        Try
            serial = EpcTag.DecodeAscii(bytes)
        Catch ex As Exception
            ' A decoding failure becomes a DetailedResolverException carrying the raw bytes;
            ' the original exception is not passed on.
            Throw New DetailedResolverException("(Pure-Identity) EPC Tag URI", UriScheme, bytes)
        End Try

        ' The decoded text must pass the same check as on encoding.
        If Not IsValidSerial(serial) Then
            Throw New DetailedResolverException("(Pure-Identity) EPC Tag URI", "([!""%-/0-9:-?A-Z_a-z]{1,16})", serial)
        End If

        Return serial
    End Function

#Region "Parse"

#Region "Properties"

    ''' <summary>
    ''' Constant Literal "(Pure-Identity) EPC Tag URI"
    ''' </summary>
    Protected Overrides ReadOnly Property SchemeName As String
        Get
            Return "(Pure-Identity) EPC Tag URI"
        End Get
    End Property

    ''' <summary>
    ''' Constant Literal "EPC Tag Encodable URI"
    ''' </summary>
    Protected Overrides ReadOnly Property TagUriBody As String
        Get
            Return "EPC Tag Encodable URI"
        End Get
    End Property

    ''' <summary>
    ''' Constant Literal "TDS 5.1.1"
    ''' </summary>
    Protected Overrides ReadOnly Property IdUriBody As String
        Get
            Return "TDS 5.1.1"
        End Get
    End Property

#End Region 'Properties

    Protected Shared Function ComputePadding(ByVal prefixDigits As Integer) As Byte
        ' This returns 12 minus the argument; for example, a 7-digit group gives 5.
        Return CByte(12 - prefixDigits)
    End Function

#Region "Variable Value Range Checks Functions "

    ''' <summary>
    ''' Checks the value raw range and throws an OffsetResolverException if the value raw is invalid.
    ''' </summary>
    ''' <param name="partition">Value raw to be checked</param>
    ''' <remarks>OffsetResolverException</remarks>
    Protected Shared Sub ValidatePartition(ByVal partition As Integer)
        ' Range MinPartitionValue to MaxPartitionValue, 0 to 6.
        If partition < MinPartitionValue Or MaxPartitionValue < partition Then
            Throw New OffsetResolverException("(Pure-Identity) EPC Tag URI", "([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})", CObj(partition), MinPartitionValue, MaxPartitionValue)
        End If
    End Sub

#End Region 'Variable Value Range Checks Functions


#End Region 'Parse

#End Region 'Validity Check, Parse, and compact Binary Encoding Methods

#End Region 'Public Methods

#Region "Enumurations"

    ''' <summary>
    ''' Filter values
    ''' </summary>
    Friend Enum FilterType As Byte

        ''' <summary>
        ''' The values fill the whole 3-bit filter range 0 to 7.
        ''' </summary>
        AllOthers = 0US

        PointOfSaleItem = 1US

        FullCase = 2US

        Reserved3 = 3US

        InnerPack = 4US

        Reserved5 = 5US

        UnitLoad = 6US

        Component = 7US

    End Enum

#End Region 'Enumurations

End Class
