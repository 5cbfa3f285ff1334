Option Explicit On
Option Strict On
Option Infer Off

Imports System.Text.RegularExpressions

''' <summary>
''' Implementation of GDTI-96
''' </summary>
<CLSCompliant(False)> _
Friend NotInheritable Class Gdti96Tag
    Inherits EpcTag
    Implements IComparable(Of Gdti96Tag)
    Implements IEquatable(Of Gdti96Tag)

    ''' <summary>
    ''' Binary identifier for GDTI-96
    ''' </summary>
    Public Const Header3 As Byte = 44 ' 0x2C, &b00101100

    ''' <summary>
    ''' Length of GDTI-96 in bits
    ''' </summary>
    Public Const BitLength As Integer = 96


#Region "Pattern Strings for Reuse"

    ''' <summary>
    ''' Uri tag name of GDTI-96
    ''' </summary>
    Public Const SchemeNameUpper As String = "GDTI-96"
    ''' <summary>
    ''' Uri tag name of GDTI-96 in lower case
    ''' </summary>
    Public Const SchemeNameLower As String = "gdti-96"
    ''' <summary>
    ''' Uri name of the pure identity
    ''' </summary>
    Public Const UrnPrefix As String = "gdti"

    ''' <summary>
    ''' Pattern of the filter value
    ''' </summary>
    Protected Const FilterPattern As String = "[0-7]"
    ''' <summary>
    ''' Pattern of the company prefix and the document type
    ''' </summary>
    Protected Const CompanyPrefixPattern4 As String = "([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})"
    ''' <summary>
    ''' Pattern of the serial number
    ''' </summary>
    Protected Const AssetReferencePattern As String = "(0|[1-9][0-9]{0,12})"

    ''' <summary>
    ''' Pattern of the tag body
    ''' </summary>
    Public Const TagPattern As String = FilterPattern & "\." & CompanyPrefixPattern4 & "\." & AssetReferencePattern
    ''' <summary>
    ''' Pattern of the tag uri
    ''' </summary>
    Public Const UrnPattern As String = "^urn:epc:tag:" & SchemeNameLower & ":" & TagPattern & "$"

#End Region

#Region "Value Ranges"

    ''' <summary>
    ''' Filter 0..7 and partition 0..6 each fit in 3 bits.
    ''' </summary>
    Public Const MinFilter As Byte = 0
    Public Const MaxFilter As Byte = 7
    Public Const MinPartition As Byte = 0
    Public Const MaxPartition As Byte = 6
    Public Const MinCompanyPrefix As ULong = 0UL
    Public Const MinAssetReference As ULong = 0UL
    Public Const MinSerialNumber As ULong = 0UL
    ''' <summary>
    ''' 2^41 − 1 = 2199023255551, the largest value that fits in SerialBitLength (41) bits.
    ''' </summary>
    Public Const MaxSerialNumber As ULong = 2199023255551UL

    Protected Const SerialBitLength As Integer = 41
    Protected Const AssetReferenceBitLength As Integer = 12

#End Region


    ''' <summary>
    ''' Holds the partition lengths of the company prefix
    ''' </summary>
    Protected Shared ReadOnly CompanyPrefixBitsTable() As Integer

    ''' <summary>
    ''' Holds the partition lengths of the reference
    ''' </summary>
    Protected Shared ReadOnly AssetReferenceDigitsTable() As Integer

    ''' <summary>
    ''' Both tables are indexed by partition. Each must have a slot for every value that
    ''' ValidatePartition accepts, or lookups throw IndexOutOfRangeException.
    ''' </summary>
    Shared Sub New()
        Dim _RawGCPLengths(EmbeddedData.ReadInt32(11096) - 1) As Integer
        _RawGCPLengths(EmbeddedData.ReadInt32(11100)) = EmbeddedData.ReadInt32(11104)
        _RawGCPLengths(EmbeddedData.ReadInt32(11108)) = EmbeddedData.ReadInt32(11112)
        _RawGCPLengths(EmbeddedData.ReadInt32(11116)) = EmbeddedData.ReadInt32(11120)
        _RawGCPLengths(EmbeddedData.ReadInt32(11124)) = EmbeddedData.ReadInt32(11128)
        _RawGCPLengths(EmbeddedData.ReadInt32(11132)) = EmbeddedData.ReadInt32(11136)
        _RawGCPLengths(EmbeddedData.ReadInt32(11140)) = EmbeddedData.ReadInt32(11144)
        _RawGCPLengths(EmbeddedData.ReadInt32(11148)) = EmbeddedData.ReadInt32(11152)
        CompanyPrefixBitsTable = _RawGCPLengths

        Dim _RawSNLengthValues(EmbeddedData.ReadInt32(11156) - 1) As Integer
        _RawSNLengthValues(EmbeddedData.ReadInt32(11160)) = EmbeddedData.ReadInt32(11164)
        _RawSNLengthValues(EmbeddedData.ReadInt32(11168)) = EmbeddedData.ReadInt32(11172)
        _RawSNLengthValues(EmbeddedData.ReadInt32(11176)) = EmbeddedData.ReadInt32(11180)
        _RawSNLengthValues(EmbeddedData.ReadInt32(11184)) = EmbeddedData.ReadInt32(11188)
        _RawSNLengthValues(EmbeddedData.ReadInt32(11192)) = EmbeddedData.ReadInt32(11196)
        _RawSNLengthValues(EmbeddedData.ReadInt32(11200)) = EmbeddedData.ReadInt32(11204)
        _RawSNLengthValues(EmbeddedData.ReadInt32(11208)) = EmbeddedData.ReadInt32(11212)
        AssetReferenceDigitsTable = _RawSNLengthValues
    End Sub


    ''' <summary>
    ''' Create a GDTI-96 Structure
    ''' </summary>
    Public Sub New(ByVal pFilter As Byte, ByVal pPartition As Byte, _
                   ByVal pCompanyPrefix As UInt64, _
                   ByVal pAssetReference As UInt64, ByVal pSerialNumber As UInt64)
        MyBase.New(EmbeddedData.ReadInt32(11216), CByte(EmbeddedData.ReadInt32(11220)))
        ' Order matters. The partition must be set before the company prefix and reference,
        ' because the partition setter overwrites both and their bit ranges and maxima depend on
        ' it.
        Me.Filter5 = pFilter
        Me.Partition19 = pPartition
        Me.CompanyPrefix = pCompanyPrefix
        Me.AssetReference = pAssetReference
        Me.SerialNumber = pSerialNumber

    End Sub

    Protected Friend Sub New(ByVal pBitLength As UShort, ByVal pValue() As UShort)
        ' This builds a tag from raw 16-bit words without going through the field setters.
        Me.SetParts(EmbeddedData.ReadInt32(11224), pBitLength, pValue, CByte(EmbeddedData.ReadInt32(11228)))
    End Sub



#Region "Encoding Tag-Fields"

#Region "Filter Value"

    ''' <summary>
    ''' Gets or sets the binary value of the Filter.
    ''' </summary>
    ''' <remarks>
    ''' For GDTI-96 the filtervalue ranges from 0..7
    ''' </remarks>
    Public Property Filter5() As Byte
        Get
            Return CByte(Me.GetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(10808), EmbeddedData.ReadInt32(10812), CULng(EmbeddedData.ReadInt32(10816)), CULng(EmbeddedData.ReadInt32(10820))))
        End Get
        Set(ByVal value As Byte)
            Me.SetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(10824), EmbeddedData.ReadInt32(10828), CULng(EmbeddedData.ReadInt32(10832)), CULng(EmbeddedData.ReadInt32(10836)), value)
        End Set
    End Property

#End Region


#Region "Partition Value"

    ''' <summary>
    ''' Returns the Partition value
    ''' </summary>
    Public Property Partition19() As Byte
        Get
            Return CByte(Me.GetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(10840), EmbeddedData.ReadInt32(10844), CULng(EmbeddedData.ReadInt32(10848)), CULng(EmbeddedData.ReadInt32(10852))))
        End Get
        Protected Set(ByVal value As Byte)
            ' Changing the partition moves the boundary between company prefix and reference.
            ' Those two fields are rewritten while the old partition is still stored, so the old
            ' boundaries are used. Writing the partition first would apply them under the new
            ' layout. Setting the same partition again does nothing, so both fields keep their
            ' values.
            If value <> Me.Partition19 Then
                ' Clear the fields that depend on the partition
                Me.CompanyPrefix = CULng(EmbeddedData.ReadInt32(10856))
                Me.AssetReference = CULng(EmbeddedData.ReadInt32(10860))
                Me.SetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(10864), EmbeddedData.ReadInt32(10868), CULng(EmbeddedData.ReadInt32(10872)), CULng(EmbeddedData.ReadInt32(10876)), value)
            End If
        End Set
    End Property

#End Region

#Region "Company Prefix"

    ''' <summary>
    ''' Gets or sets the binary value of the Company Prefix.
    ''' </summary>
    ''' <remarks>
    ''' The length depends on the partition value
    ''' </remarks>
    Public Property CompanyPrefix() As UInt64
        Get
            ' The field width is taken from the current partition, so an invalid stored partition
            ' makes this throw through ValidatePartition.
            Return Me.GetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(10880), EmbeddedData.ReadInt32(10884) - Me.CompanyPrefixBits, CULng(EmbeddedData.ReadInt32(10888)), Me.MaxCompanyPrefix)
        End Get
        Set(ByVal value As UInt64)
            Me.SetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(10892), EmbeddedData.ReadInt32(10896) - Me.CompanyPrefixBits, CULng(EmbeddedData.ReadInt32(10900)), Me.MaxCompanyPrefix, value)
        End Set
    End Property

#End Region

#Region "Asset Reference"

    ''' <summary>
    ''' Gets or sets the binary value of the reference.
    ''' </summary>
    ''' <remarks>
    ''' The StartIndex depends on the partition value
    ''' </remarks>
    Public Property AssetReference() As UInt64
        Get
            ' The start of the reference depends on CompanyPrefixBits. After a partition change,
            ' the same stored bits are read at different offsets.
            Return Me.GetField(StringResources.ReadString(26606), EmbeddedData.ReadInt32(10904) - Me.CompanyPrefixBits, EmbeddedData.ReadInt32(10908), CULng(EmbeddedData.ReadInt32(10912)), Me.MaxAssetReference)
        End Get
        Set(ByVal value As UInt64)
            Me.SetField(StringResources.ReadString(26606), EmbeddedData.ReadInt32(10916) - Me.CompanyPrefixBits, EmbeddedData.ReadInt32(10920), CULng(EmbeddedData.ReadInt32(10924)), Me.MaxAssetReference, value)
        End Set
    End Property

#End Region

#Region "Serial Number"
    ''' <summary>
    ''' Gets or sets the binary value of the Serial Number.
    ''' </summary>
    Public Property SerialNumber() As UInt64
        Get
            Return Me.GetField(StringResources.ReadString(2690), EmbeddedData.ReadInt32(10928), EmbeddedData.ReadInt32(10932), CULng(EmbeddedData.ReadInt32(10936)), CULng(EmbeddedData.ReadInt64(10940)))
        End Get
        Set(ByVal value As UInt64)
            Me.SetField(StringResources.ReadString(2690), EmbeddedData.ReadInt32(10948), EmbeddedData.ReadInt32(10952), CULng(EmbeddedData.ReadInt32(10956)), CULng(EmbeddedData.ReadInt64(10960)), value)
        End Set
    End Property

#End Region

#End Region


#Region "Partition Dependent Values"

    ''' <summary>
    ''' All partition-dependent values are recomputed from the stored partition on every read and
    ''' throw if it is out of range.
    ''' </summary>
    Public ReadOnly Property MaxCompanyPrefix() As UInt64
        Get
            Return GetMaxCompanyPrefix(Me.Partition19)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixBits() As Integer
        Get
            Return GetCompanyPrefixBits(Me.Partition19)
        End Get
    End Property

    Public ReadOnly Property AssetReferenceBits() As Integer
        Get
            Return GetAssetReferenceBits(Me.Partition19)
        End Get
    End Property

    Public ReadOnly Property MaxAssetReference() As UInt64
        Get
            Return GetMaxAssetReference(Me.Partition19)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixDigits() As Integer
        Get
            Return GetCompanyPrefixDigits(Me.Partition19)
        End Get
    End Property

    Public ReadOnly Property AssetReferenceDigits() As Integer
        Get
            Return GetAssetReferenceDigits(Me.Partition19)
        End Get
    End Property

#End Region


#Region "ReadableText String"

    ''' <summary>
    ''' Format the tag body with the filter value
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function GetBody() As String

        ' The body is the filter digit, the separator, then the identity fields from
        ' GetTagPattern.
        Return Me.Filter5.ToString() & StringResources.ReadString(2903) & Me.GetTagPattern()

    End Function


    ''' <summary>
    ''' Compose the tag fields as pure identity
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function GetTagPattern() As String

        ' Both widths come from the partition tables and sum to a fixed total, so the printed
        ' digit counts change with the partition.
        Dim prefixLength As Integer = Me.AssetReferenceBits
        Dim referenceLength As Integer = EmbeddedData.ReadInt32(10968) - Me.AssetReferenceBits
        Dim result As String

        ' Add Company Prefix
        result = Me.CompanyPrefix.ToString(StringResources.ReadString(26633) & prefixLength.ToString()) & StringResources.ReadString(2903)

        ' Add reference
        If referenceLength > EmbeddedData.ReadInt32(10972) Then
            result = result & Me.AssetReference.ToString(StringResources.ReadString(26633) & referenceLength.ToString())
        End If

        ' Add Serial Number
        result = result & StringResources.ReadString(2903) & Me.SerialNumber.ToString()
        Return result

    End Function

#End Region


#Region "IComparable"
    ''' <summary>
    ''' Any object that is not an EpcTag2 reaches Compare as Nothing.
    ''' </summary>
    Public Function CompareTo6(ByVal obj As Object) As Integer
        Return Compare(Me, TryCast(obj, EpcTag2))
    End Function

    ''' <summary>
    ''' Implements <see cref="System.IComparable(Of T)"/> of GDTI-96
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns></returns>
    Public Overloads Function CompareTo(ByVal other As Gdti96Tag) As Integer Implements System.IComparable(Of Gdti96Tag).CompareTo
        Return Compare(Me, other)
    End Function
#End Region

#Region "IEquatable"

    ''' <summary>
    ''' Implements <see cref="System.IEquatable(Of T)"/> of GDTI-96
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns></returns>
    Public Overloads Function Equals(ByVal other As Gdti96Tag) As Boolean Implements IEquatable(Of Gdti96Tag).Equals
        ' Equality is defined by Compare, so Equals and CompareTo always agree.
        Return Compare(Me, other) = EmbeddedData.ReadInt32(10976)
    End Function

#End Region

#Region "Shared Methods"
    ''' <summary>
    ''' Compares two tags
    ''' </summary>
    ''' <param name="obj1"></param>
    ''' <param name="obj2"></param>
    ''' <returns></returns>
    Public Shared Shadows Function Compare(ByVal obj1 As EpcTag2, _
                                    ByVal obj2 As EpcTag2) _
            As Integer
        ' Ordering and equality are entirely those of BitVector3.Compare on the encoded bits.
        Return BitVector3.Compare(obj1, obj2)
    End Function

    Public Shared Shadows Function Parse(ByVal pUriRepresentation As String) As EpcTag

        ' Regex.Match throws ArgumentNullException for a null input. Any other text that does not
        ' match ends in a NamedResolverException carrying the input.
        If Regex.Match(pUriRepresentation, StringResources.ReadString(27063)).Success = True Then

            Dim result As String = pUriRepresentation
            Dim IdNumber As UInt64
            Dim FilterValuePartitionSerialNumber As String()
            Dim ItemReference As UInt64
            Dim Filter As Byte
            Dim Partition As Byte
            Dim SerialNumber As UInt64

            ' Split the attributes
            Dim Separators(EmbeddedData.ReadInt32(10980) - 1) As Char
            Separators(EmbeddedData.ReadInt32(10984)) = ChrW(EmbeddedData.ReadInt32(10988))
            Dim Attributes As String() = result.Split(Separators)
            Dim Body As String = Attributes(EmbeddedData.ReadInt32(10992))

            ' Split the fields of the body
            Separators = New Char(EmbeddedData.ReadInt32(10996) - 1) {}
            Separators(EmbeddedData.ReadInt32(11000)) = ChrW(EmbeddedData.ReadInt32(11004))
            FilterValuePartitionSerialNumber = Body.Split(Separators)

            ' Convert Filter
            Filter = CByte(FilterValuePartitionSerialNumber(EmbeddedData.ReadInt32(11008)))
            ' Convert Partition
            Partition = GetPaddingLength(FilterValuePartitionSerialNumber(EmbeddedData.ReadInt32(11012)).Length)
            ' Convert Company Prefix
            IdNumber = CULng(FilterValuePartitionSerialNumber(EmbeddedData.ReadInt32(11016)))

            ' Convert reference
            If FilterValuePartitionSerialNumber(EmbeddedData.ReadInt32(11020)) = "" Then
                ItemReference = CULng(EmbeddedData.ReadInt32(11032))
            Else
                ItemReference = CULng(FilterValuePartitionSerialNumber(EmbeddedData.ReadInt32(11036)))
            End If

            ' Convert SerialNumber
            SerialNumber = CULng(FilterValuePartitionSerialNumber(EmbeddedData.ReadInt32(11040)))

            ' The constructor runs the field setters, so the parsed values go through the same
            ' range checks as direct construction.
            Return New Gdti96Tag(Filter, Partition, IdNumber, ItemReference, SerialNumber)

        End If
        Throw New NamedResolverException( _
            StringResources.ReadString(26287), _
            pUriRepresentation)
    End Function

    ''' <summary>
    ''' Returns the highest company prefix for a partition
    ''' </summary>
    ''' <param name="pPartitionValue">The partitionValue</param>
    ''' <returns></returns>
    Public Overloads Shared Function GetMaxCompanyPrefix(ByVal pPartitionValue As Integer) As UInt64
        ' Math.Pow returns a Double. CULng rounds it to the nearest whole number rather than
        ' truncating.
        Return CULng(Math.Pow(EmbeddedData.ReadDouble(11044), GetAssetReferenceBits(pPartitionValue))) - CULng(EmbeddedData.ReadInt32(11052))
    End Function

    ''' <summary>
    ''' Retrieve value for length of the company prefix
    ''' </summary>
    ''' <param name="pPartitionValue">The partition you want values for</param>
    ''' <returns></returns>
    Public Overloads Shared Function GetCompanyPrefixBits(ByVal pPartitionValue As Integer) As Integer
        ' Checking first turns a bad partition into an OffsetResolverException rather than an
        ' IndexOutOfRangeException.
        ValidatePartition(pPartitionValue)
        Return CompanyPrefixBitsTable(pPartitionValue)
    End Function

    ''' <summary>
    ''' Retrieve value for length of the reference
    ''' </summary>
    ''' <param name="pPartitionValue">The partition you want values for</param>
    ''' <returns></returns>
    Public Overloads Shared Function GetAssetReferenceBits(ByVal pPartitionValue As Integer) As Integer
        ValidatePartition(pPartitionValue)
        Return AssetReferenceDigitsTable(pPartitionValue)
    End Function

    ''' <summary>
    ''' Returns the highest reference for a partition
    ''' </summary>
    ''' <param name="pPartitionValue">The partitionValue</param>
    ''' <returns></returns>
    Public Overloads Shared Function GetMaxAssetReference(ByVal pPartitionValue As Integer) As UInt64
        Return CULng(Math.Pow(EmbeddedData.ReadDouble(11056), GetAssetReferenceDigits(pPartitionValue))) - CULng(EmbeddedData.ReadInt32(11064))
    End Function

    ''' <summary>
    ''' Returns the remaining length beside the company prefix
    ''' </summary>
    ''' <param name="pPartitionValue"></param>
    ''' <returns></returns>
    Public Overloads Shared Function GetCompanyPrefixDigits(ByVal pPartitionValue As Integer) As Integer
        ' This is the complement of the table entry within a fixed total, so a longer prefix
        ' leaves fewer digits.
        ValidatePartition(pPartitionValue)
        Return EmbeddedData.ReadInt32(11068) - CompanyPrefixBitsTable(pPartitionValue)
    End Function

    ''' <summary>
    ''' Returns the remaining length beside the reference
    ''' </summary>
    ''' <param name="pPartitionValue"></param>
    ''' <returns></returns>
    Public Overloads Shared Function GetAssetReferenceDigits(ByVal pPartitionValue As Integer) As Integer
        ' This is the complement of the reference table entry within the same kind of fixed total.
        ValidatePartition(pPartitionValue)
        Return EmbeddedData.ReadInt32(11072) - AssetReferenceDigitsTable(pPartitionValue)
    End Function

#End Region

#Region "Uri Names"

    Protected Overrides ReadOnly Property SchemeName() As String
        Get
            Return StringResources.ReadString(26287)
        End Get
    End Property

    Protected Overrides ReadOnly Property TagUriBody() As String
        Get
            Return StringResources.ReadString(25966)
        End Get
    End Property

    Protected Overrides ReadOnly Property IdUriBody() As String
        Get
            Return StringResources.ReadString(27054)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns the partition value for a given length
    ''' </summary>
    ''' <param name="pLength"></param>
    ''' <returns></returns>
    Protected Overloads Shared Function GetPaddingLength(ByVal pLength As Integer) As Byte
        ' This is the inverse mapping of the digit count to a partition. It has no range check of
        ' its own, and CByte throws OverflowException outside 0..255.
        Return CByte(EmbeddedData.ReadInt32(11076) - pLength)
    End Function

    ''' <summary>
    ''' Checks the partition value
    ''' </summary>
    ''' <param name="pPartitionValue"></param>
    Protected Overloads Shared Sub ValidatePartition(ByVal pPartitionValue As Integer)
        ' Or evaluates both bounds every time. An out-of-range value throws with the scheme name,
        ' field name, value and allowed limits.
        If (pPartitionValue < EmbeddedData.ReadInt32(11080)) Or (EmbeddedData.ReadInt32(11084) < pPartitionValue) Then _
                Throw New OffsetResolverException( _
                    StringResources.ReadString(26287), _
                    StringResources.ReadString(26546), CObj(pPartitionValue), CObj(CByte(EmbeddedData.ReadInt32(11088))), CObj(CByte(EmbeddedData.ReadInt32(11092))))
    End Sub

    ''' <summary>
    ''' Filter values
    ''' </summary>
    Friend Enum TagFilter As Byte
        ''' <summary>
        ''' One member for each filter value allowed between MinFilter and MaxFilter.
        ''' </summary>
        P_0 = &H0
        P_1 = &H1
        P_2 = &H2
        P_3 = &H3
        P_4 = &H4
        P_5 = &H5
        P_6 = &H6
        P_7 = &H7
    End Enum

End Class
