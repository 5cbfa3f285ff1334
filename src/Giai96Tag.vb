' Models a GIAI-96 EPC tag whose filter, partition, company prefix and serial number live as bit
' fields inside the EpcTag base and are read and written through GetField/SetField. The partition
' is the key piece of state: two shared tables indexed by partition give the company prefix's bit
' length and digit count. The serial number's bit range and limits are derived from those tables.
' Parse turns a URI into the four values and hands them to the public constructor, whose setters
' store them. GetBody and GetTagPattern turn the stored fields back into text.
Imports System.Text.RegularExpressions

''' <summary> A GIAI-96-tagazonosító. </summary>
<CLSCompliant(False)> _
Friend NotInheritable Class Giai96Tag
    Inherits EpcTag
    Implements IComparable(Of Giai96Tag), IEquatable(Of Giai96Tag)

#Region " Konstansok "

    Public Const SchemeCode As Byte = 52
    Public Const HeaderValue As Integer = 96

    ''' <summary> Az "GIAI-96", mint EPC-környezet </summary>
    Public Const TagTypeName As String = "GIAI-96"
    ''' <summary> Az "giai-96", mint EPC-környezet </summary>
    Public Const UriTypeName As String = "giai-96"
    ''' <summary> Az "giai", mint EPC-környezet </summary>
    Public Const UriPrefix As String = "giai"

    Protected Const FilterPattern As String = "[0-7]"
    ''' <summary>
    ''' Each alternative pairs a company prefix of 12 down to 6 digits with a serial of at most 13
    ''' up to 19 digits, so the two together never exceed 25 digits. Serials have no leading zeros
    ''' except the single value 0.
    ''' </summary>
    Protected Const CompanyAndSerialPattern As String = _
                "([0-9]{12}\.(0|[1-9][0-9]{0,12})|[0-9]{11}\.(0|[1-9][0-9]{0,13})|" & _
                "[0-9]{10}\.(0|[1-9][0-9]{0,14})|[0-9]{9}\.(0|[1-9][0-9]{0,15})|" & _
                "[0-9]{8}\.(0|[1-9][0-9]{0,16})|[0-9]{7}\.(0|[1-9][0-9]{0,17})|" & _
                "[0-9]{6}\.(0|[1-9][0-9]{0,18}))"
    Public Const BodyPattern As String = FilterPattern & "\." & CompanyAndSerialPattern
    Public Const UriPattern As String = "^urn:epc:tag:giai-96:" & BodyPattern & "$"

    Public Const MinFilter As Byte = 0
    Public Const MaxFilter As Byte = 7

    Public Const MinPartition As Byte = 0
    Public Const MaxPartition As Byte = 6

    Public Const MinCompanyPrefix As ULong = 0
    Public Const MinSerialNumber As ULong = 0

#End Region

#Region " Változók "

    Protected Const TotalBitLength As Integer = 82
    Protected Const PartitionBitCount As Integer = 25

    ''' <summary>
    ''' Both tables are indexed by partition value and are read only after ValidatePartition has
    ''' checked that index.
    ''' </summary>
    Protected Shared ReadOnly CompanyPrefixBitLengths As Integer()
    Protected Shared ReadOnly CompanyPrefixDigitCounts As Integer()

    ''' <summary>
    ''' Sizes and contents of both lookup tables come from embedded data. Each entry is written at
    ''' an index that is also read from that data.
    ''' </summary>
    Shared Sub New()
        Dim values As Integer() = New Integer(EmbeddedData.ReadInt32(11832) - 1) {}
        values(EmbeddedData.ReadInt32(11836)) = EmbeddedData.ReadInt32(11840)
        values(EmbeddedData.ReadInt32(11844)) = EmbeddedData.ReadInt32(11848)
        values(EmbeddedData.ReadInt32(11852)) = EmbeddedData.ReadInt32(11856)
        values(EmbeddedData.ReadInt32(11860)) = EmbeddedData.ReadInt32(11864)
        values(EmbeddedData.ReadInt32(11868)) = EmbeddedData.ReadInt32(11872)
        values(EmbeddedData.ReadInt32(11876)) = EmbeddedData.ReadInt32(11880)
        values(EmbeddedData.ReadInt32(11884)) = EmbeddedData.ReadInt32(11888)
        CompanyPrefixBitLengths = values
        values = New Integer(EmbeddedData.ReadInt32(11892) - 1) {}
        values(EmbeddedData.ReadInt32(11896)) = EmbeddedData.ReadInt32(11900)
        values(EmbeddedData.ReadInt32(11904)) = EmbeddedData.ReadInt32(11908)
        values(EmbeddedData.ReadInt32(11912)) = EmbeddedData.ReadInt32(11916)
        values(EmbeddedData.ReadInt32(11920)) = EmbeddedData.ReadInt32(11924)
        values(EmbeddedData.ReadInt32(11928)) = EmbeddedData.ReadInt32(11932)
        values(EmbeddedData.ReadInt32(11936)) = EmbeddedData.ReadInt32(11940)
        values(EmbeddedData.ReadInt32(11944)) = EmbeddedData.ReadInt32(11948)
        CompanyPrefixDigitCounts = values
    End Sub

#End Region

#Region " Konstruktor "

    ''' <summary> Konstruálás. </summary>
    Public Sub New(ByVal filterValue As Byte, ByVal partitionValue As Byte, ByVal companyPrefixValue As ULong, ByVal serialNumberValue As ULong)
        ' The setters run in this order because the company prefix and serial bit ranges depend on
        ' CompanyPrefixBits, which reads Partition. Setting Partition after them would also
        ' overwrite them through the Partition setter.
        MyBase.New(EmbeddedData.ReadInt32(11952), CByte(EmbeddedData.ReadInt32(11956)))

        Me.Filter = filterValue
        Me.Partition = partitionValue
        Me.CompanyPrefix = companyPrefixValue
        Me.SerialNumber = serialNumberValue
    End Sub

    ''' <summary> Konstruálás. </summary>
    Protected Friend Sub New(ByVal header As UShort, ByVal words As UShort())
        ' Loads the raw header and words directly through SetParts; none of the property setters
        ' run, so no per-field checks are applied here.
        SetParts(EmbeddedData.ReadInt32(11960), header, words, CByte(EmbeddedData.ReadInt32(11964)))
    End Sub

#Region " Protected Interface-implementációk "

    Public Overrides Function GetBody() As String
        Return Filter.ToString & StringResources.ReadString(2903) & GetTagPattern()
    End Function

    Public Overrides Function GetTagPattern() As String
        Dim digits As Integer = CompanyPrefixDigits
        ' The company prefix is formatted with a format string that ends in the partition's digit
        ' count, so its textual form follows the partition. A separator then joins it to the
        ' serial number.
        Return CompanyPrefix.ToString(StringResources.ReadString(26633) & digits.ToString) & StringResources.ReadString(2903) & SerialNumber.ToString
    End Function

#End Region

#End Region

#Region " Int-Interface-implementációk "

    Public Function CompareTo7(ByVal obj As Object) As Integer
        ' Any argument that is not an EpcTag2 becomes Nothing, and that Nothing is passed on to
        ' Compare.
        Return Compare(Me, TryCast(obj, EpcTag2))
    End Function

    Public Overloads Function CompareTo(ByVal other As Giai96Tag) As Integer Implements IComparable(Of Giai96Tag).CompareTo
        Return Compare(Me, other)
    End Function

    ''' <summary>
    ''' Az egyenlőség eldöntése.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As Giai96Tag) As Boolean Implements IEquatable(Of Giai96Tag).Equals
        ' Equality means Compare returns one stored value, so it follows exactly the same ordering
        ' as CompareTo.
        Return Compare(Me, other) = EmbeddedData.ReadInt32(11732)
    End Function

#End Region

#Region " Shared "

    Public Shared Overloads Function Compare(ByVal left As EpcTag2, ByVal right As EpcTag2) As Integer
        Return BitVector3.Compare(left, right)
    End Function

    ''' <summary>
    ''' A címke-reprezentációból előállítás.
    ''' </summary>
    Public Shared Shadows Function Parse(ByVal uri As String) As EpcTag
        ' A null uri makes Regex.Match throw ArgumentNullException before any parsing starts. A
        ' non-matching string raises NamedResolverException with the scheme name instead.
        If Regex.Match(uri, StringResources.ReadString(28146)).Success Then
            Dim separators As Char() = New Char(EmbeddedData.ReadInt32(11736) - 1) {}
            separators(EmbeddedData.ReadInt32(11740)) = ChrW(EmbeddedData.ReadInt32(11744))
            ' The URI is split once to isolate the segment holding the values. That segment is
            ' split again so each field can be picked by position.
            Dim split_1 As String() = uri.Split(separators)
            Dim segment As String = split_1(EmbeddedData.ReadInt32(11748))
            separators = New Char(EmbeddedData.ReadInt32(11752) - 1) {}
            separators(EmbeddedData.ReadInt32(11756)) = ChrW(EmbeddedData.ReadInt32(11760))
            Dim split_2 As String() = segment.Split(separators)

            Dim filterValue As Byte = _
                CByte(split_2(EmbeddedData.ReadInt32(11764)))

            ' The partition is not taken from the text. It is inferred from how many digits the
            ' company prefix has, which the pattern limits to 6 through 12.
            Dim partitionValue As Byte = _
                GetPartitionFromLength(split_2(EmbeddedData.ReadInt32(11768)).Length)

            ' CULng converts the digit string. Range checks against MaxCompanyPrefix and
            ' MaxSerialNumber happen later, inside the constructor's setters.
            Dim companyPrefixValue As ULong = _
                CULng(split_2(EmbeddedData.ReadInt32(11772)))

            Dim serialNumberValue As ULong = _
                CULng(split_2(EmbeddedData.ReadInt32(11776)))

            Return New Giai96Tag _
                                         (filterValue, partitionValue, companyPrefixValue, serialNumberValue)
        Else
            Throw New NamedResolverException(StringResources.ReadString(26319), uri)
        End If
    End Function

    ''' <summary>
    ''' A kijelölt partícióhoz tartozó cégelőtag legnagyobb értéke.
    ''' </summary>
    Public Shared Function GetMaxCompanyPrefix(ByVal partitionValue As Integer) As ULong
        ' Math.Pow yields a Double, which CULng rounds to the nearest integer. A stored offset is
        ' then subtracted from that power, which is raised to the partition's digit count.
        Return CULng(Math.Pow(EmbeddedData.ReadDouble(11780), GetCompanyPrefixDigits(partitionValue))) - CULng(EmbeddedData.ReadInt32(11788))
    End Function

    Public Shared Function GetCompanyPrefixBits(ByVal partitionValue As Integer) As Integer
        ValidatePartition(partitionValue)
        ' Out-of-range partitions are rejected by ValidatePartition first, so they raise
        ' OffsetResolverException rather than IndexOutOfRangeException.
        Return CompanyPrefixBitLengths(CInt(partitionValue))
    End Function

    Public Shared Function GetCompanyPrefixDigits(ByVal partitionValue As Integer) As Integer
        ValidatePartition(partitionValue)
        Return CompanyPrefixDigitCounts(CInt(partitionValue))
    End Function

    Public Shared Function GetMaxSerialNumber(ByVal partitionValue As Integer) As ULong
        ' Builds an all-ones mask of the serial's bit width. For example, 10 bits gives (1 << 10)
        ' - 1 = 1023. The And &H3F keeps the shift count inside 0 to 63.
        Return (CULng(1) << (GetSerialBitCount(partitionValue) And &H3F)) - CUInt(1)
    End Function

    Public Shared Function GetSerialBitCount(ByVal partitionValue As Integer) As Integer
        ValidatePartition(partitionValue)
        ' The serial takes whatever bits the company prefix leaves of a fixed total, so a longer
        ' prefix means a shorter serial.
        Return EmbeddedData.ReadInt32(11804) - CompanyPrefixBitLengths(CInt(partitionValue))
    End Function

    Public Shared Function GetSerialDigitCount(ByVal partitionValue As Integer) As Integer
        ValidatePartition(partitionValue)
        ' The serial's digit count is the same kind of complement: a fixed total minus the
        ' partition's company prefix digits.
        Return EmbeddedData.ReadInt32(11808) - CompanyPrefixDigitCounts(CInt(partitionValue))
    End Function

#End Region

#Region " Protected "

    Friend Enum FieldWidth As Byte
        Bits0 = 0
        Bits1 = 1
        Bits2 = 2
        Bits3 = 3
        Bits4 = 4
        Bits5 = 5
        Bits6 = 6
        Bits7 = 7
    End Enum

#End Region

#Region " Property-k "

    Public Property Filter() As Byte
        Get
            Return CByte(Me.GetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(11612), _
                                        EmbeddedData.ReadInt32(11616), CULng(EmbeddedData.ReadInt32(11620)), CULng(EmbeddedData.ReadInt32(11624))))
        End Get
        Set(ByVal value As Byte)
            Me.SetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(11628), _
                           EmbeddedData.ReadInt32(11632), CULng(EmbeddedData.ReadInt32(11636)), CULng(EmbeddedData.ReadInt32(11640)), value)
        End Set
    End Property

    Public Property Partition() As Byte
        Get
            Return CByte(Me.GetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(11644), _
                                        EmbeddedData.ReadInt32(11648), CULng(EmbeddedData.ReadInt32(11652)), CULng(EmbeddedData.ReadInt32(11656))))
        End Get
        Protected Set(ByVal value As Byte)
            ' Runs only when the partition really changes. The company prefix and serial are
            ' overwritten while the old partition still defines their bit ranges, and only then is
            ' the new partition written. This order keeps bits of the old layout from being reread
            ' under the new one.
            If value <> Partition Then
                Me.CompanyPrefix = CULng(EmbeddedData.ReadInt32(11660))
                Me.SerialNumber = CULng(EmbeddedData.ReadInt32(11664))
                Me.SetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(11668), EmbeddedData.ReadInt32(11672), CULng(EmbeddedData.ReadInt32(11676)), CULng(EmbeddedData.ReadInt32(11680)), _
                               value)
            End If
        End Set
    End Property

    Public Property CompanyPrefix() As ULong
        Get
            ' The start of the prefix range moves with the partition: a fixed end position minus
            ' CompanyPrefixBits. The upper limit is the partition-dependent MaxCompanyPrefix.
            Return Me.GetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(11684), _
                                  (EmbeddedData.ReadInt32(11688) - CompanyPrefixBits), CULng(EmbeddedData.ReadInt32(11692)), MaxCompanyPrefix)
        End Get
        Set(ByVal value As ULong)
            Me.SetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(11696), _
                           (EmbeddedData.ReadInt32(11700) - CompanyPrefixBits), CULng(EmbeddedData.ReadInt32(11704)), MaxCompanyPrefix, value)
        End Set
    End Property

    Public Property SerialNumber() As ULong
        Get
            ' The serial begins exactly where the company prefix range starts, computed from the
            ' same CompanyPrefixBits, and runs to a fixed end. The two fields therefore share one
            ' region whose boundary is set by the partition.
            Return Me.GetField(StringResources.ReadString(27425), _
                                  (EmbeddedData.ReadInt32(11708) - CompanyPrefixBits), EmbeddedData.ReadInt32(11712), CULng(EmbeddedData.ReadInt32(11716)), MaxSerialNumber)
        End Get
        Set(ByVal value As ULong)
            Me.SetField(StringResources.ReadString(27425), _
                           (EmbeddedData.ReadInt32(11720) - CompanyPrefixBits), EmbeddedData.ReadInt32(11724), CULng(EmbeddedData.ReadInt32(11728)), MaxSerialNumber, _
                           value)
        End Set
    End Property

    ''' <summary>
    ''' Each derived property reads Partition from the stored bits on every call, so it always
    ''' reflects the current layout.
    ''' </summary>
    Public ReadOnly Property MaxCompanyPrefix() As ULong
        Get
            Return GetMaxCompanyPrefix(Partition)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixBits() As Integer
        Get
            Return GetCompanyPrefixBits(Partition)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixDigits() As Integer
        Get
            Return GetCompanyPrefixDigits(Partition)
        End Get
    End Property

    Public ReadOnly Property MaxSerialNumber() As ULong
        Get
            Return GetMaxSerialNumber(Partition)
        End Get
    End Property

    Public ReadOnly Property SerialBitCount() As Integer
        Get
            Return GetSerialBitCount(Partition)
        End Get
    End Property

    Public ReadOnly Property SerialDigitCount() As Integer
        Get
            Return GetSerialDigitCount(Partition)
        End Get
    End Property

#Region " Protected Interface-implementációk "

    Protected Overrides ReadOnly Property SchemeName() As String
        Get
            ' Returns the same stored text that Parse and ValidatePartition pass to their
            ' exceptions as the scheme name.
            Return StringResources.ReadString(26319)
        End Get
    End Property

    Protected Overrides ReadOnly Property TagUriBody() As String
        Get
            Return StringResources.ReadString(26058)
        End Get
    End Property

    Protected Overrides ReadOnly Property IdUriBody() As String
        Get
            Return StringResources.ReadString(28137)
        End Get
    End Property

#End Region

#End Region

#Region " Protected "

    Protected Shared Function GetPartitionFromLength(ByVal digitCount As Integer) As Byte
        ' Inverts the digit-count table arithmetically, not by a lookup, and does not validate the
        ' result. A difference below 0 or above 255 makes CByte throw OverflowException.
        Return CByte(EmbeddedData.ReadInt32(11812) - digitCount)
    End Function

    ''' <summary>
    ''' Ellenőrzés.
    ''' </summary>
    Protected Shared Sub ValidatePartition(ByVal partitionValue As Integer)
        ' Or evaluates both bounds even when the first test already fails. The exception reports
        ' the field name, the rejected value and the allowed bounds.
        If partitionValue < EmbeddedData.ReadInt32(11816) Or EmbeddedData.ReadInt32(11820) < partitionValue Then
            Throw New OffsetResolverException(StringResources.ReadString(26319), StringResources.ReadString(26546), _
                                              partitionValue, CByte(EmbeddedData.ReadInt32(11824)), CByte(EmbeddedData.ReadInt32(11828)))
        End If
    End Sub

#End Region

End Class
