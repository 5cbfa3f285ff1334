Imports System.Text.RegularExpressions

''' <summary>
''' Represents the SSCC-96 identifier.
''' </summary>
<CLSCompliant(False)> _
Friend NotInheritable Class Sscc96Tag
    Inherits EpcTag
    Implements IComparable(Of Sscc96Tag), IEquatable(Of Sscc96Tag)

#Region "Constants"

    ''' <summary>
    ''' Defines the TDS binary encoding header that identifies this scheme.
    ''' </summary>
    Public Const SsccHeader As Byte = 49

    ''' <summary>
    ''' Defines the TDS binary encoding length for this scheme (in bits).
    ''' </summary>
    Public Const TagLength As Integer = 96

    ''' <summary>
    ''' The display name of this tag type.
    ''' </summary>
    Public Const TagTypeName As String = "SSCC-96"

    ''' <summary>
    ''' The scheme string value used in the tag URI format.
    ''' </summary>
    Public Const UriTagTypeName As String = "sscc-96"

    ''' <summary>
    ''' The scheme string value used in the identity URI format.
    ''' </summary>
    Public Const UriTagName As String = "sscc"

    ''' <summary>
    ''' The pattern for the filter value.
    ''' </summary>
    Protected Const FilterPattern As String = "[0-7]"

    ''' <summary>
    ''' The pattern for the company prefix and serial reference.
    ''' </summary>
    Protected Const CompanyPrefixPattern3 As String = "([0-9]{12}\.[0-9]{5}|[0-9]{11}\.[0-9]{6}|[0-9]{10}\.[0-9]{7}|[0-9]{9}\.[0-9]{8}|[0-9]{8}\.[0-9]{9}|[0-9]{7}\.[0-9]{10}|[0-9]{6}\.[0-9]{11})"

    ''' <summary>
    ''' The pattern for the filter value, company prefix and serial reference.
    ''' </summary>
    Public Const PureIdentityPattern As String = "[0-7]\.([0-9]{12}\.[0-9]{5}|[0-9]{11}\.[0-9]{6}|[0-9]{10}\.[0-9]{7}|[0-9]{9}\.[0-9]{8}|[0-9]{8}\.[0-9]{9}|[0-9]{7}\.[0-9]{10}|[0-9]{6}\.[0-9]{11})"

    ''' <summary>
    ''' The pattern for a complete tag URI of this scheme.
    ''' </summary>
    Public Const UriPattern As String = "^urn:epc:tag:sscc-96:[0-7]\.([0-9]{12}\.[0-9]{5}|[0-9]{11}\.[0-9]{6}|[0-9]{10}\.[0-9]{7}|[0-9]{9}\.[0-9]{8}|[0-9]{8}\.[0-9]{9}|[0-9]{7}\.[0-9]{10}|[0-9]{6}\.[0-9]{11})$"

    ''' <summary>
    ''' Defines the minimum value for the filter value.
    ''' </summary>
    Public Const FilterOffset As Byte = &H0

    ''' <summary>
    ''' Defines the maximum value for the filter value.
    ''' </summary>
    Public Const FilterWidth As Byte = &H7

    ''' <summary>
    ''' Defines the minimum value for the partition value.
    ''' </summary>
    Public Const PartitionOffset As Byte = &H0

    ''' <summary>
    ''' Defines the maximum value for the partition value.
    ''' </summary>
    Public Const PartitionWidth As Byte = &H6

    ''' <summary>
    ''' Defines the minimum value for the company prefix.
    ''' </summary>
    Public Const ZeroPrefixMinimum As ULong = &H0US

    Public Const ZeroSerialMinimum As ULong = &H0US

    Public Const ZeroPrefixMaximum As ULong = &H0US

    Public Const ZeroSerialMaximum As ULong = &H0US

#End Region

#Region "Fields"

    Protected Const SerialWidthLimit As Integer = 58

    Protected Const CompanyWidthLimit As Integer = 17

    ''' <summary>
    ''' Represents the number of bits used to encode the company prefix for each partition value.
    ''' </summary>
    Protected Shared ReadOnly PartitionPrefixBits As Integer()

    ''' <summary>
    ''' Represents the number of digits in the company prefix for each partition value.
    ''' </summary>
    Protected Shared ReadOnly PartitionPrefixDigits As Integer()


#End Region

#Region "Constructors"

    Shared Sub New()
        ' Both lookup tables are built once per type and indexed by partition value. Every
        ' access goes through ValidatePartition first.
        Dim e As Integer() = New Integer(EmbeddedData.ReadInt32(15656) - 1) {}
        e(EmbeddedData.ReadInt32(15660)) = EmbeddedData.ReadInt32(15664)
        e(EmbeddedData.ReadInt32(15668)) = EmbeddedData.ReadInt32(15672)
        e(EmbeddedData.ReadInt32(15676)) = EmbeddedData.ReadInt32(15680)
        e(EmbeddedData.ReadInt32(15684)) = EmbeddedData.ReadInt32(15688)
        e(EmbeddedData.ReadInt32(15692)) = EmbeddedData.ReadInt32(15696)
        e(EmbeddedData.ReadInt32(15700)) = EmbeddedData.ReadInt32(15704)
        e(EmbeddedData.ReadInt32(15708)) = EmbeddedData.ReadInt32(15712)
        PartitionPrefixBits = e
        ' This second table must line up entry for entry with PartitionPrefixBits, since both
        ' are indexed by the same partition.
        e = New Integer(EmbeddedData.ReadInt32(15716) - 1) {}
        e(EmbeddedData.ReadInt32(15720)) = EmbeddedData.ReadInt32(15724)
        e(EmbeddedData.ReadInt32(15728)) = EmbeddedData.ReadInt32(15732)
        e(EmbeddedData.ReadInt32(15736)) = EmbeddedData.ReadInt32(15740)
        e(EmbeddedData.ReadInt32(15744)) = EmbeddedData.ReadInt32(15748)
        e(EmbeddedData.ReadInt32(15752)) = EmbeddedData.ReadInt32(15756)
        e(EmbeddedData.ReadInt32(15760)) = EmbeddedData.ReadInt32(15764)
        e(EmbeddedData.ReadInt32(15768)) = EmbeddedData.ReadInt32(15772)
        PartitionPrefixDigits = e
    End Sub

    ''' <summary>
    ''' Creates a new instance of the <see cref="Sscc96Tag"/> class.
    ''' </summary>
    ''' <param name="filter">The value for the "Filter Value" section of this SSCC.</param>
    ''' <param name="partition">The value for the "Partition" section of this SSCC.</param>
    ''' <param name="prefix">The company prefix value.</param>
    ''' <param name="serial">The value for the "Serial Reference" section of this SSCC.</param>
    Public Sub New(ByVal filter As Byte, ByVal partition As Byte, ByVal prefix As ULong, ByVal serial As ULong)
        MyBase.New(EmbeddedData.ReadInt32(15776), CByte(EmbeddedData.ReadInt32(15780)))

        ' Filter and partition must be set before prefix and serial. Setting the partition
        ' resets the prefix and serial, and their positions and maximum values are derived
        ' from the partition.
        Me.Filter3 = filter
        Me.Partition17 = partition
        ' CompanyPrefixBits is evaluated with the new partition here. An out-of-range
        ' partition therefore raises OffsetResolverException on this line, even though the
        ' partition write itself was accepted.
        Me.CompanyPrefix = prefix
        Me.SerialNumber = serial
        RawValue = CULng(EmbeddedData.ReadInt32(15784))
    End Sub

    ''' <summary>
    ''' Creates a new instance of the <see cref="Sscc96Tag"/> class.
    ''' </summary>
    ''' <param name="header">The header value for this tag.</param>
    ''' <param name="bytes">The raw bytes as stored on the tag.</param>
    Protected Friend Sub New(ByVal header As UShort, ByVal bytes As UShort())
        MyBase.New()
        ' The fields are loaded straight from the tag words. Partition-dependent properties
        ' read them lazily, so a stored partition is only checked when one of those properties
        ' is read.
        SetParts(EmbeddedData.ReadInt32(15788), header, bytes, CByte(EmbeddedData.ReadInt32(15792)))
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets the value for the "Filter Value" section of this SSCC.
    ''' </summary>
    Public Property Filter3() As Byte
        Get
            ' The filter sits at a fixed position, so reading or writing it does not depend on
            ' the partition.
            Return CByte(Me.GetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(15400), EmbeddedData.ReadInt32(15404), _
                    CULng(EmbeddedData.ReadInt32(15408)), CULng(EmbeddedData.ReadInt32(15412))))
        End Get
        Set(ByVal value As Byte)
            Me.SetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(15416), EmbeddedData.ReadInt32(15420), _
                    CULng(EmbeddedData.ReadInt32(15424)), CULng(EmbeddedData.ReadInt32(15428)), value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value for the "Partition" section of this SSCC.
    ''' </summary>
    ''' <remarks>
    ''' The partition value indicates the relative split of bits between the company prefix and serial reference 
    ''' values.
    ''' </remarks>
    Public Property Partition17() As Byte
        Get
            Return CByte(Me.GetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(15432), EmbeddedData.ReadInt32(15436), _
                    CULng(EmbeddedData.ReadInt32(15440)), CULng(EmbeddedData.ReadInt32(15444))))
        End Get
        Protected Set(ByVal value As Byte)
            ' Returning early when the partition is unchanged keeps the current prefix and
            ' serial, which the steps below would otherwise overwrite.
            If value = Partition17 Then Return

            ' Prefix and serial are reset while the old partition is still in place, so these
            ' writes use the old bit widths and positions before the split between the two
            ' fields moves.
            Me.CompanyPrefix = CULng(EmbeddedData.ReadInt32(15448))
            Me.SerialNumber = CULng(EmbeddedData.ReadInt32(15452))

            ' The partition is written last. From here on, CompanyPrefixBits and
            ' SerialMaxValue follow the new value, and every partition-dependent getter reads
            ' the fields at their new positions.
            Me.SetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(15456), EmbeddedData.ReadInt32(15460), _
                    CULng(EmbeddedData.ReadInt32(15464)), CULng(EmbeddedData.ReadInt32(15468)), value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the company prefix.
    ''' </summary>
    Public Property CompanyPrefix() As ULong
        Get
            ' The start of the prefix depends on CompanyPrefixBits, which reads the partition
            ' on every call. An invalid stored partition makes this getter throw
            ' OffsetResolverException.
            Return Me.GetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(15472), _
                    EmbeddedData.ReadInt32(15476) - CompanyPrefixBits, _
                    CULng(EmbeddedData.ReadInt32(15480)), CompanyPrefixMaxValue)
        End Get
        Set(ByVal value As ULong)
            Me.SetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(15484), _
                    EmbeddedData.ReadInt32(15488) - CompanyPrefixBits, CULng(EmbeddedData.ReadInt32(15492)), CompanyPrefixMaxValue, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the serial reference.
    ''' </summary>
    Public Property SerialNumber() As ULong
        Get
            ' The serial's position also moves with CompanyPrefixBits, so the prefix and
            ' serial stay next to each other whatever the partition is.
            Return Me.GetField(StringResources.ReadString(2690), EmbeddedData.ReadInt32(15496) - CompanyPrefixBits, _
                    EmbeddedData.ReadInt32(15500), CULng(EmbeddedData.ReadInt32(15504)), SerialMaxValue)
        End Get
        Set(ByVal value As ULong)
            Me.SetField(StringResources.ReadString(2690), EmbeddedData.ReadInt32(15508) - CompanyPrefixBits, _
                    EmbeddedData.ReadInt32(15512), CULng(EmbeddedData.ReadInt32(15516)), SerialMaxValue, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the raw value section of this SSCC.
    ''' </summary>
    Public Property RawValue() As ULong
        Get
            ' The raw section uses fixed positions and bounds that do not depend on the
            ' partition.
            Return Me.GetField(StringResources.ReadString(29700), EmbeddedData.ReadInt32(15520), EmbeddedData.ReadInt32(15524), CULng(EmbeddedData.ReadInt32(15528)), CULng(EmbeddedData.ReadInt32(15532)))
        End Get
        Protected Set(ByVal value As ULong)
            Me.SetField(StringResources.ReadString(29700), EmbeddedData.ReadInt32(15536), EmbeddedData.ReadInt32(15540), CULng(EmbeddedData.ReadInt32(15544)), CULng(EmbeddedData.ReadInt32(15548)), value)
        End Set
    End Property


#End Region

#Region "Computed Properties"

    ''' <summary>
    ''' Gets the maximum value for the company prefix for this partition value.
    ''' </summary>
    Public ReadOnly Property CompanyPrefixMaxValue() As ULong
        Get
            ' Each computed property reads the partition again on every access. None of them
            ' is cached, so they always match the bits currently stored.
            Return GetCompanyPrefixMaxValue(Partition17)
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of bits used to encode the company prefix for this partition value.
    ''' </summary>
    Public ReadOnly Property CompanyPrefixBits() As Integer
        Get
            Return GetCompanyPrefixBits(Partition17)
        End Get
    End Property

    ''' <summary>
    ''' Gets the total number of digits that can be stored in the company prefix value.
    ''' </summary>
    Public ReadOnly Property CompanyPrefixDigits() As Integer
        Get
            Return GetCompanyPrefixDigits(Partition17)
        End Get
    End Property

    ''' <summary>
    ''' Gets the maximum value for the serial reference for this partition value.
    ''' </summary>
    Public ReadOnly Property SerialMaxValue() As ULong
        Get
            Return GetSerialMaxValue(Partition17)
        End Get
    End Property


    ''' <summary>
    ''' Gets the number of bits used to encode the serial reference for this partition value.
    ''' </summary>
    Public ReadOnly Property SerialBits() As Integer
        Get
            Return GetSerialBits(Partition17)
        End Get
    End Property

    ''' <summary>
    ''' Gets the total number of digits that can be stored in the serial reference.
    ''' </summary>
    Public ReadOnly Property SerialDigits() As Integer
        Get
            Return GetSerialDigits(Partition17)
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Creates a string representation that conforms to the URI syntax.
    ''' </summary>
    Public Overrides Function GetBody() As String
        ' The body is the filter, a separator, then the prefix and serial from GetTagPattern.
        Return Filter3.ToString() & StringResources.ReadString(2903) & GetTagPattern()
    End Function

    ''' <summary>
    ''' Creates a String representation of this value, excluding the filter value.
    ''' </summary>
    Public Overrides Function GetTagPattern() As String
        Dim length As Integer = Me.CompanyPrefixDigits
        Dim items As Integer = EmbeddedData.ReadInt32(15552) - Me.CompanyPrefixDigits

        ' Each number is padded to its digit count so leading zeros survive. The serial width
        ' is a stored total minus the prefix digits, so the two widths move together with the
        ' partition.
        Return Me.CompanyPrefix.ToString(StringResources.ReadString(26633) & length.ToString()) _
            & StringResources.ReadString(2903) _
            & Me.SerialNumber.ToString(StringResources.ReadString(26633) & items.ToString())
    End Function

    ''' <summary>
    ''' Compares this value to another object.
    ''' </summary>
    ''' <param name="obj">The object that this object should be compared to.</param>
    ''' <returns>0 if and only if the values are exactly the same.</returns>
    Public Function CompareWithObject(ByVal obj As Object) As Integer
        ' TryCast yields Nothing for objects that are not EpcTag2, and that Nothing is passed
        ' on to the comparison unchanged.
        Return CompareTags(Me, TryCast(obj, EpcTag2))
    End Function

    ''' <summary>
    ''' Compares this value to another SSCC.
    ''' </summary>
    ''' <param name="other">The object that this object should be compared to.</param>
    ''' <returns>0 if and only if the values are exactly the same.</returns>
    Public Overloads Function CompareTo(ByVal other As Sscc96Tag) As Integer Implements IComparable(Of Sscc96Tag).CompareTo
        Return CompareTags(Me, other)
    End Function

    ''' <summary>
    ''' Indicates whether or not the current EPC is equal to another EPC.
    ''' </summary>
    ''' <param name="other">The EPC to compare to.</param>
    Public Overloads Function Equals(ByVal other As Sscc96Tag) As Boolean Implements IEquatable(Of Sscc96Tag).Equals
        ' Equality holds only when the comparison result equals the stored value, so Equals
        ' and CompareTo always agree.
        Return CompareTags(Me, other) = EmbeddedData.ReadInt32(15556)
    End Function

    ''' <summary>
    ''' Compares two tag values.
    ''' </summary>
    Public Shared Function CompareTags(ByVal first As EpcTag2, ByVal second As EpcTag2) As Integer
        ' Both overloads and Equals route through here, so tag ordering and equality are
        ' defined in one place.
        Return BitVector3.Compare(first, second)
    End Function

    ''' <summary>
    ''' Parses the input string and returns a tag representing the data in the string.
    ''' </summary>
    ''' <param name="input">The string to convert.</param>
    ''' <exception cref="NamedResolverException">Thrown when the string cannot be parsed.</exception>
    Public Shared Function ParseUri(ByVal input As String) As EpcTag
        ' Input is checked against the stored pattern before any splitting. The indexing and
        ' conversions below only run on text that passed this check. Regex.Match throws
        ' ArgumentNullException when the input is Nothing.
        If Not Regex.Match(input, StringResources.ReadString(32055)).Success Then
            Throw New NamedResolverException(StringResources.ReadString(26479), input)
        End If

        ' The separator arrays are built from stored values. The first split isolates the body
        ' and the second splits it into filter, prefix and serial parts.
        Dim separators As Char() = New Char(EmbeddedData.ReadInt32(15560) - 1) {}
        separators(EmbeddedData.ReadInt32(15564)) = ChrW(EmbeddedData.ReadInt32(15568))
        Dim parts As String() = input.Split(separators)
        Dim body As String = parts(EmbeddedData.ReadInt32(15572))
        separators = New Char(EmbeddedData.ReadInt32(15576) - 1) {}
        separators(EmbeddedData.ReadInt32(15580)) = ChrW(EmbeddedData.ReadInt32(15584))
        Dim companyPart As String() = body.Split(separators)

        Dim filter As Byte = CByte(companyPart(EmbeddedData.ReadInt32(15588)))
        ' The partition is not read from the text. It is derived from the digit count of a
        ' part, which is why GetTagPattern must keep the zero padding for the text to
        ' round-trip.
        Dim partition As Byte = GetSerialPadLength(companyPart(EmbeddedData.ReadInt32(15592)).Length)

        Dim company As ULong = CULng(companyPart(EmbeddedData.ReadInt32(15596)))
        Dim serial As ULong = CULng(companyPart(EmbeddedData.ReadInt32(15600)))

        ' An inconsistent digit count surfaces here as OffsetResolverException, raised when
        ' the constructor sets the prefix.
        Return New Sscc96Tag(filter, partition, company, serial)
    End Function

    ''' <summary>
    ''' Gets the maximum value for the "company prefix" value in this SSCC.
    ''' </summary>
    ''' <param name="partitionValue">The current value for the partition.</param>
    ''' <returns>The maximum value for the current partition.</returns>
    ''' <exception cref="OffsetResolverException">Thrown if the partition value is out of range.</exception>
    Public Shared Function GetCompanyPrefixMaxValue(ByVal partitionValue As Integer) As ULong
        ' GetCompanyPrefixDigits validates the partition first, so an out-of-range partition
        ' throws before Math.Pow runs. Math.Pow returns a Double, which CULng rounds to a
        ' ULong.
        Return CULng(Math.Pow(EmbeddedData.ReadDouble(15604), CDbl(GetCompanyPrefixDigits(partitionValue)))) - CULng(EmbeddedData.ReadInt32(15612))
    End Function

    ''' <summary>
    ''' Returns the number of bits to encode the Company Prefix for the specified partition.
    ''' </summary>
    ''' <param name="partitionValue">The partition value for which the number of bits to encode the company prefix is returned.</param>
    ''' <returns>Number of bits to encode the Company Prefix.</returns>
    ''' <exception cref="OffsetResolverException">Thrown if <paramref name="partitionValue"/> is out of range.</exception>
    Public Shared Function GetCompanyPrefixBits(ByVal partitionValue As Integer) As Integer
        ValidatePartition(partitionValue)
        ' Validation comes first so that a bad partition raises OffsetResolverException before
        ' the table is indexed.
        Return PartitionPrefixBits(partitionValue)
    End Function

    ''' <summary>
    ''' Returns the number of digits of the Company Prefix for the specified partition.
    ''' </summary>
    ''' <param name="partitionValue">The partition value for which the number of digits is returned.</param>
    ''' <returns>Number of digits of the Company Prefix.</returns>
    ''' <exception cref="OffsetResolverException">Thrown if <paramref name="partitionValue"/> is out of range.</exception>
    Public Shared Function GetCompanyPrefixDigits(ByVal partitionValue As Integer) As Integer
        ValidatePartition(partitionValue)
        Return PartitionPrefixDigits(partitionValue)
    End Function

    ''' <summary>
    ''' Gets the maximum value for the "serial reference" value in this SSCC.
    ''' </summary>
    ''' <param name="partitionValue">The current value for the partition.</param>
    ''' <returns>The maximum value for the current partition.</returns>
    ''' <exception cref="OffsetResolverException">Thrown if the partition value is out of range.</exception>
    Public Shared Function GetSerialMaxValue(ByVal partitionValue As Integer) As ULong
        ' GetSerialDigits validates the partition before Math.Pow is evaluated.
        Return CULng(Math.Pow(EmbeddedData.ReadDouble(15616), CDbl(GetSerialDigits(partitionValue)))) - CULng(EmbeddedData.ReadInt32(15624))
    End Function

    ''' <summary>
    ''' Gets the number of bits available to encode the serial reference.
    ''' </summary>
    ''' <param name="partitionValue">The current value for the partition.</param>
    ''' <exception cref="OffsetResolverException">Thrown if the partition value is out of range.</exception>
    Public Shared Function GetSerialBits(ByVal partitionValue As Integer) As Integer
        ValidatePartition(partitionValue)
        ' The serial gets whatever bits remain of a fixed total after the prefix bits.
        ' Changing the partition moves the boundary between the two fields but keeps their
        ' sum.
        Return EmbeddedData.ReadInt32(15628) - PartitionPrefixBits(partitionValue)
    End Function

    ''' <summary>
    ''' Gets the number of digits available to encode the serial reference.
    ''' </summary>
    ''' <param name="partitionValue">The current value for the partition.</param>
    ''' <returns>The total number of digits available to encode the serial reference.</returns>
    ''' <exception cref="OffsetResolverException">Thrown if the partition value is out of range.</exception>
    Public Shared Function GetSerialDigits(ByVal partitionValue As Integer) As Integer
        ValidatePartition(partitionValue)
        ' Serial digits are the remainder of a fixed digit total after the prefix digits,
        ' mirroring how the bits are split.
        Return EmbeddedData.ReadInt32(15632) - PartitionPrefixDigits(partitionValue)
    End Function


#End Region

#Region "Overridden Methods and properties"

    ''' <summary>
    ''' Gets the string scheme value for this pattern.
    ''' </summary>
    Protected Overrides ReadOnly Property SchemeName() As String
        Get
            Return StringResources.ReadString(26479)
        End Get
    End Property

    ''' <summary>
    ''' Gets the string value for the tag URI body.
    ''' </summary>
    Protected Overrides ReadOnly Property TagUriBody() As String
        Get
            Return StringResources.ReadString(26013)
        End Get
    End Property

    ''' <summary>
    ''' Gets the pattern string value for this scheme.
    ''' </summary>
    Protected Overrides ReadOnly Property IdUriBody() As String
        Get
            Return StringResources.ReadString(32393)
        End Get
    End Property

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Gets the partition value for the given number of company prefix digits.
    ''' </summary>
    ''' <param name="prefixDigits">The number of digits in the company prefix.</param>
    ''' <returns>The partition value.</returns>
    Protected Shared Function GetSerialPadLength(ByVal prefixDigits As Integer) As Byte
        ' The range is not checked here. The result must agree with PartitionPrefixDigits for
        ' the same partition, otherwise a parsed tag would read back with a different prefix
        ' width.
        Return CByte(EmbeddedData.ReadInt32(15636) - prefixDigits)
    End Function

    ''' <summary>
    ''' Checks to ensure the value matches the structure of the system.
    ''' </summary>
    ''' <param name="partitionValue">The partition value to check.</param>
    ''' <exception cref="OffsetResolverException">Thrown if the partition value does not fall with the correct range.</exception>
    Protected Shared Sub ValidatePartition(ByVal partitionValue As Integer)
        ' Both bounds are inclusive, so only values strictly below the lower or above the
        ' upper bound throw. Or evaluates both comparisons, and either one failing is enough
        ' to throw.
        If partitionValue < EmbeddedData.ReadInt32(15640) Or EmbeddedData.ReadInt32(15644) < partitionValue Then
            ' The exception carries the scheme name, the field name, the rejected value and
            ' both bounds.
            Throw New OffsetResolverException(StringResources.ReadString(26479), StringResources.ReadString(26546), _
                                              partitionValue, CByte(EmbeddedData.ReadInt32(15648)), CByte(EmbeddedData.ReadInt32(15652)))
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Each member's number is written into the filter field as is. Members must stay within
    ''' the range 0 to 7 that FilterPattern accepts.
    ''' </summary>
    Friend Enum FilterValue As Byte
        FilterOthers = 0
        FilterPointOfSale = 1
        FilterFullCase = 2
        FilterReserved3 = 3
        FilterInnerPack = 4
        FilterUnitLoad = 5
        FilterComponent = 6
        FilterReserved7 = 7
    End Enum

End Class
