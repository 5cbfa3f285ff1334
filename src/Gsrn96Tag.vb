' Models a 96-bit tag in the GSRN-96 scheme on top of EpcTag, reading and writing filter,
' partition, company prefix, service reference and serial as bit fields through the base GetField
' and SetField calls. Parse turns URN text into field values and hands them to the public
' constructor, while GetBody and GetTagPattern go the other way and format the fields back into
' dotted text. The partition is the hub: tables built once by the shared constructor map it to bit
' lengths and digit counts, and those decide where the company prefix ends and the service
' reference begins. Ordering and equality both delegate to BitVector3.Compare.
Imports System.Text.RegularExpressions
''' <summary>
''' Represents a Global Service Relation Number in 96-bit format.
''' </summary>
''' <remarks>
''' <para>GSRN-96 may also be referred to using the shorthand "<c>gsrn</c>" or to 
''' encode it as such in a Pure Identity Uniform Resource Name with this exact 
''' capitalisation: "<c>GSRN-96</c>";  while a URI-compatible shorthand "<c>gsrn-96
''' </c>" may be used in EPC Tag URIs and URNs.</para>
''' </remarks>
<CLSCompliant(False)>
Friend NotInheritable Class Gsrn96Tag
    Inherits EpcTag
    Implements IComparable(Of Gsrn96Tag), IEquatable(Of Gsrn96Tag)

    Public Const Separator As Byte = 45
    ''' <summary>
    ''' The length of the tag in bits.
    ''' </summary>
    Public Const TagBitLength As Integer = 96

    ''' <summary>
    ''' The the official short name of this scheme when used with Pure Identity 
    ''' Uniform Resource Names and some other identifiers in this library.
    ''' </summary>
    Public Const SchemeName10 As String = "GSRN-96"
    ''' <summary>
    ''' The lowercase version of the main short name of this scheme when used with 
    ''' URI-compatible Pure Identity Uniform Resource Names, Uniform Resource 
    ''' Identifiers and some other identifiers in this library.
    ''' </summary>
    Public Const UriSchemeName As String = "gsrn-96"

    ''' <summary>
    ''' The lowercase version of the less specific official short name of this 
    ''' scheme.
    ''' </summary>
    Public Const UriSchemePrefix As String = "gsrn"

    Protected Const FilterPattern As String = "[0-7]"

    ''' <summary>
    ''' These digit ranges are the same company prefix and service reference widths that appear,
    ''' paired, in the alternation below.
    ''' </summary>
    Protected Const CompanyPrefixPattern8 As String = "[0-9]{6,12}"

    Protected Const ServiceReferencePattern As String = "[0-9]{5,11}"
    ''' <summary>
    ''' Each alternative pairs a company prefix of 12 down to 6 digits with a reference of 5 up to
    ''' 11 digits, so the two always total 17 digits; "0614141.1234567890" matches the seven-and-ten
    ''' alternative.
    ''' </summary>
    Protected Const CompanyAndReferencePattern As String = "([0-9]{12}\.[0-9]{5}|" &
                                               "[0-9]{11}\.[0-9]{6}|" &
                                               "[0-9]{10}\.[0-9]{7}|" &
                                               "[0-9]{9}\.[0-9]{8}|" &
                                               "[0-9]{8}\.[0-9]{9}|" &
                                               "[0-9]{7}\.[0-9]{10}|" &
                                               "[0-9]{6}\.[0-9]{11})"
    ''' <summary>
    ''' A single filter digit from 0 to 7, a dot, then the company and reference pair, for example
    ''' "3.0614141.1234567890".
    ''' </summary>
    Public Const TagBodyPattern As String = FilterPattern & "\." & CompanyAndReferencePattern
    ''' <summary>
    ''' Anchored at both ends, so a match needs the prefix "urn:epc:tag:gsrn-96:" followed by
    ''' exactly one body and nothing after it.
    ''' </summary>
    Public Const UrnPattern As String = "^urn:epc:tag:" & UriSchemeName &
                                                ":" & TagBodyPattern & "$"

    ''' <summary>
    ''' Creates a new representation of a Global Service Relation Number in 96-bit 
    ''' format from an EPC Tag URN.
    ''' </summary>
    ''' <param name="prn">A Uniform Resource Name (URN).</param>
    ''' <returns>A GSRN object.</returns>
    Public Shared Shadows Function Parse(prn As String) As EpcTag
        ' The whole input is checked against a stored pattern before any splitting, so the
        ' indexing below only ever runs on text that matched; anything else falls through to the
        ' NamedResolverException, which carries the rejected input.
        If Regex.Match(prn, StringResources.ReadString(29723)).Success Then
            ' The URN is split on one stored separator character, and one of the resulting parts
            ' is kept as the dotted body.
            Dim separators As Char() = New Char(EmbeddedData.ReadInt32(13176) - 1) {}
            separators(EmbeddedData.ReadInt32(13180)) = ChrW(EmbeddedData.ReadInt32(13184))
            Dim prnParts As String() = prn.Split(separators)
            Dim body As String = prnParts(EmbeddedData.ReadInt32(13188))
            ' The body is split a second time on another single stored character into the filter,
            ' company prefix and reference fields.
            separators = New Char(EmbeddedData.ReadInt32(13192) - 1) {}
            separators(EmbeddedData.ReadInt32(13196)) = ChrW(EmbeddedData.ReadInt32(13200))
            Dim fields As String() = body.Split(separators)
            Dim filter As Byte = CByte(fields(EmbeddedData.ReadInt32(13204)))
            ' The partition never appears in the text; it is derived from how many characters the
            ' company prefix field has, so leading zeros count, and "0614141" gives a length of
            ' seven.
            Dim partition As Byte = ComputePartitionFromLength(fields(EmbeddedData.ReadInt32(13208)).Length)
            ' CULng drops leading zeros, which is why the width has to be taken from the text on
            ' the line above rather than from this number.
            Dim cp As ULong = CULng(fields(EmbeddedData.ReadInt32(13212)))
            Dim sn As ULong = CULng(fields(EmbeddedData.ReadInt32(13216)))

            Return New Gsrn96Tag(
                filter,
                partition,
                cp,
                sn)
        End If
        Throw New NamedResolverException(StringResources.ReadString(26396), prn)
    End Function

    ''' <summary>
    ''' Represents the minimum possible value of the filter.
    ''' </summary>
    Public Const MinFilter As Byte = 0
    ''' <summary>
    ''' Represents the maximum possible value of the filter.
    ''' </summary>
    Public Const MaxFilter As Byte = 7

    ''' <summary>
    ''' Represents the minimum possible value of the partition.
    ''' </summary>
    Public Const MinPartition As Byte = 0
    ''' <summary>
    ''' Represents the maximum possible value of the partition.
    ''' </summary>
    Public Const MaxPartition As Byte = 6

    Public Const MinCompanyPrefixBits As ULong = 0
    Public Const MinServiceReferenceBits As ULong = 0
    Public Const MinSerialBits As ULong = 0
    Public Const MinExtensionBits As ULong = 0

    Protected Const MaxSerialBitLength As Int32 = 58

    Protected Const PartitionBitLength As Int32 = 17

    ''' <summary>
    ''' Indexed by partition and filled once by the shared constructor; each lookup goes through
    ''' ValidatePartition first.
    ''' </summary>
    Protected Shared ReadOnly CompanyPrefixBitsTable As Int32()

    Protected Shared ReadOnly ServiceReferenceBitsTable As Int32()

    ''' <summary>
    ''' Builds both lookup tables from stored data before any instance exists, so the
    ''' Get...BitLength and Get...Digits helpers can use them from the first call.
    ''' </summary>
    Shared Sub New()
        Dim table As Integer() = New Integer(EmbeddedData.ReadInt32(13272) - 1) {}
        table(EmbeddedData.ReadInt32(13276)) = EmbeddedData.ReadInt32(13280)
        table(EmbeddedData.ReadInt32(13284)) = EmbeddedData.ReadInt32(13288)
        table(EmbeddedData.ReadInt32(13292)) = EmbeddedData.ReadInt32(13296)
        table(EmbeddedData.ReadInt32(13300)) = EmbeddedData.ReadInt32(13304)
        table(EmbeddedData.ReadInt32(13308)) = EmbeddedData.ReadInt32(13312)
        table(EmbeddedData.ReadInt32(13316)) = EmbeddedData.ReadInt32(13320)
        table(EmbeddedData.ReadInt32(13324)) = EmbeddedData.ReadInt32(13328)
        CompanyPrefixBitsTable = table

        table = New Integer(EmbeddedData.ReadInt32(13332) - 1) {}
        table(EmbeddedData.ReadInt32(13336)) = EmbeddedData.ReadInt32(13340)
        table(EmbeddedData.ReadInt32(13344)) = EmbeddedData.ReadInt32(13348)
        table(EmbeddedData.ReadInt32(13352)) = EmbeddedData.ReadInt32(13356)
        table(EmbeddedData.ReadInt32(13360)) = EmbeddedData.ReadInt32(13364)
        table(EmbeddedData.ReadInt32(13368)) = EmbeddedData.ReadInt32(13372)
        table(EmbeddedData.ReadInt32(13376)) = EmbeddedData.ReadInt32(13380)
        table(EmbeddedData.ReadInt32(13384)) = EmbeddedData.ReadInt32(13388)
        ServiceReferenceBitsTable = table
    End Sub

    ''' <summary>
    ''' Order matters: the partition is set before the company prefix and reference because their
    ''' bit positions and upper limits are computed from Partition24.
    ''' </summary>
    Public Sub New(filter As Byte, partition As Byte, companyPrefix As ULong, referenceNumber As ULong)
        MyBase.New(EmbeddedData.ReadInt32(13392), CByte(EmbeddedData.ReadInt32(13396)))
        Me.Filter11 = filter
        Me.Partition24 = partition
        Me.CompanyPrefix = companyPrefix
        Me.ReferenceNumber = referenceNumber
        Serial = CULng(EmbeddedData.ReadInt32(13400))
    End Sub

    ''' <summary>
    ''' Loads raw words straight into the base parts without running any field setters, so every
    ''' field, the partition included, comes from the supplied data.
    ''' </summary>
    Protected Friend Sub New(size As UShort, data As UShort())
        SetParts(EmbeddedData.ReadInt32(13404), size, data, CByte(EmbeddedData.ReadInt32(13408)))
    End Sub

    ''' <summary>
    ''' Uses fixed bit bounds that do not depend on the partition; the last SetField arguments are
    ''' the lower and upper limits for the value.
    ''' </summary>
    Public Property Filter11 As Byte
        Get
            Return CByte(GetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(13016), EmbeddedData.ReadInt32(13020), CULng(EmbeddedData.ReadInt32(13024)), CULng(EmbeddedData.ReadInt32(13028))))
        End Get
        Set(value As Byte)
            SetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(13032), EmbeddedData.ReadInt32(13036), CULng(EmbeddedData.ReadInt32(13040)), CULng(EmbeddedData.ReadInt32(13044)), CULng(value))
        End Set
    End Property

    Public Property Partition24 As Byte
        Get
            Return CByte(GetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(13048), EmbeddedData.ReadInt32(13052), CULng(EmbeddedData.ReadInt32(13056)), CULng(EmbeddedData.ReadInt32(13060))))
        End Get
        Protected Set(value As Byte)
            ' Only a real change does anything, and the company prefix and reference are reset
            ' while the old partition is still in force, so the bits are written at the old
            ' layout's positions before the split between the fields moves.
            If value <> Partition24 Then
                CompanyPrefix = CULng(EmbeddedData.ReadInt32(13064))
                ReferenceNumber = CULng(EmbeddedData.ReadInt32(13068))
                SetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(13072), EmbeddedData.ReadInt32(13076), CULng(EmbeddedData.ReadInt32(13080)), CULng(EmbeddedData.ReadInt32(13084)), CULng(value))
            End If
        End Set
    End Property

    ''' <summary>
    ''' One bound is shifted by CompanyPrefixBitLength and the upper limit is CompanyPrefixCount, so
    ''' both the width of this field and the largest value it accepts follow the current partition.
    ''' </summary>
    Public Property CompanyPrefix As ULong
        Get
            Return GetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(13088), EmbeddedData.ReadInt32(13092) - CompanyPrefixBitLength, CULng(EmbeddedData.ReadInt32(13096)), CompanyPrefixCount)
        End Get
        Set(value As ULong)
            SetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(13100), EmbeddedData.ReadInt32(13104) - CompanyPrefixBitLength, CULng(EmbeddedData.ReadInt32(13108)), CompanyPrefixCount, value)
        End Set
    End Property

    ''' <summary>
    ''' Takes its start from the same CompanyPrefixBitLength shift, so this field begins wherever
    ''' the company prefix ends and shrinks or grows as that field changes.
    ''' </summary>
    Public Property ReferenceNumber As ULong
        Get
            Return GetField(StringResources.ReadString(29665), EmbeddedData.ReadInt32(13112) - CompanyPrefixBitLength, EmbeddedData.ReadInt32(13116), CULng(EmbeddedData.ReadInt32(13120)), ServiceReferenceCount)
        End Get
        Set(value As ULong)
            SetField(StringResources.ReadString(29665), EmbeddedData.ReadInt32(13124) - CompanyPrefixBitLength, EmbeddedData.ReadInt32(13128), CULng(EmbeddedData.ReadInt32(13132)), ServiceReferenceCount, value)
        End Set
    End Property

    ''' <summary>
    ''' The setter is protected; the public constructor always assigns it a stored value after the
    ''' other fields are set.
    ''' </summary>
    Public Property Serial As ULong
        Get
            Return GetField(StringResources.ReadString(29700), EmbeddedData.ReadInt32(13136), EmbeddedData.ReadInt32(13140), CULng(EmbeddedData.ReadInt32(13144)), CULng(EmbeddedData.ReadInt32(13148)))
        End Get
        Protected Set(value As ULong)
            SetField(StringResources.ReadString(29700), EmbeddedData.ReadInt32(13152), EmbeddedData.ReadInt32(13156), CULng(EmbeddedData.ReadInt32(13160)), CULng(EmbeddedData.ReadInt32(13164)), value)
        End Set
    End Property

    ''' <summary>
    ''' These derived properties read Partition24 again on every call rather than caching it, so
    ''' they follow any change made through the partition setter.
    ''' </summary>
    Public ReadOnly Property CompanyPrefixCount As ULong
        Get
            Return GetCompanyPrefixCount(Partition24)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixBitLength As Integer
        Get
            Return GetCompanyPrefixBitLength(Partition24)
        End Get
    End Property

    Public ReadOnly Property ServiceReferenceBitLength As Integer
        Get
            Return GetServiceReferenceBitLength(Partition24)
        End Get
    End Property

    Public ReadOnly Property ServiceReferenceCount As ULong
        Get
            Return GetServiceReferenceCount(Partition24)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixDigits As Integer
        Get
            Return GetCompanyPrefixDigits(Partition24)
        End Get
    End Property

    Public ReadOnly Property ServiceReferenceDigits As Integer
        Get
            Return GetServiceReferenceDigits(Partition24)
        End Get
    End Property

    Public Overrides Function GetBody() As String
        ' The filter is rendered without padding and followed by the same separator string that
        ' GetTagPattern places between its two numbers.
        Return Filter11.ToString() & StringResources.ReadString(2903) & GetTagPattern()
    End Function

    Public Overrides Function GetTagPattern() As String
        Dim companyWidth As Integer = CompanyPrefixDigits
        ' The reference width is derived from ServiceReferenceBitLength, unlike the company width,
        ' which comes from CompanyPrefixDigits.
        Dim referenceWidth As Integer = EmbeddedData.ReadInt32(13168) - ServiceReferenceBitLength
        ' Each number is padded using a format string built by appending its width to a stored
        ' prefix, which keeps leading zeros so the text round-trips through Parse's length-based
        ' partition.
        Return CompanyPrefix.ToString(StringResources.ReadString(26633) & companyWidth.ToString()) &
               StringResources.ReadString(2903) &
               ReferenceNumber.ToString(StringResources.ReadString(26633) & referenceWidth.ToString())
    End Function

    Public Function CompareToObject(obj As Object) As Integer
        ' Any object that is not an EpcTag2 reaches CompareTags as Nothing.
        Return CompareTags(Me, TryCast(obj, EpcTag2))
    End Function

    Public Overloads Function CompareTo(other As Gsrn96Tag) As Integer Implements IComparable(Of Gsrn96Tag).CompareTo
        Return CompareTags(Me, other)
    End Function

    Public Overloads Function Equals(other As Gsrn96Tag) As Boolean Implements IEquatable(Of Gsrn96Tag).Equals
        ' Equality is defined by the same ordering as CompareTo: two tags are equal when
        ' CompareTags returns the stored value.
        Return CompareTags(Me, other) = EmbeddedData.ReadInt32(13172)
    End Function

    Public Shared Function CompareTags(left As EpcTag2, right As EpcTag2) As Integer
        Return BitVector3.Compare(left, right)
    End Function

    Public Shared Function GetCompanyPrefixCount(partition As Integer) As ULong
        ' The power is computed in Double by Math.Pow, then converted to ULong and reduced by a
        ' stored constant; the result is the upper limit the CompanyPrefix property passes to
        ' GetField and SetField.
        Return CULng(Math.Pow(EmbeddedData.ReadDouble(13220), GetCompanyPrefixDigits(partition))) - CULng(EmbeddedData.ReadInt32(13228))
    End Function

    Public Shared Function GetCompanyPrefixBitLength(partition As Integer) As Integer
        ValidatePartition(partition)
        Return CompanyPrefixBitsTable(partition)
    End Function

    Public Shared Function GetServiceReferenceBitLength(partition As Integer) As Integer
        ValidatePartition(partition)
        Return ServiceReferenceBitsTable(partition)
    End Function

    Public Shared Function GetServiceReferenceCount(partition As Integer) As ULong
        Return CULng(Math.Pow(EmbeddedData.ReadDouble(13232), GetServiceReferenceDigits(partition))) - CULng(EmbeddedData.ReadInt32(13240))
    End Function

    Public Shared Function GetCompanyPrefixDigits(partition As Integer) As Integer
        ValidatePartition(partition)
        ' The digit count is a stored number minus the table entry, so the same table drives both
        ' bit lengths and digit counts for a partition.
        Return EmbeddedData.ReadInt32(13244) - CompanyPrefixBitsTable(partition)
    End Function

    Public Shared Function GetServiceReferenceDigits(partition As Integer) As Integer
        ValidatePartition(partition)
        Return EmbeddedData.ReadInt32(13248) - ServiceReferenceBitsTable(partition)
    End Function

    Protected Overrides ReadOnly Property SchemeName As String
        Get
            Return StringResources.ReadString(26396)
        End Get
    End Property

    Protected Overrides ReadOnly Property TagUriBody As String
        Get
            Return StringResources.ReadString(25981)
        End Get
    End Property

    Protected Overrides ReadOnly Property IdUriBody As String
        Get
            Return StringResources.ReadString(30061)
        End Get
    End Property

    Protected Shared Function ComputePartitionFromLength(length As Integer) As Byte
        ' The partition falls as the company prefix gets longer: one extra character in the field
        ' lowers the result by one.
        Return CByte(EmbeddedData.ReadInt32(13252) - length)
    End Function

    ''' <summary>
    ''' Ensures a valid partition value.
    ''' </summary>
    ''' <param name="partition">The partition value.</param>
    Protected Shared Sub ValidatePartition(partition As Integer)
        ' Or evaluates both comparisons, and any partition outside the stored bounds raises
        ' OffsetResolverException carrying the scheme name, field name, offending value and both
        ' limits.
        If partition < EmbeddedData.ReadInt32(13256) Or EmbeddedData.ReadInt32(13260) < partition Then
            Throw New OffsetResolverException(StringResources.ReadString(26396), StringResources.ReadString(26546), partition, CByte(EmbeddedData.ReadInt32(13264)), CByte(EmbeddedData.ReadInt32(13268)))
        End If
    End Sub

    ''' <summary>
    ''' Its eight members run from 0 to 7, the same span as MinFilter to MaxFilter and
    ''' FilterPattern.
    ''' </summary>
    Friend Enum FilterCode As Byte
        Filter0 = 0
        Filter1 = 1
        Filter2 = 2
        Filter3 = 3
        Filter4 = 4
        Filter5 = 5
        Filter6 = 6
        Filter7 = 7
    End Enum

End Class
