' Models a 96-bit SGLN EPC tag and converts it to and from its dotted text form. The base class
' stores the filter, partition, company prefix, reference and serial fields, and each one is read
' and written through GetField/SetField with positions and bounds loaded from EmbeddedData. The
' partition value is an index into two tables that the shared constructor fills, and those entries
' set the width, position and limit of the prefix and reference fields, so Partition18 has to be
' set before those two fields. Parse splits a matching URI into fields and calls the five-argument
' constructor, and GetTagPattern builds the text back. Comparison and equality both go through
' BitVector3.Compare.
Imports System.Text.RegularExpressions

<CLSCompliant(False)> Friend NotInheritable Class Sgln96Tag
    Inherits EpcTag
    Implements IComparable(Of Sgln96Tag), IEquatable(Of Sgln96Tag)

    ''' <summary>
    ''' Names the eight values that FilterPattern and the MinFilterValue to MaxFilterValue range (0
    ''' to 7) accept.
    ''' </summary>
    Friend Enum FilterValue As Byte
        AllOthers = 0
        PointOfSale = 1
        FullCaseForShipment = 2
        Reserved3 = 3
        InnerPack = 4
        Reserved5 = 5
        UnitLoad = 6
        Component = 7
    End Enum

    Public Const Header2 As Byte = &H32
    Public Const TagLength As Integer = 96
    Public Const TypeName As String = "SGLN-96"
    Public Const LowerCaseTypeName As String = "sgln-96"
    Public Const UriSchemeName As String = "sgln"
    Protected Const FilterPattern As String = "[0-7]"
    ''' <summary>
    ''' Each alternative is twelve digits split by a dot, with the left part running from 12 down to
    ''' 6 digits, so there are seven cases, one for each partition from MinPartitionValue to
    ''' MaxPartitionValue. The first alternative ends at the dot, which leaves the right-hand field
    ''' empty.
    ''' </summary>
    Protected Const PartitionPattern2 As String = "([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})"
    ''' <summary>
    ''' Accepts 0 or 1 to 13 digits with no leading zero, so "007" does not match.
    ''' </summary>
    Protected Const LocationReferencePattern As String = "(0|[1-9][0-9]{0,12})"
    Public Const TagPattern As String = FilterPattern & "\." & PartitionPattern2 & "\." & LocationReferencePattern
    Public Const UriPattern As String = "^urn:epc:tag:" & LowerCaseTypeName & ":" & TagPattern & "$"

    Public Const MinFilterValue As Byte = 0
    Public Const MaxFilterValue As Byte = 7
    Public Const MinPartitionValue As Byte = 0
    Public Const MaxPartitionValue As Byte = 6
    Public Const MinLocationValue As ULong = 0
    Public Const MinObjectValue As ULong = 0
    Public Const MinSerialValue As ULong = 0
    Public Const MaxSerialValue As ULong = 999999999999UL

    Protected Const SerialBitCount As Integer = 41
    Protected Const PartitionBitCount As Integer = 12

#Region "Bit Allocation from TDS"
    ''' <summary>
    ''' Both tables are indexed by partition number and are read only through the shared helpers
    ''' below, after ValidatePartition has checked the index.
    ''' </summary>
    Protected Shared ReadOnly CompanyPrefixBitsTable() As Integer
    Protected Shared ReadOnly ItemReferenceBitsTable() As Integer
#End Region

    ''' <summary>
    ''' Runs once, before the class is first used, so the shared helpers can index the tables. Each
    ''' table is allocated at a stored size and then gets seven stored index/value pairs, and any
    ''' slot not assigned stays 0.
    ''' </summary>
    Shared Sub New()
        Dim table(EmbeddedData.ReadInt32(14368) - 1) As Integer
        table(EmbeddedData.ReadInt32(14372)) = EmbeddedData.ReadInt32(14376)
        table(EmbeddedData.ReadInt32(14380)) = EmbeddedData.ReadInt32(14384)
        table(EmbeddedData.ReadInt32(14388)) = EmbeddedData.ReadInt32(14392)
        table(EmbeddedData.ReadInt32(14396)) = EmbeddedData.ReadInt32(14400)
        table(EmbeddedData.ReadInt32(14404)) = EmbeddedData.ReadInt32(14408)
        table(EmbeddedData.ReadInt32(14412)) = EmbeddedData.ReadInt32(14416)
        table(EmbeddedData.ReadInt32(14420)) = EmbeddedData.ReadInt32(14424)
        CompanyPrefixBitsTable = table
        ' The local array is reused only after the first array has been handed to
        ' CompanyPrefixBitsTable, so the two tables are separate arrays.
        table = New Integer(EmbeddedData.ReadInt32(14428) - 1) {}
        table(EmbeddedData.ReadInt32(14432)) = EmbeddedData.ReadInt32(14436)
        table(EmbeddedData.ReadInt32(14440)) = EmbeddedData.ReadInt32(14444)
        table(EmbeddedData.ReadInt32(14448)) = EmbeddedData.ReadInt32(14452)
        table(EmbeddedData.ReadInt32(14456)) = EmbeddedData.ReadInt32(14460)
        table(EmbeddedData.ReadInt32(14464)) = EmbeddedData.ReadInt32(14468)
        table(EmbeddedData.ReadInt32(14472)) = EmbeddedData.ReadInt32(14476)
        table(EmbeddedData.ReadInt32(14480)) = EmbeddedData.ReadInt32(14484)
        ItemReferenceBitsTable = table
    End Sub

    ''' <summary>
    ''' Partition18 is set before CompanyPrefix and ItemReference because their setters take their
    ''' widths and limits from the partition, and a later partition change would reset both. The
    ''' serial is set to a stored default.
    ''' </summary>
    Public Sub New(ByVal filter As Byte, ByVal partition As Byte, ByVal prefix As ULong, ByVal itemRef As ULong)
        MyBase.New(EmbeddedData.ReadInt32(14488), CByte(EmbeddedData.ReadInt32(14492)))
        Me.Filter4 = filter
        Me.Partition18 = partition
        Me.CompanyPrefix = prefix
        Me.ItemReference = itemRef
        Me.SerialNumber = CULng(EmbeddedData.ReadInt32(14496))
    End Sub

    Public Sub New(ByVal filter As Byte, ByVal partition As Byte, ByVal prefix As ULong, ByVal itemRef As ULong, ByVal serial As ULong)
        MyBase.New(EmbeddedData.ReadInt32(14500), CByte(EmbeddedData.ReadInt32(14504)))
        Me.Filter4 = filter
        Me.Partition18 = partition
        Me.CompanyPrefix = prefix
        Me.ItemReference = itemRef
        Me.SerialNumber = serial
    End Sub

    ''' <summary>
    ''' Builds the tag straight from a header and raw words through SetParts, without going through
    ''' the field setters.
    ''' </summary>
    Protected Friend Sub New(ByVal headerValue As UShort, ByVal valueAsWordArray() As UShort)
        SetParts(EmbeddedData.ReadInt32(14508), headerValue, valueAsWordArray, CByte(EmbeddedData.ReadInt32(14512)))
    End Sub

    ''' <summary>
    ''' Each field accessor passes GetField/SetField a field name, a position, a length, and a lower
    ''' and an upper bound. Filter4 uses fixed values.
    ''' </summary>
    Public Property Filter4() As Byte
        Get
            Return CByte(GetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(14080), EmbeddedData.ReadInt32(14084), CULng(EmbeddedData.ReadInt32(14088)), CULng(EmbeddedData.ReadInt32(14092))))
        End Get
        Set(ByVal value As Byte)
            SetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(14096), EmbeddedData.ReadInt32(14100), CULng(EmbeddedData.ReadInt32(14104)), CULng(EmbeddedData.ReadInt32(14108)), CULng(value))
        End Set
    End Property
    Public Property Partition18() As Byte
        Get
            Return CByte(GetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(14112), EmbeddedData.ReadInt32(14116), CULng(EmbeddedData.ReadInt32(14120)), CULng(EmbeddedData.ReadInt32(14124))))
        End Get
        Protected Set(ByVal value As Byte)
            ' Assigning the current partition again does nothing. Otherwise prefix and reference
            ' are reset while the old layout is still active, and only then is the partition
            ' written, so stale bits are not read under the new widths.
            If value <> Partition18 Then
                CompanyPrefix = CULng(EmbeddedData.ReadInt32(14128))
                ItemReference = CULng(EmbeddedData.ReadInt32(14132))

                SetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(14136), EmbeddedData.ReadInt32(14140), CULng(EmbeddedData.ReadInt32(14144)), CULng(EmbeddedData.ReadInt32(14148)), CULng(value))
            End If
        End Set
    End Property
    Public Property CompanyPrefix() As ULong
        Get
            Dim localOffset As Integer = EmbeddedData.ReadInt32(14152)
            ' The prefix length is a stored total minus CompanyPrefixDigits, and the upper bound
            ' comes from CompanyPrefixLimit, so both change with Partition18.
            Dim localLength As Integer = EmbeddedData.ReadInt32(14156) - CompanyPrefixDigits
            Return GetField(StringResources.ReadString(26577), localOffset, localLength, CULng(EmbeddedData.ReadInt32(14160)), CompanyPrefixLimit)
        End Get
        Set(ByVal value As ULong)
            SetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(14164), EmbeddedData.ReadInt32(14168) - CompanyPrefixDigits, CULng(EmbeddedData.ReadInt32(14172)), CompanyPrefixLimit, value)
        End Set
    End Property
    Public Property ItemReference() As ULong
        Get
            ' The reference position moves by the same CompanyPrefixDigits, so the boundary
            ' between the prefix and the reference moves with the partition.
            Dim localPosition As Integer = EmbeddedData.ReadInt32(14176) - CompanyPrefixDigits
            Return GetField(StringResources.ReadString(30288), localPosition, EmbeddedData.ReadInt32(14180), CULng(EmbeddedData.ReadInt32(14184)), ItemReferenceLimit)
        End Get
        Set(ByVal Value As ULong)
            SetField(StringResources.ReadString(30288), EmbeddedData.ReadInt32(14188) - CompanyPrefixDigits, EmbeddedData.ReadInt32(14192), CULng(EmbeddedData.ReadInt32(14196)), ItemReferenceLimit, Value)
        End Set
    End Property
    Public Property SerialNumber() As ULong
        Get
            ' Unlike the other fields, the serial's upper bound is read as a 64-bit value.
            Return GetField(StringResources.ReadString(30325), EmbeddedData.ReadInt32(14200), EmbeddedData.ReadInt32(14204), CULng(EmbeddedData.ReadInt32(14208)), CULng(EmbeddedData.ReadInt64(14212)))
        End Get
        Set(ByVal value As ULong)
            SetField(StringResources.ReadString(30325), EmbeddedData.ReadInt32(14220), EmbeddedData.ReadInt32(14224), CULng(EmbeddedData.ReadInt32(14228)), CULng(EmbeddedData.ReadInt64(14232)), value)
        End Set
    End Property

    ''' <summary>
    ''' These six properties recompute their values from Partition18 on every call. If the stored
    ''' partition is outside the valid range, the underlying helper throws.
    ''' </summary>
    Public ReadOnly Property CompanyPrefixLimit() As ULong
        Get
            Return GetCompanyPrefixLimit(Partition18)
        End Get
    End Property
    Public ReadOnly Property CompanyPrefixDigits() As Integer
        Get
            Return GetCompanyPrefixBits(Partition18)
        End Get
    End Property
    Public ReadOnly Property ItemReferenceDigits() As Integer
        Get
            Return GetItemReferenceBits(Partition18)
        End Get
    End Property
    Public ReadOnly Property ItemReferenceLimit() As ULong
        Get
            Return GetItemReferenceLimit(Partition18)
        End Get
    End Property
    Public ReadOnly Property CompanyPrefixPadding() As Integer
        Get
            Return GetCompanyPrefixPadding(Partition18)
        End Get
    End Property
    Public ReadOnly Property ItemReferencePadding() As Integer
        Get
            Return GetItemReferencePadding(Partition18)
        End Get
    End Property

    Public Overrides Function GetBody() As String
        ' Puts the filter value and a separator in front of the text from GetTagPattern.
        Return Filter4.ToString & StringResources.ReadString(2903) & GetTagPattern()
    End Function

    Public Overrides Function GetTagPattern() As String
        ' The prefix is padded to ItemReferenceDigits digits, using a format string made from a
        ' stored prefix plus that count.
        Dim partitionDigits As Integer = ItemReferenceDigits
        Dim myExtendedURI As String
        ' Despite its name, this holds the width used for the reference: a stored total minus
        ' ItemReferenceDigits, so the prefix width and reference width always add up to that
        ' total.
        Dim companyPrefixLength As Integer = EmbeddedData.ReadInt32(14240) - ItemReferenceDigits

        myExtendedURI = CompanyPrefix.ToString(StringResources.ReadString(26633) & partitionDigits.ToString) & StringResources.ReadString(2903)
        ' When this length is not above the threshold, the reference is left out and an empty
        ' field remains between the dots. Parse reads that empty field back as a default
        ' reference.
        If companyPrefixLength > EmbeddedData.ReadInt32(14244) Then
            myExtendedURI &= ItemReference.ToString(StringResources.ReadString(26633) & companyPrefixLength.ToString)

        End If
        myExtendedURI &= StringResources.ReadString(2903)

        ' The serial is written without padding, so it has no leading zeros, which matches
        ' LocationReferencePattern.
        myExtendedURI &= SerialNumber.ToString

        Return myExtendedURI
    End Function

    ''' <summary>
    ''' TryCast gives Nothing for any object that is not an EpcTag2, and that Nothing is passed on
    ''' to BitVector3.Compare as it is.
    ''' </summary>
    Public Function CompareTo5(ByVal other As Object) As Integer
        Return CompareTags(Me, TryCast(other, EpcTag2))
    End Function
    Public Overloads Function CompareTo(ByVal other As Sgln96Tag) As Integer Implements IComparable(Of Sgln96Tag).CompareTo
        Return CompareTags(Me, other)
    End Function

    Public Overloads Function Equals(ByVal other As Sgln96Tag) As Boolean Implements IEquatable(Of Sgln96Tag).Equals
        ' Equality is defined by the comparison result matching a stored value, so Equals and
        ' CompareTo cannot disagree.
        Return CompareTags(Me, other) = EmbeddedData.ReadInt32(14248)
    End Function

    Public Shared Function CompareTags(ByVal obj1 As EpcTag2, ByVal obj2 As EpcTag2) As Integer
        Return BitVector3.Compare(obj1, obj2)
    End Function

    ''' <summary>
    ''' Throws NamedResolverException with the scheme name and the input when the stored pattern
    ''' does not match. Otherwise the whole URI is split on one separator to get the body, and the
    ''' body is split on a second separator into its fields.
    ''' </summary>
    Public Shared Shadows Function Parse(ByVal uri As String) As EpcTag
        If Regex.Match(uri, StringResources.ReadString(30810)).Success Then
            Dim extendedURI As String = uri
            Dim separators(EmbeddedData.ReadInt32(14252) - 1) As Char
            separators(EmbeddedData.ReadInt32(14256)) = ChrW(EmbeddedData.ReadInt32(14260))
            Dim chunks() As String = extendedURI.Split(separators)
            Dim body As String = chunks(EmbeddedData.ReadInt32(14264))
            separators = New Char(EmbeddedData.ReadInt32(14268) - 1) {}
            separators(EmbeddedData.ReadInt32(14272)) = ChrW(EmbeddedData.ReadInt32(14276))
            Dim fields As String() = body.Split(separators)
            Dim filter As Byte = CByte(fields(EmbeddedData.ReadInt32(14280)))
            ' The partition comes from how many characters the prefix field has, not from any
            ' number written in the URI. For example, a body of "3.123456789012..5" matches the
            ' first PartitionPattern2 case, so its prefix field is twelve characters long.
            Dim partition As Byte = GetSerialPadding(fields(EmbeddedData.ReadInt32(14284)).Length)
            Dim prefix As ULong = CULng(fields(EmbeddedData.ReadInt32(14288)))
            Dim itemRef As ULong
            ' An empty reference field, as in the example above, becomes a stored default instead
            ' of going to CULng, which would fail on an empty string.
            If fields(EmbeddedData.ReadInt32(14292)) = "" Then
                itemRef = CULng(EmbeddedData.ReadInt32(14304))
            Else
                itemRef = CULng(fields(EmbeddedData.ReadInt32(14308)))
            End If
            Dim serial As ULong = CULng(fields(EmbeddedData.ReadInt32(14312)))

            ' The five-argument constructor applies the partition first, so the prefix and
            ' reference are then checked against the new layout's limits.
            Return New Sgln96Tag(filter, partition, prefix, itemRef, serial)
        Else
            Throw New NamedResolverException(StringResources.ReadString(26411), uri)
        End If
    End Function

#Region "Bit Manipulation Functions"
#Region "Bit-shifting helpers"
    ''' <summary>
    ''' The limit is a stored base raised to the ItemReferenceBitsTable entry for this partition,
    ''' computed as a Double with Math.Pow, minus a stored amount.
    ''' </summary>
    Public Shared Function GetCompanyPrefixLimit(ByVal partition As Integer) As ULong
        Return CULng(Math.Pow(EmbeddedData.ReadDouble(14316), GetItemReferenceBits(partition))) - CULng(EmbeddedData.ReadInt32(14324))
    End Function
    Public Shared Function GetCompanyPrefixBits(ByVal partition As Integer) As Integer
        ' Validating first means a bad partition raises OffsetResolverException instead of an
        ' index error from the table.
        ValidatePartition(partition)

        Return CompanyPrefixBitsTable(partition)
    End Function
    Public Shared Function GetItemReferenceBits(ByVal partition As Integer) As Integer
        ValidatePartition(partition)

        Return ItemReferenceBitsTable(partition)
    End Function
    Public Shared Function GetItemReferenceLimit(ByVal partition As Integer) As ULong
        ' Like the prefix limit, this is a stored base raised to the reference padding, minus a
        ' stored amount.
        Return CULng(Math.Pow(EmbeddedData.ReadDouble(14328), GetItemReferencePadding(partition))) - CULng(EmbeddedData.ReadInt32(14336))
    End Function
    Public Shared Function GetCompanyPrefixPadding(ByVal partition As Integer) As Integer
        ValidatePartition(partition)

        ' Padding is a stored total minus the table entry, so a wider prefix leaves less padding.
        Return EmbeddedData.ReadInt32(14340) - CompanyPrefixBitsTable(partition)
    End Function
    Public Shared Function GetItemReferencePadding(ByVal partition As Integer) As Integer
        ValidatePartition(partition)

        Return EmbeddedData.ReadInt32(14344) - ItemReferenceBitsTable(partition)
    End Function
#End Region

#End Region

    Protected Overrides ReadOnly Property SchemeName() As String
        Get
            ' Returns the same resource string that Parse and ValidatePartition pass as the scheme
            ' name in their exceptions.
            Return StringResources.ReadString(26411)
        End Get
    End Property
    Protected Overrides ReadOnly Property TagUriBody() As String
        Get
            Return StringResources.ReadString(26028)
        End Get
    End Property
    Protected Overrides ReadOnly Property IdUriBody() As String
        Get
            Return StringResources.ReadString(30801)
        End Get
    End Property

#Region "Parameter Validation"
    ''' <summary>
    ''' Despite its name, Parse uses this to turn a prefix digit count into a partition number.
    ''' </summary>
    Protected Shared Function GetSerialPadding(ByVal itemReferenceDigitCount As Integer) As Byte
        ' The result is a stored constant minus the digit count, converted with CByte, so it must
        ' fit in the Byte range.
        Return CByte(EmbeddedData.ReadInt32(14348) - itemReferenceDigitCount)
    End Function
    Protected Shared Sub ValidatePartition(ByVal partition As Integer)
        ' Rejects partitions outside the two stored bounds and reports the scheme name, the field
        ' name, the bad value and the allowed range.
        If partition < EmbeddedData.ReadInt32(14352) Or partition > EmbeddedData.ReadInt32(14356) Then Throw New OffsetResolverException(StringResources.ReadString(26411), StringResources.ReadString(26546), partition, CByte(EmbeddedData.ReadInt32(14360)), CByte(EmbeddedData.ReadInt32(14364)))
    End Sub
#End Region
End Class
