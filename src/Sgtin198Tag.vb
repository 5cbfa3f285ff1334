' Models an SGTIN-198 EPC tag on top of EpcTag, where each field lives in the base class's bit
' storage and is read and written through GetField and SetField with bit positions and limits. The
' partition value controls how a fixed span is divided between company prefix and item reference,
' using two per-partition tables built once in the shared constructor. The serial number is kept
' as ASCII bytes and is validated on both encode and decode. ParseUri checks a URI against a
' regex, splits it, infers the partition from a digit count and builds a tag through the public
' constructor, which sets the fields in an order that this division requires.
Imports System.Text.RegularExpressions

<CLSCompliant(False)> _
Friend NotInheritable Class Sgtin198Tag
    Inherits EpcTag
    Implements IComparable(Of Sgtin198Tag), IEquatable(Of Sgtin198Tag)

#Region "Constants"

    Public Const Header4 As Byte = &H36 ' 00110110

    Public Const TagBitLength As Integer = 198
    Public Const SchemeName6 As String = "SGTIN-198"
    Public Const SchemeUri As String = "sgtin-198"

    Public Const SchemeShortName As String = "sgtin"

    Protected Const FilterPattern As String = "[0-7]"
    ''' <summary>
    ''' Seven alternatives, each a pair of digit runs joined by a dot whose lengths always add up to
    ''' 13 (12+1, 11+2 … 6+7), so one pattern covers every prefix/reference split; "0614141.812345"
    ''' matches the 7.6 alternative.
    ''' </summary>
    Protected Const PartitionPattern4 As String = "([0-9]{12}\.[0-9]{1}|[0-9]{11}\.[0-9]{2}|[0-9]{10}\.[0-9]{3}|[0-9]{9}\.[0-9]{4}|[0-9]{8}\.[0-9]{5}|[0-9]{7}\.[0-9]{6}|[0-9]{6}\.[0-9]{7})"
    ''' <summary>
    ''' One to 20 characters drawn from ! and ", the range % through /, digits, : through ?, upper
    ''' case, _ and lower case, so characters such as # $ @ or a space are rejected.
    ''' </summary>
    Protected Const SerialPattern As String = "([!""%-/0-9:-?A-Z_a-z]{1,20})"

    ''' <summary>
    ''' Joins filter digit, dotted prefix/reference pair and serial, so a body looks like
    ''' "3.0614141.812345.ABC".
    ''' </summary>
    Public Const BodyPattern As String = FilterPattern & "\." & PartitionPattern4 & "\." & SerialPattern
    ''' <summary>
    ''' Anchored at both ends, so any text before the urn prefix or after the serial makes the match
    ''' fail.
    ''' </summary>
    Public Const UriPattern As String = "^urn:epc:tag:" & SchemeUri & ":" & BodyPattern & "$"

    Public Const MinFilter As Byte = 0
    Public Const MaxFilter As Byte = 7

    Public Const MinPartition As Byte = 0
    Public Const MaxPartition As Byte = 6

    Public Const MinCompanyPrefix As ULong = 0
    Public Const MinItemReference As ULong = 0

    ' Min and max lengths of the serial number.
    Public Const MinSerialLength As Integer = 1
    Public Const MaxSerialLength As Integer = 20

    Protected Const BodyBitLength As Integer = 44
    Protected Const PartitionBitLength As Integer = 13

    ''' <summary>
    ''' Indexed by partition; read by GetCompanyPrefixBits and GetCompanyPrefixDigits, which check
    ''' the partition first, so an out-of-range index raises the resolver exception rather than an
    ''' array error.
    ''' </summary>
    Protected Shared ReadOnly CompanyPrefixBitTable As Integer()
    ''' <summary>
    ''' Indexed by partition like the company-prefix table; drives GetItemReferenceBits,
    ''' GetItemReferenceDigits, GetMaxCompanyPrefix and GetTagPattern.
    ''' </summary>
    Protected Shared ReadOnly ItemReferenceBitTable As Integer()

#End Region

    ''' <summary>
    ''' Runs once before first use of the class; each table is filled into a local array and only
    ''' then assigned, because ReadOnly shared fields can be set only here.
    ''' </summary>
    Shared Sub New()
        Dim table As Integer() = New Integer(EmbeddedData.ReadInt32(14820) - 1) {}
        table(EmbeddedData.ReadInt32(14824)) = EmbeddedData.ReadInt32(14828)
        table(EmbeddedData.ReadInt32(14832)) = EmbeddedData.ReadInt32(14836)
        table(EmbeddedData.ReadInt32(14840)) = EmbeddedData.ReadInt32(14844)
        table(EmbeddedData.ReadInt32(14848)) = EmbeddedData.ReadInt32(14852)
        table(EmbeddedData.ReadInt32(14856)) = EmbeddedData.ReadInt32(14860)
        table(EmbeddedData.ReadInt32(14864)) = EmbeddedData.ReadInt32(14868)
        table(EmbeddedData.ReadInt32(14872)) = EmbeddedData.ReadInt32(14876)
        CompanyPrefixBitTable = table
        table = New Integer(EmbeddedData.ReadInt32(14880) - 1) {}
        table(EmbeddedData.ReadInt32(14884)) = EmbeddedData.ReadInt32(14888)
        table(EmbeddedData.ReadInt32(14892)) = EmbeddedData.ReadInt32(14896)
        table(EmbeddedData.ReadInt32(14900)) = EmbeddedData.ReadInt32(14904)
        table(EmbeddedData.ReadInt32(14908)) = EmbeddedData.ReadInt32(14912)
        table(EmbeddedData.ReadInt32(14916)) = EmbeddedData.ReadInt32(14920)
        table(EmbeddedData.ReadInt32(14924)) = EmbeddedData.ReadInt32(14928)
        table(EmbeddedData.ReadInt32(14932)) = EmbeddedData.ReadInt32(14936)
        ItemReferenceBitTable = table
    End Sub

#Region "Constructors"
    ''' <summary>
    ''' Filter and partition are assigned before company prefix and item reference because those two
    ''' fields take their bit positions and maxima from Partition20; setting the partition
    ''' afterwards would also reset them.
    ''' </summary>
    Public Sub New(ByVal filter As Byte, ByVal partition As Byte, ByVal companyPrefixValue As ULong, ByVal itemReferenceValue As ULong, ByVal serialNumberValue As String)
        MyBase.New(EmbeddedData.ReadInt32(14940), CByte(EmbeddedData.ReadInt32(14944)))

        Me.Filter7 = filter
        Me.Partition20 = partition

        Me.CompanyPrefix = companyPrefixValue
        Me.ItemReference = itemReferenceValue
        Me.SerialNumber = serialNumberValue
    End Sub

    ''' <summary>
    ''' The raw bit length and words go straight to SetParts; each property then reads its value
    ''' from those stored bits on every access.
    ''' </summary>
    Protected Friend Sub New(ByVal epcTagBitLength As UShort, ByVal epcTag As UShort())
        SetParts(EmbeddedData.ReadInt32(14948), epcTagBitLength, epcTag, CByte(EmbeddedData.ReadInt32(14952)))
    End Sub
#End Region

#Region "Tag fields"
    ''' <summary>
    ''' Stored at fixed bit positions with fixed lower and upper bounds, independent of the
    ''' partition.
    ''' </summary>
    Public Property Filter7() As Byte
        Get
            Return CByte(Me.GetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(14516), EmbeddedData.ReadInt32(14520), CULng(EmbeddedData.ReadInt32(14524)), CULng(EmbeddedData.ReadInt32(14528))))
        End Get
        Set(ByVal value As Byte)
            SetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(14532), EmbeddedData.ReadInt32(14536), CULng(EmbeddedData.ReadInt32(14540)), CULng(EmbeddedData.ReadInt32(14544)), value)
        End Set
    End Property

    Public Property Partition20() As Byte
        Get
            Return CByte(Me.GetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(14548), EmbeddedData.ReadInt32(14552), CULng(EmbeddedData.ReadInt32(14556)), CULng(EmbeddedData.ReadInt32(14560))))
        End Get
        Protected Set(ByVal value As Byte)
            ' Only a real change of partition resets the company prefix and item reference, and it
            ' does so while the old partition is still stored, so the old bit spans are written
            ' before the split moves; assigning the same partition keeps both values.
            If value <> Partition20 Then
                CompanyPrefix = CULng(EmbeddedData.ReadInt32(14564))
                ItemReference = CULng(EmbeddedData.ReadInt32(14568))
                Me.SetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(14572), EmbeddedData.ReadInt32(14576), CULng(EmbeddedData.ReadInt32(14580)), CULng(EmbeddedData.ReadInt32(14584)), value)
            End If
        End Set
    End Property

    Public Property CompanyPrefix() As ULong
        Get
            ' One end of this span is a fixed position minus CompanyPrefixBits, and ItemReference
            ' uses the same difference as one of its ends, so the two fields stay adjacent while
            ' the boundary between them moves with the partition.
            Return Me.GetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(14588), EmbeddedData.ReadInt32(14592) - CompanyPrefixBits, CULng(EmbeddedData.ReadInt32(14596)), MaxCompanyPrefix)
        End Get
        Set(ByVal value As ULong)
            SetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(14600), EmbeddedData.ReadInt32(14604) - CompanyPrefixBits, CULng(EmbeddedData.ReadInt32(14608)), MaxCompanyPrefix, value)
        End Set
    End Property

    Public Property ItemReference() As ULong
        Get
            Return Me.GetField(StringResources.ReadString(31172), EmbeddedData.ReadInt32(14612) - CompanyPrefixBits, EmbeddedData.ReadInt32(14616), CULng(EmbeddedData.ReadInt32(14620)), MaxItemReference)
        End Get
        Set(ByVal value As ULong)
            Me.SetField(StringResources.ReadString(31172), EmbeddedData.ReadInt32(14624) - CompanyPrefixBits, EmbeddedData.ReadInt32(14628), CULng(EmbeddedData.ReadInt32(14632)), MaxItemReference, value)
        End Set
    End Property

    Public Property SerialNumber() As String
        Get
            ' Reads go through DecodeBytes and writes through EncodeString, so an invalid serial
            ' raises an error in either direction.
            Return GetField(StringResources.ReadString(2690), EmbeddedData.ReadInt32(14636), EmbeddedData.ReadInt32(14640), EmbeddedData.ReadInt32(14644), New EpcTag2.BytesFormatter(AddressOf DecodeBytes))
        End Get
        Set(ByVal value As String)
            Me.SetField(StringResources.ReadString(2690), EmbeddedData.ReadInt32(14648), EmbeddedData.ReadInt32(14652), EmbeddedData.ReadInt32(14656), New EpcTag2.BytesParser(AddressOf EncodeString), value)
        End Set
    End Property

    ''' <summary>
    ''' This and the following read-only properties pass the current partition to the shared
    ''' functions, each of which reaches CheckPartition.
    ''' </summary>
    Public ReadOnly Property MaxCompanyPrefix() As ULong
        Get
            Return GetMaxCompanyPrefix(Partition20)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixBits() As Integer
        Get
            Return GetCompanyPrefixBits(Partition20)
        End Get
    End Property

    Public ReadOnly Property ItemReferenceBits() As Integer
        Get
            Return GetItemReferenceBits(Partition20)
        End Get
    End Property

    Public ReadOnly Property MaxItemReference() As ULong
        Get
            Return GetMaxItemReference(Partition20)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixDigits() As Integer
        Get
            Return GetCompanyPrefixDigits(Partition20)
        End Get
    End Property

    Public ReadOnly Property ItemReferenceDigits() As Integer
        Get
            Return GetItemReferenceDigits(Partition20)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Filter digit, separator, then the prefix, reference and serial built by GetTagPattern.
    ''' </summary>
    Public Overrides Function GetBody() As String
        Return Me.Filter7.ToString() & StringResources.ReadString(2903) & GetTagPattern()
    End Function

    ''' <summary>
    ''' Builds five pieces and concatenates them; each number is formatted with a format string made
    ''' by appending a digit count to a resource prefix, so the count sets the width of the printed
    ''' number.
    ''' </summary>
    Public Overrides Function GetTagPattern() As String
        Dim companyPrefixDigitsCount As Integer = ItemReferenceBits
        Dim itemReferenceDigitsCount As Integer = EmbeddedData.ReadInt32(14660) - ItemReferenceBits

        Dim parts As String() = New String(EmbeddedData.ReadInt32(14664) - 1) {}

        parts(EmbeddedData.ReadInt32(14668)) = Me.CompanyPrefix.ToString(StringResources.ReadString(26633) & companyPrefixDigitsCount.ToString())
        parts(EmbeddedData.ReadInt32(14672)) = StringResources.ReadString(2903)
        parts(EmbeddedData.ReadInt32(14676)) = Me.ItemReference.ToString(StringResources.ReadString(26633) & itemReferenceDigitsCount.ToString())
        parts(EmbeddedData.ReadInt32(14680)) = StringResources.ReadString(2903)
        parts(EmbeddedData.ReadInt32(14684)) = Me.SerialNumber

        Return String.Concat(parts)
    End Function

    ''' <summary>
    ''' Accepts any object; TryCast gives Nothing for anything that is not an EpcTag2, and that
    ''' Nothing is passed on to the comparison.
    ''' </summary>
    Public Function CompareTo10(ByVal obj As Object) As Integer
        Return CompareTags(Me, TryCast(obj, EpcTag2))
    End Function

    Public Overloads Function CompareTo(ByVal other As Sgtin198Tag) As Integer Implements IComparable(Of Sgtin198Tag).CompareTo
        Return CompareTags(Me, other)
    End Function

    ''' <summary>
    ''' Equality is defined through CompareTags, so it uses the same bit comparison as ordering.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As Sgtin198Tag) As Boolean Implements IEquatable(Of Sgtin198Tag).Equals
        Return CompareTags(Me, other) = EmbeddedData.ReadInt32(14688)
    End Function

#Region "Public shared methods"

    Public Shared Function CompareTags(ByVal lhs As EpcTag2, ByVal rhs As EpcTag2) As Integer
        ' Both tags are compared as EpcTag2 values, so tags of other schemes can be compared with
        ' this one.
        Return BitVector3.Compare(lhs, rhs)
    End Function

    Public Shared Function ParseUri(ByVal uriString As String) As EpcTag

        ' On a failed match the scheme name and the original input go into the exception.
        If Regex.Match(uriString, StringResources.ReadString(31201)).Success Then
            Dim uriStringLocal As String = uriString

            Dim parts2 As String()
            Dim parts3 As String()

            Dim itemCode_14orLess As Byte
            Dim partition As Byte
            Dim companyPrefixValue As ULong
            Dim itemReferenceValue As ULong
            Dim Serial As String

            Dim separators As Char() = New Char(EmbeddedData.ReadInt32(14692) - 1) {}
            separators(EmbeddedData.ReadInt32(14696)) = ChrW(EmbeddedData.ReadInt32(14700))
            ' Splitting happens in two stages: the whole URI on one separator, then one selected
            ' piece on another, leaving filter, prefix, reference and serial at fixed positions in
            ' parts2.
            parts3 = uriStringLocal.Split(separators)

            Dim parts3part2 As String = parts3(EmbeddedData.ReadInt32(14704))
            separators = New Char(EmbeddedData.ReadInt32(14708) - 1) {}
            separators(EmbeddedData.ReadInt32(14712)) = ChrW(EmbeddedData.ReadInt32(14716))
            parts2 = parts3part2.Split(separators)

            itemCode_14orLess = CByte(parts2(EmbeddedData.ReadInt32(14720)))
            ' The partition does not appear in the URI; it is inferred from the length of one
            ' digit run through ComputePadding, which is why the partition pattern links run
            ' lengths to partitions.
            partition = ComputePadding(parts2(EmbeddedData.ReadInt32(14724)).Length)
            companyPrefixValue = CULng(parts2(EmbeddedData.ReadInt32(14728)))
            itemReferenceValue = CULng(parts2(EmbeddedData.ReadInt32(14732)))
            Serial = parts2(EmbeddedData.ReadInt32(14736))

            ' Going through the public constructor keeps the field order that the partition layout
            ' needs.
            Return New Sgtin198Tag(itemCode_14orLess, partition, companyPrefixValue, itemReferenceValue, Serial)
        Else
            Throw New NamedResolverException(StringResources.ReadString(26460), uriString)
        End If

    End Function

    Public Shared Function GetMaxCompanyPrefix(ByVal partition As Integer) As ULong
        ' Computed as a Double power, then converted to ULong before the subtraction; the
        ' partition is checked inside GetItemReferenceBits.
        Return CULng(Math.Pow(EmbeddedData.ReadDouble(14740), GetItemReferenceBits(partition))) - CULng(EmbeddedData.ReadInt32(14748))
    End Function

    Public Shared Function GetCompanyPrefixBits(ByVal partition As Integer) As Integer
        CheckPartition(partition)
        Return CompanyPrefixBitTable(partition)
    End Function

    Public Shared Function GetItemReferenceBits(ByVal partition As Integer) As Integer
        CheckPartition(partition)
        Return ItemReferenceBitTable(partition)
    End Function

    Public Shared Function GetMaxItemReference(ByVal partition As Integer) As ULong
        ' Same Double-power scheme, with the exponent taken from the item-reference digit count.
        Return CULng(Math.Pow(EmbeddedData.ReadDouble(14752), GetItemReferenceDigits(partition))) - CULng(EmbeddedData.ReadInt32(14760))
    End Function

    Public Shared Function GetCompanyPrefixDigits(ByVal partition As Integer) As Integer
        CheckPartition(partition)
        ' Digit counts are a constant minus the per-partition table entry, so they change in the
        ' opposite direction to the table value.
        Return EmbeddedData.ReadInt32(14764) - CompanyPrefixBitTable(partition)
    End Function

    Public Shared Function GetItemReferenceDigits(ByVal partition As Integer) As Integer
        CheckPartition(partition)
        Return EmbeddedData.ReadInt32(14768) - ItemReferenceBitTable(partition)
    End Function

    Public Shared Function IsValidSerialNumber(ByVal serial As String) As Boolean

        ' The serial must match the base pattern and pass two length bounds; each bound is turned
        ' into 1 or 0 and compared, and the non-short-circuit And evaluates both.
        If Not EpcTag.MatchesPattern(serial) OrElse Not ((If(EmbeddedData.ReadInt32(14772) > serial.Length, 1, 0) = EmbeddedData.ReadInt32(14776)) And (If(serial.Length > EmbeddedData.ReadInt32(14780), 1, 0) = EmbeddedData.ReadInt32(14784))) Then
            Return EmbeddedData.ReadInt32(14788) <> 0
        End If

        Return EmbeddedData.ReadInt32(14792) <> 0
    End Function

    Public Shared Function EncodeString(ByVal serial As String) As Byte()

        Dim encoding As Byte()

        ' Trimming comes before validation, so surrounding whitespace neither fails the pattern
        ' nor counts toward the length.
        serial = serial.Trim()

        If Not IsValidSerialNumber(serial) Then
            Throw New DetailedResolverException(StringResources.ReadString(26460), StringResources.ReadString(2690), serial)
        End If

        encoding = EpcTag.EncodeAscii(serial)
        ' ReDim Preserve gives the array a fixed size, keeping the leading bytes, padding a
        ' shorter result with zero bytes and dropping any bytes past the end.
        ReDim Preserve encoding(EmbeddedData.ReadInt32(14796) - 1)

        Return encoding
    End Function

    Public Shared Function DecodeBytes(ByVal bytes As Byte()) As String

        Dim serial As String
        ' Any decoding exception is replaced by a DetailedResolverException carrying the raw
        ' bytes; the original exception is not attached.
        Try
            serial = EpcTag.DecodeAscii(bytes)
        Catch ex As Exception
            Throw New DetailedResolverException(StringResources.ReadString(26460), StringResources.ReadString(27009), bytes)
        End Try

        ' The decoded text is validated again, so stored bits that decode to an invalid serial
        ' fail when the property is read.
        If Not IsValidSerialNumber(serial) Then
            Throw New DetailedResolverException(StringResources.ReadString(26460), StringResources.ReadString(2690), serial)
        End If

        Return serial
    End Function

#End Region

#Region "Protected members"

    ''' <summary>
    ''' The same resource string is the first argument of every exception thrown in this class.
    ''' </summary>
    Protected Overrides ReadOnly Property SchemeName() As String
        Get
            Return StringResources.ReadString(26460)
        End Get
    End Property

    Protected Overrides ReadOnly Property TagUriBody() As String
        Get
            Return StringResources.ReadString(26086)
        End Get
    End Property

    Protected Overrides ReadOnly Property IdUriBody() As String
        Get
            Return StringResources.ReadString(31599)
        End Get
    End Property

    ''' <summary>
    ''' Subtracts a digit-run length from a constant; ParseUri uses it to turn that length into a
    ''' partition number.
    ''' </summary>
    Protected Shared Function ComputePadding(ByVal itemReferenceLength As Integer) As Byte
        Return CByte(EmbeddedData.ReadInt32(14800) - itemReferenceLength)
    End Function

    Protected Shared Sub CheckPartition(ByVal partition As Integer)
        ' Or evaluates both bounds; the exception reports the bad partition together with the
        ' allowed range.
        If partition < EmbeddedData.ReadInt32(14804) Or EmbeddedData.ReadInt32(14808) < partition Then
            Throw New OffsetResolverException(StringResources.ReadString(26460), StringResources.ReadString(26546), partition, CByte(EmbeddedData.ReadInt32(14812)), CByte(EmbeddedData.ReadInt32(14816)))
        End If
    End Sub

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Values 0 through 7 fit within MinFilter..MaxFilter and the [0-7] filter pattern.
    ''' </summary>
    Friend Enum FilterType As Byte
        AllOthers = 0
        PointOfSale = 1
        FullCase = 2
        Reserved3 = 3
        InnerPack = 4
        UnitLoad = 5
        UnitInsideRetail = 6
        ComponentPart = 7
    End Enum

#End Region
End Class
