' Models one tag scheme as a set of bit fields stored by the EpcTag base class. Each public
' property reads or writes a named field through GetField/SetField, with positions and limits read
' from embedded data. Partition25 sets the layout: prefix length, asset length, maximum serial and
' bit widths all come from two per-partition tables built in the shared constructor, so the Serial
' and AssetType offsets move with it. Parse turns URN text into an instance, GetBody rebuilds the
' text, and GetBytes/FromBytes carry the asset reference as validated ASCII bytes.
Imports System.Text.RegularExpressions

<CLSCompliant(False)> _
Friend NotInheritable Class GiaiTagId
    Inherits EpcTag
    Implements IComparable(Of GiaiTagId), IEquatable(Of GiaiTagId)

    Public Const ReservedBits As Byte = &H38
    Public Const SchemeCode As Integer = 202
    Public Const SchemeName11 As String = "GIAI-202"

    Public Const SchemeNameLower As String = "giai-202"
    Public Const SchemePrefix As String = "giai"

    Protected Const FilterPattern As String = "[0-7]"
    ''' <summary>
    ''' Each alternative pairs a digit run of 12 down to 6 with an asset part of 18 up to 24
    ''' characters, so the two always total 30, the same as SerialCharLimit (&amp;H1E). The
    ''' character class allows !, the double quote, the range % to /, digits, the range : to ?,
    ''' letters and underscore.
    ''' </summary>
    Protected Const CompanyAndAssetPattern As String = "([0-9]{12}\.[!""%-/0-9:-?A-Z_a-z]{1,18}|[0-9]{11}\.[!""%-/0-9:-?A-Z_a-z]{1,19}|" & _
                                                "[0-9]{10}\.[!""%-/0-9:-?A-Z_a-z]{1,20}|[0-9]{9}\.[!""%-/0-9:-?A-Z_a-z]{1,21}|" & _
                                                "[0-9]{8}\.[!""%-/0-9:-?A-Z_a-z]{1,22}|[0-9]{7}\.[!""%-/0-9:-?A-Z_a-z]{1,23}|" & _
                                                "[0-9]{6}\.[!""%-/0-9:-?A-Z_a-z]{1,24})"
    Public Const FilterAndBodyPattern As String = FilterPattern & "\." & CompanyAndAssetPattern
    ''' <summary>
    ''' Anchored at both ends, so the filter digit, a dot and the company-and-asset body must make
    ''' up the whole string after the prefix.
    ''' </summary>
    Public Const UriPattern As String = "^urn:epc:tag:giai-202:" & FilterAndBodyPattern & "$"

    Public Const MinFilter As Byte = &H0
    Public Const MaxFilter As Byte = &H7

    Public Const MinPartition As Byte = &H0
    Public Const MaxPartition As Byte = &H6

    Public Const MinSerial As ULong = &H0UL
    Public Const MinLength2 As Integer = &H1

    Protected Const SerialBitLimit As Integer = &HBC  '= 188
    Protected Const SerialCharLimit As Integer = &H1E

    ''' <summary>
    ''' Indexed by partition. GetCompanyPrefixLength returns an entry directly, and GetCompanyBits
    ''' subtracts an entry from an embedded value.
    ''' </summary>
    Protected Shared ReadOnly PartitionBitOffsets() As Integer

    ''' <summary>
    ''' Indexed by partition. GetAssetLength returns an entry directly, and GetAssetBits subtracts
    ''' an entry from an embedded value.
    ''' </summary>
    Protected Shared ReadOnly PartitionDigitCounts() As Integer

    ''' <summary>
    ''' Runs once before the type is first used. Each table gets seven index/value pairs, one per
    ''' partition from MinPartition to MaxPartition. The array sizes also come from embedded data.
    ''' </summary>
    Shared Sub New()
        Dim lvalues(EmbeddedData.ReadInt32(11476) - 1) As Integer
        lvalues(EmbeddedData.ReadInt32(11480)) = EmbeddedData.ReadInt32(11484)
        lvalues(EmbeddedData.ReadInt32(11488)) = EmbeddedData.ReadInt32(11492)
        lvalues(EmbeddedData.ReadInt32(11496)) = EmbeddedData.ReadInt32(11500)
        lvalues(EmbeddedData.ReadInt32(11504)) = EmbeddedData.ReadInt32(11508)
        lvalues(EmbeddedData.ReadInt32(11512)) = EmbeddedData.ReadInt32(11516)
        lvalues(EmbeddedData.ReadInt32(11520)) = EmbeddedData.ReadInt32(11524)
        lvalues(EmbeddedData.ReadInt32(11528)) = EmbeddedData.ReadInt32(11532)
        PartitionBitOffsets = lvalues
        lvalues = New Integer(EmbeddedData.ReadInt32(11536) - 1) {}
        lvalues(EmbeddedData.ReadInt32(11540)) = EmbeddedData.ReadInt32(11544)
        lvalues(EmbeddedData.ReadInt32(11548)) = EmbeddedData.ReadInt32(11552)
        lvalues(EmbeddedData.ReadInt32(11556)) = EmbeddedData.ReadInt32(11560)
        lvalues(EmbeddedData.ReadInt32(11564)) = EmbeddedData.ReadInt32(11568)
        lvalues(EmbeddedData.ReadInt32(11572)) = EmbeddedData.ReadInt32(11576)
        lvalues(EmbeddedData.ReadInt32(11580)) = EmbeddedData.ReadInt32(11584)
        lvalues(EmbeddedData.ReadInt32(11588)) = EmbeddedData.ReadInt32(11592)
        PartitionDigitCounts = lvalues
    End Sub

    ''' <summary>
    ''' Covers 0 through 7, the same range as MinFilter..MaxFilter and FilterPattern.
    ''' </summary>
    Friend Enum FilterValue As Byte
        Other = &H0
        PointOfSaleItem = &H1
        FullCaseForTransport = &H2
        InnerPack = &H3
        Reserved4 = &H4
        UnitLoad = &H5
        UnitInstance = &H6
        ComponentOrPart = &H7
    End Enum

    ''' <summary>
    ''' Partition25 must be set before Serial and AssetType. A partition change resets both of them,
    ''' and their offsets and limits depend on the partition. Setting them earlier would wipe or
    ''' misplace them.
    ''' </summary>
    Public Sub New(ByVal filtervalue As Byte, _
            ByVal partitionvalue As Byte, _
            ByVal serialvalue As ULong, _
            ByVal assettypevalue As String)

        MyBase.New(EmbeddedData.ReadInt32(11596), CByte(EmbeddedData.ReadInt32(11600)))
        Me.Filter12 = filtervalue
        Me.Partition25 = partitionvalue
        Me.Serial = serialvalue
        Me.AssetType = assettypevalue
    End Sub

    ''' <summary>
    ''' Loads raw bits through SetParts without checking any field. Invalid content only shows up
    ''' when a getter decodes it.
    ''' </summary>
    Protected Friend Sub New(ByVal bitlength As UShort, ByVal bits As UShort())
        SetParts(EmbeddedData.ReadInt32(11604), bitlength, bits, CByte(EmbeddedData.ReadInt32(11608)))
    End Sub

    Public Property Filter12() As Byte
        Get
            ' GetField returns a ULong, so CByte narrows it to the filter value.
            Return CByte(Me.GetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(11232), EmbeddedData.ReadInt32(11236), CULng(EmbeddedData.ReadInt32(11240)), CULng(EmbeddedData.ReadInt32(11244))))
        End Get
        Set(ByVal value As Byte)
            Me.SetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(11248), EmbeddedData.ReadInt32(11252), CULng(EmbeddedData.ReadInt32(11256)), CULng(EmbeddedData.ReadInt32(11260)), CULng(value))
        End Set
    End Property

    Public Property Partition25() As Byte
        Get
            Return CByte(Me.GetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(11264), EmbeddedData.ReadInt32(11268), CULng(EmbeddedData.ReadInt32(11272)), CULng(EmbeddedData.ReadInt32(11276))))
        End Get
        Protected Set(ByVal value As Byte)
            ' Serial and AssetType are reset only when the partition actually changes. The reset
            ' runs while the old partition is still stored, so it writes using the old layout
            ' before the new partition value is written.
            If value <> Partition25 Then
                Serial = CULng(EmbeddedData.ReadInt32(11280))
                Me.AssetType = StringResources.ReadString(5025)
                Me.SetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(11284), EmbeddedData.ReadInt32(11288), CULng(EmbeddedData.ReadInt32(11292)), CULng(EmbeddedData.ReadInt32(11296)), CULng(value))
            End If
        End Set
    End Property

    Public Property Serial() As ULong
        Get
            ' The field position subtracts CompanyPrefixLength, so the partition moves this field.
            ' MaxSerial for the current partition is passed as the upper limit.
            Return Me.GetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(11300), EmbeddedData.ReadInt32(11304) - CompanyPrefixLength, CULng(EmbeddedData.ReadInt32(11308)), MaxSerial)
        End Get
        Set(ByVal value As ULong)
            Me.SetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(11312), EmbeddedData.ReadInt32(11316) - CompanyPrefixLength, CULng(EmbeddedData.ReadInt32(11320)), MaxSerial, value)
        End Set
    End Property

    Public Property AssetType() As String
        Get
            ' Offset by CompanyPrefixLength like Serial. Each read goes through FromBytes and each
            ' write through GetBytes, so both directions are validated.
            Return Me.GetField(StringResources.ReadString(27425), EmbeddedData.ReadInt32(11324) - CompanyPrefixLength, EmbeddedData.ReadInt32(11328), EmbeddedData.ReadInt32(11332), New EpcTag2.BytesFormatter(AddressOf FromBytes))
        End Get
        Set(ByVal value As String)
            Me.SetField(StringResources.ReadString(27425), EmbeddedData.ReadInt32(11336) - CompanyPrefixLength, EmbeddedData.ReadInt32(11340), EmbeddedData.ReadInt32(11344), New EpcTag2.BytesParser(AddressOf GetBytes), value)
        End Set
    End Property

    Public ReadOnly Property MaxSerial() As ULong
        Get
            ' This and the other derived properties pass the current partition to the shared
            ' helpers. Those helpers throw through ValidatePartition if it is out of range.
            Return GetMaxSerial(Partition25)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixLength() As Integer
        Get
            Return GetCompanyPrefixLength(Partition25)
        End Get
    End Property

    Public ReadOnly Property AssetLength() As Integer
        Get
            Return GetAssetLength(Partition25)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixBits() As Integer
        Get
            Return GetCompanyBits(Partition25)
        End Get
    End Property

    Public ReadOnly Property MaxAssetLength() As Integer
        Get
            Return GetAssetBits(Partition25)
        End Get
    End Property

    Public Overrides Function GetBody() As String
        Return Filter12.ToString() & StringResources.ReadString(2903) & GetTagPattern()
    End Function

    Public Overrides Function GetTagPattern() As String
        Dim licf As Integer = AssetLength
        Dim lsn As ULong = Serial
        ' The serial's format string is a resource prefix plus AssetLength, so the formatting
        ' changes with the partition.
        Return (lsn.ToString(StringResources.ReadString(26633) & licf.ToString())) & StringResources.ReadString(2903) & AssetType.ToString()
    End Function

    Public Function CompareTo16(ByVal otherobject As Object) As Integer
        ' TryCast yields Nothing for any argument that is not an EpcTag2, and that Nothing is
        ' passed on to Compare.
        Return Compare(Me, TryCast(otherobject, EpcTag2))
    End Function

    Public Overloads Function CompareTo(ByVal otherepc As GiaiTagId) As Integer Implements IComparable(Of GiaiTagId).CompareTo
        Return Compare(Me, otherepc)
    End Function

    Public Overloads Function Equals(ByVal otherepc As GiaiTagId) As Boolean Implements IEquatable(Of GiaiTagId).Equals
        ' Equality is derived from the bitwise comparison, so two tags are equal exactly when
        ' Compare gives the embedded value.
        Return Compare(Me, otherepc) = EmbeddedData.ReadInt32(11348)
    End Function

    Public Overloads Shared Function Compare(ByVal epc1 As EpcTag2, ByVal epc2 As EpcTag2) As Integer
        Return BitVector3.Compare(epc1, epc2)
    End Function

    Public Shared Shadows Function Parse(ByVal urnEpcRepresentation As String) As EpcTag
        ' The input is split twice on separator characters. The inner pieces become the filter,
        ' serial and asset reference. The partition is not written in the text; it comes from the
        ' character length of one piece. CByte and CULng throw on non-numeric or oversized text.
        If Regex.Match(urnEpcRepresentation, StringResources.ReadString(27478)).Success Then
            Dim lEPC As String = urnEpcRepresentation
            Dim lSeparators(EmbeddedData.ReadInt32(11352) - 1) As Char
            lSeparators(EmbeddedData.ReadInt32(11356)) = ChrW(EmbeddedData.ReadInt32(11360))
            Dim lURNElement() As String = lEPC.Split(lSeparators)
            Dim lURNPart As String = lURNElement(EmbeddedData.ReadInt32(11364))
            lSeparators = New Char(EmbeddedData.ReadInt32(11368) - 1) {}
            lSeparators(EmbeddedData.ReadInt32(11372)) = ChrW(EmbeddedData.ReadInt32(11376))
            Dim lElements() As String = lURNPart.Split(lSeparators)

            Dim lfilter As Byte = CByte(lElements(EmbeddedData.ReadInt32(11380)))
            Dim lpartition As Byte = GetPartitionLength(lElements(EmbeddedData.ReadInt32(11384)).Length)
            Dim lserial As ULong = CULng(lElements(EmbeddedData.ReadInt32(11388)))
            Dim lassettype As String = lElements(EmbeddedData.ReadInt32(11392))

            Parse = New GiaiTagId(lfilter, lpartition, lserial, lassettype)
        Else
            ' Text that does not match the pattern is rejected with the original input attached.
            Throw New NamedResolverException(StringResources.ReadString(26334), urnEpcRepresentation)
        End If
    End Function

    Public Shared Function GetMaxSerial(ByVal partition As Integer) As ULong
        ' The power is computed in Double and then converted, with the exponent set by the
        ' partition's asset length. GetAssetLength validates the partition first.
        Return CULng(System.Math.Pow(EmbeddedData.ReadDouble(11396), CDbl(GetAssetLength(partition)))) - CULng(EmbeddedData.ReadInt32(11404))
    End Function

    Public Shared Function GetCompanyPrefixLength(ByVal partition As Integer) As Integer
        ValidatePartition(partition)
        Return PartitionBitOffsets(partition)
    End Function

    Public Shared Function GetAssetLength(ByVal partition As Integer) As Integer
        ValidatePartition(partition)
        Return PartitionDigitCounts(partition)
    End Function

    Public Shared Function GetSerialMask(ByVal partition As Integer) As ULong
        Dim lidc As Long = EmbeddedData.ReadInt32(11408)
        Dim lcfsp As Integer = GetCompanyBits(partition)

        ' The And mask limits the shift count before the Long is shifted by the company bit width.
        Return CULng(lidc << (lcfsp And EmbeddedData.ReadInt32(11412))) - CULng(EmbeddedData.ReadInt32(11416))
    End Function

    Public Shared Function GetCompanyBits(ByVal partition As Integer) As Integer
        ValidatePartition(partition)
        Return EmbeddedData.ReadInt32(11420) - PartitionBitOffsets(partition)
    End Function

    Public Shared Function GetAssetBits(ByVal partition As Integer) As Integer
        ValidatePartition(partition)
        Return EmbeddedData.ReadInt32(11424) - PartitionDigitCounts(partition)
    End Function

    Public Function IsValidAssetReference(ByVal assettypevalue As String) As Boolean
        ' A value is valid only if it matches the pattern and passes two length tests, one against
        ' an embedded value and one against MaxAssetLength. The non-short-circuit And evaluates
        ' both length tests.
        If Not MatchesPattern(assettypevalue) OrElse Not ((If(EmbeddedData.ReadInt32(11428) > assettypevalue.Length, 1, 0) = EmbeddedData.ReadInt32(11432)) And (If(assettypevalue.Length > MaxAssetLength, 1, 0) = EmbeddedData.ReadInt32(11436))) Then
            Return EmbeddedData.ReadInt32(11440) <> 0
        End If
        Return EmbeddedData.ReadInt32(11444) <> 0
    End Function

    Public Function GetBytes(ByVal assettypevalue As String) As Byte()
        ' Trimming comes before validation, so surrounding whitespace neither counts toward the
        ' length nor reaches the bytes.
        assettypevalue = assettypevalue.Trim()
        If Not IsValidAssetReference(assettypevalue) Then
            Throw New DetailedResolverException(StringResources.ReadString(26334), StringResources.ReadString(27425), assettypevalue)
        End If
        Dim lbytes As Byte() = EncodeAscii(assettypevalue)
        ' ReDim Preserve sets a fixed length from MaxAssetLength, so the field always has the same
        ' byte size. Extra slots are zero bytes; a longer array is cut.
        ReDim Preserve lbytes(MaxAssetLength - EmbeddedData.ReadInt32(11448) + EmbeddedData.ReadInt32(11452) - 1)
        Return lbytes
    End Function

    Public Function FromBytes(ByVal bytes As Byte()) As String
        Dim lvalue As String
        Try
            ' Any decoding failure is rethrown as a resolver exception that carries the raw bytes.
            lvalue = DecodeAscii(bytes)
        Catch ex As Exception
            Throw New DetailedResolverException(StringResources.ReadString(26334), StringResources.ReadString(28066), bytes)
        End Try
        ' Decoded text is checked again, so invalid stored content fails on read and not only on
        ' write.
        If Not IsValidAssetReference(lvalue) Then
            Throw New DetailedResolverException(StringResources.ReadString(26334), StringResources.ReadString(27425), lvalue)
        End If
        Return lvalue
    End Function

    ''' <summary>
    ''' The scheme name and both URI body texts come from resource strings.
    ''' </summary>
    Protected Overrides ReadOnly Property SchemeName() As String
        Get
            Return StringResources.ReadString(26334)
        End Get
    End Property

    Protected Overrides ReadOnly Property TagUriBody() As String
        Get
            Return StringResources.ReadString(26122)
        End Get
    End Property

    Protected Overrides ReadOnly Property IdUriBody() As String
        Get
            Return StringResources.ReadString(28137)
        End Get
    End Property

    Protected Shared Function GetPartitionLength(ByVal assetlengthvalue As Integer) As Byte
        ' Maps a text length back to a partition by subtraction, with no range check here. A
        ' result outside 0..255 makes CByte throw.
        Return CByte(EmbeddedData.ReadInt32(11456) - assetlengthvalue)
    End Function

    Protected Shared Sub ValidatePartition(ByVal partition As Integer)
        ' Runs before every table lookup in the Get* helpers. The non-short-circuit Or tests both
        ' bounds, and the exception reports the partition along with embedded limits.
        If (partition < EmbeddedData.ReadInt32(11460) Or EmbeddedData.ReadInt32(11464) < partition) Then
            Throw New OffsetResolverException(StringResources.ReadString(26334), StringResources.ReadString(26546), partition, CByte(EmbeddedData.ReadInt32(11468)), CByte(EmbeddedData.ReadInt32(11472)))
        End If
    End Sub

End Class
