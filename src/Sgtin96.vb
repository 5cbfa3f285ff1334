' Models an SGTIN-96 tag as a 96-bit value. The filter, partition, company prefix, item reference
' and serial number are each read and written through the base class's GetField and SetField,
' using a field name, bit offsets and lower and upper limits. The partition value selects, through
' two static tables built in the shared constructor, how many bits and decimal digits the company
' prefix takes. The item reference gets what is left, so every prefix and item accessor depends on
' the current partition. Parse checks a URN against a pattern, splits it, derives the partition
' from the prefix text's length and calls the public constructor, which must set the partition
' before the prefix and item. Ordering and equality both delegate to BitVector3.Compare.
Imports System.Text.RegularExpressions

''' <summary>
''' (Near) Direct Representation of an SGTIN-96 EPC
''' </summary>
''' <remarks>
''' Any inconsistencies will be reported via exceptions
''' </remarks>
<CLSCompliantAttribute(False)> _
Friend NotInheritable Class Sgtin96
    Inherits EpcTag
    Implements IComparable(Of Sgtin96)
    Implements IEquatable(Of Sgtin96)

#Region " Constants & Other Static Elements "

    ''' <summary>
    ''' Header byte for the SGTIN-96 scheme; the S suffix makes the literal a Short, which narrows
    ''' to Byte at compile time.
    ''' </summary>
    Public Const Header5 As Byte = &H30S
    Public Const BitLength As Integer = 96

    Public Const UpperSchemeName As String = "SGTIN-96" 'This is the most commonly refered to variation of SGTIN 
    Public Const LowerSchemeName As String = "sgtin-96" 'used for URIs
    Public Const ShortSchemeName As String = "sgtin"

    ''' <summary>
    ''' A single digit from 0 to 7, so the filter fits in three bits.
    ''' </summary>
    Protected Const FilterPattern As String = "[0-7]"

    ''' <remarks>
    ''' Digits are in descending order but each max length preceeds its own PartitionValue.
    ''' </remarks>
    Protected Const CompanyPrefixPattern5 As String = _
        "([0-9]{12}\.[0-9]{1}|[0-9]{11}\.[0-9]{2}|[0-9]{10}\.[0-9]{3}|[0-9]{9}\.[0-9]{4}|[0-9]{8}\.[0-9]{5}|[0-9]{7}\.[0-9]{6}|[0-9]{6}\.[0-9]{7})"

    ''' <summary>
    ''' Accepts "0" and "123" but rejects "0123", so each serial has exactly one text form.
    ''' </summary>
    Protected Const SerialPattern As String = "(0|[1-9][0-9]{0,11})" 'Zero or Upto 12 digits with No Preceeding zeros

    ''' <summary>
    ''' Joins filter, prefix.item and serial with dots; for example "3.0614141.812345.6789" matches
    ''' through the 7-digit prefix and 6-digit item alternative.
    ''' </summary>
    Public Const ValuePattern As String = _
        FilterPattern + "\." + CompanyPrefixPattern5 + "\." + SerialPattern

    ''' <summary>
    ''' Anchored at both ends, so text before or after the URN makes the match fail.
    ''' </summary>
    Public Const UriPattern As String = _
        "^" + "urn:epc:tag:sgtin-96:" + ValuePattern + "$"

    ''' <summary>
    ''' Filter meanings for the three filter bits; values 3 and 5 carry no meaning here.
    ''' </summary>
    Friend Enum SgtinFilter As Byte

        AllOthers = 0
        PointOfSale = 1
        FullCase = 2
        ReservedThree = 3
        InnerPack = 4
        ReservedFive = 5
        UnitLoad = 6
        Component = 7

    End Enum

    ''' <summary>
    ''' MinPartition and MaxPartition borrow enum members only for their numbers, 0 and 6, giving
    ''' seven partitions that match the seven prefix alternatives in the pattern.
    ''' </summary>
    Public Const MinFilter As Byte = SgtinFilter.AllOthers

    Public Const MaxFilter As Byte = SgtinFilter.Component

    Public Const MinPartition As Byte = SgtinFilter.AllOthers

    Public Const MaxPartition As Byte = SgtinFilter.UnitLoad

    Public Const MinCompanyPrefix As ULong = &H0
    Public Const MinItemReference As ULong = 0
    Public Const MinSerialNumber As ULong = 0
    ''' <summary>
    ''' 2^38 - 1, the largest value that fits a 38-bit serial field.
    ''' </summary>
    Public Const MaxSerialNumber As ULong = &H3FFFFFFFFFUL

    ''' <summary>
    ''' The partition decides how these 44 bits are split between prefix and item reference.
    ''' </summary>
    Protected Const CompanyItemBits As Integer = 44 'Total bits available for company prefix and item reference
    ''' <summary>
    ''' The prefix and item reference digits add up to this count in every alternative of the prefix
    ''' pattern.
    ''' </summary>
    Protected Const ItemDigitCount As Integer = 13

    'Bit length of the company prefix for each partition value
    Protected Shared ReadOnly CompanyPrefixBitTable() As Integer
    'Number of decimal digits of the company prefix for each partition value
    Protected Shared ReadOnly CompanyPrefixDigitTable() As Integer

    ''' <summary>
    ''' Fills both lookup tables from EmbeddedData, one entry per partition index. Every prefix and
    ''' item size accessor reads them, so they must be complete before any instance is built.
    ''' </summary>
    Shared Sub New()

        Dim table As Integer() = New Integer(EmbeddedData.ReadInt32(15264) - 1) {}
        table(EmbeddedData.ReadInt32(15268)) = EmbeddedData.ReadInt32(15272)
        table(EmbeddedData.ReadInt32(15276)) = EmbeddedData.ReadInt32(15280)
        table(EmbeddedData.ReadInt32(15284)) = EmbeddedData.ReadInt32(15288)
        table(EmbeddedData.ReadInt32(15292)) = EmbeddedData.ReadInt32(15296)
        table(EmbeddedData.ReadInt32(15300)) = EmbeddedData.ReadInt32(15304)
        table(EmbeddedData.ReadInt32(15308)) = EmbeddedData.ReadInt32(15312)
        table(EmbeddedData.ReadInt32(15316)) = EmbeddedData.ReadInt32(15320)

        ' Assigned only here, so the ReadOnly table is fixed for the life of the process.
        CompanyPrefixBitTable = table

        table = New Integer(EmbeddedData.ReadInt32(15324) - 1) {}
        table(EmbeddedData.ReadInt32(15328)) = EmbeddedData.ReadInt32(15332)
        table(EmbeddedData.ReadInt32(15336)) = EmbeddedData.ReadInt32(15340)
        table(EmbeddedData.ReadInt32(15344)) = EmbeddedData.ReadInt32(15348)
        table(EmbeddedData.ReadInt32(15352)) = EmbeddedData.ReadInt32(15356)
        table(EmbeddedData.ReadInt32(15360)) = EmbeddedData.ReadInt32(15364)
        table(EmbeddedData.ReadInt32(15368)) = EmbeddedData.ReadInt32(15372)
        table(EmbeddedData.ReadInt32(15376)) = EmbeddedData.ReadInt32(15380)

        CompanyPrefixDigitTable = table

    End Sub

#End Region

    ''' <param name="filterValue">
    ''' Filter value
    ''' </param>
    ''' <param name="partitionValue">
    ''' Partition value
    ''' </param>
    ''' <param name="prefixValue">
    ''' GTIN CompanyPrefix
    ''' </param>
    ''' <param name="itemValue">
    ''' GTIN ItemReference
    ''' </param>
    ''' <param name="serialValue">
    ''' Serial number
    ''' </param>
    Public Sub New(ByVal filterValue As Byte, _
                    ByVal partitionValue As Byte, _
                    ByVal prefixValue As ULong, _
                    ByVal itemValue As ULong, _
                    ByVal serialValue As ULong)

        ' The base storage is set up first because every property setter below writes into it.
        MyBase.New(EmbeddedData.ReadInt32(15384), CByte(EmbeddedData.ReadInt32(15388)))

        ' Partition21 must be set before CompanyPrefix and ItemReference. Changing it clears both,
        ' and their bit offsets and maxima come from the partition, so setting them earlier would
        ' write to the wrong bits or be erased.
        Filter8 = filterValue
        Partition21 = partitionValue
        CompanyPrefix = prefixValue
        ItemReference = itemValue
        SerialNumber = serialValue

    End Sub

    ''' <param name="bitCount">
    ''' Bit Length of the EPC
    ''' </param>
    ''' <param name="words">
    ''' Array of unsigned 16 bit integers that express the bits of the EPC.
    ''' </param>
    Protected Friend Sub New(ByVal bitCount As UShort, ByVal words() As UShort)
        ' Loads the bits in bulk through SetParts instead of going through the property setters.
        SetParts(EmbeddedData.ReadInt32(15392), bitCount, words, CByte(EmbeddedData.ReadInt32(15396)))
    End Sub

    Public Property Filter8() As Byte
        Get
            ' The filter sits at fixed offsets, unlike the prefix and item fields, whose positions
            ' move with the partition.
            Return CByte(GetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(14956), EmbeddedData.ReadInt32(14960), CULng(EmbeddedData.ReadInt32(14964)), CULng(EmbeddedData.ReadInt32(14968))))
        End Get
        Set(ByVal value As Byte)
            SetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(14972), EmbeddedData.ReadInt32(14976), CULng(EmbeddedData.ReadInt32(14980)), CULng(EmbeddedData.ReadInt32(14984)), value)
        End Set
    End Property

    Public Property Partition21() As Byte
        Get
            Return CByte(GetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(14988), EmbeddedData.ReadInt32(14992), CULng(EmbeddedData.ReadInt32(14996)), CULng(EmbeddedData.ReadInt32(15000))))
        End Get
        Protected Set(ByVal value As Byte)
            ' Only an actual change resets the other fields, so assigning the current partition
            ' keeps the prefix and item intact.
            If value <> Partition21 Then
                'reset company prefix and item reference
                CompanyPrefix = CULng(EmbeddedData.ReadInt32(15004))
                ItemReference = CULng(EmbeddedData.ReadInt32(15008))
                ' The resets above run while the old partition is still stored, so they clear the
                ' bits under the old layout before the new partition is written.
                SetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(15012), EmbeddedData.ReadInt32(15016), CULng(EmbeddedData.ReadInt32(15020)), CULng(EmbeddedData.ReadInt32(15024)), value)
            End If
        End Set
    End Property

    Public Property CompanyPrefix() As ULong
        Get
            ' The field's start offset is reduced by CompanyPrefixBits and its upper limit is
            ' MaxCompanyPrefix, so both follow the current partition.
            Return GetField(StringResources.ReadString(26577), _
                               EmbeddedData.ReadInt32(15028), EmbeddedData.ReadInt32(15032) - CompanyPrefixBits, CULng(EmbeddedData.ReadInt32(15036)), MaxCompanyPrefix)
        End Get
        Set(ByVal value As ULong)

            SetField(StringResources.ReadString(26577), _
                        EmbeddedData.ReadInt32(15040), EmbeddedData.ReadInt32(15044) - CompanyPrefixBits, CULng(EmbeddedData.ReadInt32(15048)), MaxCompanyPrefix, value)

        End Set
    End Property

    Public Property ItemReference() As ULong 'Zero-Based
        Get
            ' The offset shifts by CompanyPrefixBits, placing the item reference right after the
            ' prefix, and MaxItemReference bounds it.
            Return GetField(StringResources.ReadString(31172), EmbeddedData.ReadInt32(15052) - CompanyPrefixBits, EmbeddedData.ReadInt32(15056), CULng(EmbeddedData.ReadInt32(15060)), MaxItemReference)
        End Get
        Set(ByVal value As ULong)
            SetField(StringResources.ReadString(31172), EmbeddedData.ReadInt32(15064) - CompanyPrefixBits, EmbeddedData.ReadInt32(15068), CULng(EmbeddedData.ReadInt32(15072)), MaxItemReference, value)
        End Set
    End Property

    Public Property SerialNumber() As ULong
        Get
            ' The upper limit is read as a 64-bit value because the 38-bit maximum does not fit in
            ' an Int32.
            Return GetField(StringResources.ReadString(2690), EmbeddedData.ReadInt32(15076), EmbeddedData.ReadInt32(15080), CULng(EmbeddedData.ReadInt32(15084)), CULng(EmbeddedData.ReadInt64(15088)))
        End Get
        Set(ByVal value As ULong)
            SetField(StringResources.ReadString(2690), EmbeddedData.ReadInt32(15096), EmbeddedData.ReadInt32(15100), CULng(EmbeddedData.ReadInt32(15104)), CULng(EmbeddedData.ReadInt64(15108)), value)
        End Set
    End Property

    ''' <summary>
    ''' This and the five properties below recompute from Partition21 on every access. Each goes
    ''' through ValidatePartition, so an out-of-range partition throws here as well.
    ''' </summary>
    Public ReadOnly Property MaxCompanyPrefix() As ULong
        Get
            Return GetMaxCompanyPrefix(Partition21)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixBits() As Integer
        Get
            Return GetCompanyPrefixBits(Partition21)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixDigits() As Integer
        Get
            Return GetCompanyPrefixDigits(Partition21)
        End Get
    End Property

    Public ReadOnly Property MaxItemReference() As ULong
        Get
            Return GetMaxItemReference(Partition21)
        End Get
    End Property

    Public ReadOnly Property ItemReferenceBits() As Integer
        Get
            Return GetItemReferenceBits(Partition21)
        End Get
    End Property

    Public ReadOnly Property ItemReferenceDigits() As Integer
        Get
            Return GetItemReferenceDigits(Partition21)
        End Get
    End Property

#Region " String Formatting "

    ''' <returns>
    ''' A Friendly human readable rendering of the URN rendering of the object.
    ''' </returns>
    Public Overrides Function GetBody() As String
        ' Prefixes the tag pattern with the filter value and a separator.
        Return Filter8.ToString + StringResources.ReadString(2903) + GetTagPattern()
    End Function

    Public Overrides Function GetTagPattern() As String
        ' The item digit count is a fixed total minus the prefix digit count, so the two fields
        ' together always span the same number of characters.
        Dim prefixDigits As Integer = CompanyPrefixDigits
        Dim itemDigits As Integer = EmbeddedData.ReadInt32(15116) - CompanyPrefixDigits
        Dim parts As String() = New String(EmbeddedData.ReadInt32(15120) - 1) {}
        ' Each digit count is appended to a format text, so the rendered width follows the
        ' partition instead of the numeric value.
        parts(EmbeddedData.ReadInt32(15124)) = CompanyPrefix.ToString(StringResources.ReadString(26633) + prefixDigits.ToString)
        parts(EmbeddedData.ReadInt32(15128)) = StringResources.ReadString(2903)
        parts(EmbeddedData.ReadInt32(15132)) = ItemReference.ToString(StringResources.ReadString(26633) + itemDigits.ToString)
        parts(EmbeddedData.ReadInt32(15136)) = StringResources.ReadString(2903)
        parts(EmbeddedData.ReadInt32(15140)) = SerialNumber.ToString()
        ' Five parts in order: prefix, separator, item reference, separator, serial.
        Return String.Concat(parts)
    End Function

    ''' <summary>
    ''' This is just the GTIN Portion
    ''' </summary>
    ''' <returns>
    ''' A Friendly human readable rendering of the URN rendering of the object.
    ''' This is just the GTIN Portion.
    ''' </returns>
    Public Function ToGtinString() As String

        ' Formats the same way as GetTagPattern but omits the serial and filter.
        Dim prefixDigits As Integer = CompanyPrefixDigits
        Dim itemText As String, itemDigits As Integer

        itemDigits = EmbeddedData.ReadInt32(15144) - CompanyPrefixDigits
        itemText = ItemReference.ToString(StringResources.ReadString(26633) + itemDigits.ToString)

        ' Splits the formatted item text: a leading slice is placed before the prefix and the
        ' remainder goes after the separator.
        Return itemText.Substring(EmbeddedData.ReadInt32(15148), EmbeddedData.ReadInt32(15152)) + CompanyPrefix.ToString(StringResources.ReadString(26633) + prefixDigits.ToString) + StringResources.ReadString(2903) + itemText.Substring(EmbeddedData.ReadInt32(15156))

    End Function

#End Region

    ''' <summary>
    ''' TryCast yields Nothing for anything that is not an EpcTag2, and Compare then receives
    ''' Nothing as its second argument.
    ''' </summary>
    Public Function CompareTo11(ByVal obj As Object) As Integer
        Return Compare(Me, TryCast(obj, EpcTag2))
    End Function

    Public Function CompareTo(ByVal other As Sgtin96) As Integer Implements IComparable(Of Sgtin96).CompareTo
        Return Compare(Me, other)
    End Function

    Public Overloads Function Equals(ByVal other As Sgtin96) As Boolean Implements IEquatable(Of Sgtin96).Equals
        ' Equality is defined through the same ordering as CompareTo, so both agree on which tags
        ' match.
        Return (Compare(Me, other) = EmbeddedData.ReadInt32(15160))
    End Function

    Public Overloads Shared Function Compare(ByVal first As EpcTag2, ByVal second As EpcTag2) As Integer
        ' Shared by CompareTo, CompareTo11 and Equals, so all three use a single ordering.
        Return BitVector3.Compare(first, second)
    End Function

#Region " Factory methods "

    Protected Shared Sub CreateArgumentError(ByVal scheme As String, ByVal uri As String)
        Dim argumentError As Exception
        Dim message As String = String.Format(StringResources.ReadString(31610), uri, scheme)
        argumentError = New ArgumentException(uri, message)
    End Sub

    ''' <summary>
    ''' Parses string representation and creates a new SGTIN-96
    ''' instance.
    ''' </summary>
    ''' <param name="uri">uri rendering of the tag as URN </param>
    ''' <returns> a new instance </returns>
    Public Shared Shadows Function Parse(ByVal uri As String) As EpcTag
        ' Text that does not match the pattern falls through to the exception at the end. After a
        ' match, the URN is split on one separator to isolate the body, and the body is split
        ' again into its values.
        If Regex.Match(uri, StringResources.ReadString(31675)).Success Then
            Dim text As String = uri
            Dim separators As Char() = New Char(EmbeddedData.ReadInt32(15164) - 1) {}
            separators(EmbeddedData.ReadInt32(15168)) = ChrW(EmbeddedData.ReadInt32(15172))
            Dim fields() As String = text.Split(separators)
            Dim body As String = fields(EmbeddedData.ReadInt32(15176))
            separators = New Char(EmbeddedData.ReadInt32(15180) - 1) {}
            separators(EmbeddedData.ReadInt32(15184)) = ChrW(EmbeddedData.ReadInt32(15188))
            Dim values() As String = body.Split(separators)

            ' The pattern admits only digits in these positions, so the conversions below see
            ' numeric text.
            Dim header As Byte = CByte(values(EmbeddedData.ReadInt32(15192)))
            ' The partition comes from the length of the prefix text, not its value. Converting
            ' "0614141" to a number would drop the leading zero and lose the 7-digit width.
            Dim partitionValue As Byte = GetPartitionValue(values(EmbeddedData.ReadInt32(15196)).Length)

            Dim prefixValue As ULong = CULng(values(EmbeddedData.ReadInt32(15200)))
            Dim itemValue As ULong = CULng(values(EmbeddedData.ReadInt32(15204)))
            Dim serialValue As ULong = CULng(values(EmbeddedData.ReadInt32(15208)))

            ' The constructor sets the partition before the prefix and item, so those two are
            ' checked against limits derived from the parsed digit count.
            Return New Sgtin96(header, partitionValue, prefixValue, itemValue, serialValue)
        End If
        ' Reports the scheme name together with the text that failed to match.
        Throw New NamedResolverException(StringResources.ReadString(26443), uri)
    End Function

#End Region

    Public Shared Function GetMaxCompanyPrefix(ByVal partition As Integer) As ULong
        ' Raises a Double base to the prefix digit count and subtracts a value. Because the digit
        ' count comes through GetCompanyPrefixDigits, an invalid partition throws before Math.Pow
        ' runs.
        Return CULng(Math.Pow(EmbeddedData.ReadDouble(15212), GetCompanyPrefixDigits(partition))) - CULng(EmbeddedData.ReadInt32(15220))
    End Function

    Public Shared Function GetCompanyPrefixBits(ByVal partition As Integer) As Integer
        ValidatePartition(partition)
        Return CompanyPrefixBitTable(partition)
    End Function

    Public Shared Function GetCompanyPrefixDigits(ByVal partition As Integer) As Integer
        ValidatePartition(partition)
        Return CompanyPrefixDigitTable(partition)
    End Function

    Public Shared Function GetMaxItemReference(ByVal partition As Integer) As ULong
        Return CULng(Math.Pow(EmbeddedData.ReadDouble(15224), GetItemReferenceDigits(partition))) - CULng(EmbeddedData.ReadInt32(15232))
    End Function

    Public Shared Function GetItemReferenceBits(ByVal partition As Integer) As Integer
        ValidatePartition(partition)
        ' Whatever bits the prefix does not take go to the item reference.
        Return EmbeddedData.ReadInt32(15236) - CompanyPrefixBitTable(partition)
    End Function

    Public Shared Function GetItemReferenceDigits(ByVal partition As Integer) As Integer
        ValidatePartition(partition)
        ' Likewise, whatever digits the prefix does not take go to the item reference.
        Return EmbeddedData.ReadInt32(15240) - CompanyPrefixDigitTable(partition)
    End Function

    Protected Overrides ReadOnly Property SchemeName() As String
        Get
            ' The same resource text names the scheme in the exceptions thrown by Parse and
            ' ValidatePartition.
            Return StringResources.ReadString(26443)
        End Get
    End Property

    Protected Overrides ReadOnly Property TagUriBody() As String
        Get
            Return StringResources.ReadString(25996)
        End Get
    End Property

    Protected Overrides ReadOnly Property IdUriBody() As String
        Get
            Return StringResources.ReadString(31599)
        End Get
    End Property

    Protected Shared Function GetPartitionValue(ByVal digitCount As Integer) As Byte
        ' Maps a prefix digit count back to its partition by subtraction, so each extra prefix
        ' digit lowers the partition by one.
        Return CByte(EmbeddedData.ReadInt32(15244) - digitCount)
    End Function

    Protected Shared Sub ValidatePartition(ByVal partition As Integer)
        ' Bounds come from EmbeddedData. The exception carries the scheme, the partition field
        ' name used by Partition21, the rejected value and both bounds.
        If partition < EmbeddedData.ReadInt32(15248) Or EmbeddedData.ReadInt32(15252) < partition Then
            Throw New OffsetResolverException(StringResources.ReadString(26443), StringResources.ReadString(26546), partition, CByte(EmbeddedData.ReadInt32(15256)), CByte(EmbeddedData.ReadInt32(15260)))
        End If
    End Sub

End Class
