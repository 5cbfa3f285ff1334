' Represents a 96-bit tag identifier as bit fields (filter, partition, company prefix, serial
' number, extension) that are read and written through the inherited GetField and SetField, and
' converts it to and from a dotted text form. The partition value selects lengths from two shared
' lookup tables, which the shared constructor builds once. Through those lengths, the boundary
' between company prefix and serial number moves with the partition. Parse checks text against a
' resource pattern, splits it and passes the pieces to the public constructor. GetBody and
' GetTagPattern rebuild the text from the current fields, and ordering and equality are delegated
' to BitVector3.Compare.
Option Compare Text
Option Infer On
Option Explicit On
Option Strict On

Imports System.Text.RegularExpressions

<CLSCompliant(False)> Friend NotInheritable Partial Class Grai96Identifier
  Inherits EpcTag
  Implements IComparable(Of Grai96Identifier)
  Implements IEquatable(Of Grai96Identifier)

  ''' <summary>
  ''' These constants give the header, width, URI patterns and value ranges. The members below read
  ''' their own offsets, widths and limits from EmbeddedData rather than from these constants, so
  ''' editing a constant alone changes no encoding.
  ''' </summary>
  Public Const HeaderValue As Byte = 51
  Public Const TotalBitLength As Integer = 96
  Public Const SchemeName2 As String = "GRAI-96"
  Public Const SchemeUriName As String = "grai-96"
  Public Const UriPrefix2 As String = "grai"
  Protected Const FilterPattern As String = "[0-7]"
  ''' <summary>
  ''' Each alternative pairs a prefix of 12 down to 6 digits with the remaining digits, so both
  ''' parts always total 12. For example, 1234567.12345 takes the seven-digit branch, and a 12-digit
  ''' prefix leaves the second part empty.
  ''' </summary>
  Protected Const CompanyPrefixPattern2 As String = "([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})"
  ''' <summary>
  ''' This matches zero alone or up to twelve digits without a leading zero, so 0 and 40 match but
  ''' 040 does not.
  ''' </summary>
  Protected Const SerialPattern As String = "(0|[1-9][0-9]{0,11})"
  Public Const UriBodyPattern As String = "[0-7]\.([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})\.(0|[1-9][0-9]{0,11})"
  Public Const UriValidationPattern As String = "^urn:epc:tag:grai-96:[0-7]\.([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})\.(0|[1-9][0-9]{0,11})$"
  Public Const MinFilterValue As Byte = 0
  Public Const MaxFilterValue As Byte = 7
  Public Const MinPartitionValue As Byte = 0
  Public Const MaxPartitionValue As Byte = 6
  Public Const MinCompanyPrefixValue As ULong = 0UL
  Public Const MinSerialNumberValue As ULong = 0UL
  Public Const MinExtensionValue As ULong = 0UL
  ''' <summary>
  ''' 274877906943 is 2^38 − 1, the largest value of a 38-bit field.
  ''' </summary>
  Public Const MaxExtensionValue As ULong = 274877906943UL
  Protected Const CombinedBitLength As Integer = 44
  Protected Const CombinedDigitLength As Integer = 12

  Protected Shared ReadOnly FilterLengths As Integer()
  Protected Shared ReadOnly PartitionLengths As Integer()


  ''' <summary>
  ''' Builds both partition-indexed tables from a size and seven index/value pairs each, all read
  ''' from EmbeddedData. The length helpers index these tables only after CheckPartition, so every
  ''' partition that the check admits needs an entry here.
  ''' </summary>
  Shared Sub New()
    Dim lengths As Integer() = New Integer(EmbeddedData.ReadInt32(12880) - 1) {}
    lengths(EmbeddedData.ReadInt32(12884)) = EmbeddedData.ReadInt32(12888)
    lengths(EmbeddedData.ReadInt32(12892)) = EmbeddedData.ReadInt32(12896)
    lengths(EmbeddedData.ReadInt32(12900)) = EmbeddedData.ReadInt32(12904)
    lengths(EmbeddedData.ReadInt32(12908)) = EmbeddedData.ReadInt32(12912)
    lengths(EmbeddedData.ReadInt32(12916)) = EmbeddedData.ReadInt32(12920)
    lengths(EmbeddedData.ReadInt32(12924)) = EmbeddedData.ReadInt32(12928)
    lengths(EmbeddedData.ReadInt32(12932)) = EmbeddedData.ReadInt32(12936)
    FilterLengths = lengths
    lengths = New Integer(EmbeddedData.ReadInt32(12940) - 1) {}
    lengths(EmbeddedData.ReadInt32(12944)) = EmbeddedData.ReadInt32(12948)
    lengths(EmbeddedData.ReadInt32(12952)) = EmbeddedData.ReadInt32(12956)
    lengths(EmbeddedData.ReadInt32(12960)) = EmbeddedData.ReadInt32(12964)
    lengths(EmbeddedData.ReadInt32(12968)) = EmbeddedData.ReadInt32(12972)
    lengths(EmbeddedData.ReadInt32(12976)) = EmbeddedData.ReadInt32(12980)
    lengths(EmbeddedData.ReadInt32(12984)) = EmbeddedData.ReadInt32(12988)
    lengths(EmbeddedData.ReadInt32(12992)) = EmbeddedData.ReadInt32(12996)
    PartitionLengths = lengths
  End Sub


  ''' <summary>
  ''' Each value goes through its property setter and so through SetField, rather than being written
  ''' directly.
  ''' </summary>
  Public Sub New(
      ByVal filter2 As Byte,
      ByVal partition16 As Byte,
      ByVal companyPrefix As ULong,
      ByVal serialNumber As ULong,
      ByVal extension As ULong
  )
    MyBase.New(EmbeddedData.ReadInt32(13000), CByte(EmbeddedData.ReadInt32(13004)))
    Me.Filter2 = filter2
    ' Partition16 must be set before CompanyPrefix and SerialNumber. Changing it overwrites both
    ' fields and moves their positions, so setting them first would lose their values.
    Me.Partition16 = partition16
    Me.CompanyPrefix = companyPrefix
    Me.SerialNumber = serialNumber
    Me.Extension = extension
  End Sub


  Protected Friend Sub New(
      ByVal bitCount As UShort,
      ByVal data As UShort()
  )
    ' Builds the tag from raw UShort words and a bit count handed straight to SetParts, without
    ' going through the property setters.
    SetParts(EmbeddedData.ReadInt32(13008), bitCount,
      data, CByte(EmbeddedData.ReadInt32(13012))
    )
  End Sub


  '''<summary>The Filter value</summary>
  Public Property Filter2 As Byte
    Get
      ' Each field accessor passes a field name from StringResources plus two Integer and two
      ' ULong values from EmbeddedData. The setter reads separate offsets, so the getter and
      ' setter entries must stay in step to address the same bits.
      With Me : Return CByte(.GetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(12592), EmbeddedData.ReadInt32(12596), CULng(EmbeddedData.ReadInt32(12600)), CULng(EmbeddedData.ReadInt32(12604)))) : End With
    End Get
    Set(ByVal value As Byte)
      SetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(12608), EmbeddedData.ReadInt32(12612), CULng(EmbeddedData.ReadInt32(12616)), CULng(EmbeddedData.ReadInt32(12620)), value)
    End Set
  End Property


  '''<summary>The Partition value</summary>
  Public Property Partition16 As Byte
    Get
      Return CByte(GetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(12624), EmbeddedData.ReadInt32(12628), CULng(EmbeddedData.ReadInt32(12632)), CULng(EmbeddedData.ReadInt32(12636))))
    End Get
    Protected Set(ByVal value As Byte)
      ' Only a real change rewrites anything, so assigning the current partition again leaves
      ' CompanyPrefix and SerialNumber intact.
      If value <> Partition16 Then
        ' Both fields are overwritten while the old partition still fixes their positions through
        ' CompanyPrefixLength. This keeps bits from the old layout from being read back under the
        ' new boundary.
        CompanyPrefix = CULng(EmbeddedData.ReadInt32(12640))
        SerialNumber = CULng(EmbeddedData.ReadInt32(12644))

        With Me : .SetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(12648), EmbeddedData.ReadInt32(12652), CULng(EmbeddedData.ReadInt32(12656)), CULng(EmbeddedData.ReadInt32(12660)), value) : End With
      End If
    End Set
  End Property


  '''<summary>The Company Prefix value</summary>
  Public Property CompanyPrefix As ULong
    Get
      ' The end of the company prefix and the start of SerialNumber are both offset by
      ' CompanyPrefixLength, so the two fields share one moving boundary. The upper limit is
      ' MaxCompanyPrefix for the current partition.
      With Me : Return .GetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(12664), EmbeddedData.ReadInt32(12668) - CompanyPrefixLength, CULng(EmbeddedData.ReadInt32(12672)), MaxCompanyPrefix) : End With
    End Get
    Set(ByVal value As ULong)
      With Me : .SetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(12676), EmbeddedData.ReadInt32(12680) - CompanyPrefixLength, CULng(EmbeddedData.ReadInt32(12684)), MaxCompanyPrefix, value) : End With
    End Set
  End Property


  Public Property SerialNumber As ULong
    Get
      ' The limit comes from MaxSerialNumber, which is recomputed from Partition16 on every
      ' access.
      With Me : Return .GetField(StringResources.ReadString(28893), EmbeddedData.ReadInt32(12688) - CompanyPrefixLength, EmbeddedData.ReadInt32(12692), CULng(EmbeddedData.ReadInt32(12696)), MaxSerialNumber) : End With
    End Get
    Set(ByVal value As ULong)
      With Me : .SetField(StringResources.ReadString(28893), EmbeddedData.ReadInt32(12700) - CompanyPrefixLength, EmbeddedData.ReadInt32(12704), CULng(EmbeddedData.ReadInt32(12708)), MaxSerialNumber, value) : End With
    End Set
  End Property


  Public Property Extension As ULong
    Get
      ' Unlike the other fields, this limit is a 64-bit value from EmbeddedData and does not
      ' depend on the partition.
      Return GetField(StringResources.ReadString(2690), EmbeddedData.ReadInt32(12712), EmbeddedData.ReadInt32(12716), CULng(EmbeddedData.ReadInt32(12720)), CULng(EmbeddedData.ReadInt64(12724)))
    End Get
    Set(ByVal value As ULong)
      With Me : .SetField(StringResources.ReadString(2690), EmbeddedData.ReadInt32(12732), EmbeddedData.ReadInt32(12736), CULng(EmbeddedData.ReadInt32(12740)), CULng(EmbeddedData.ReadInt64(12744)), value) : End With
    End Set
  End Property


  ''' <summary>
  ''' These derived properties hold no state. Each one calls its shared helper with the current
  ''' Partition16, so it follows the partition immediately.
  ''' </summary>
  Public ReadOnly Property MaxCompanyPrefix As ULong
    Get
      Return GetMaxCompanyPrefix(Partition16)
    End Get
  End Property


  Public ReadOnly Property CompanyPrefixLength As Integer
    Get
      Return GetCompanyPrefixLength(Partition16)
    End Get
  End Property


  Public ReadOnly Property SerialLength As Integer
    Get
      Return GetSerialLength(Partition16)
    End Get
  End Property


  Public ReadOnly Property MaxSerialNumber As ULong
    Get
      Return GetMaxSerialNumber(Partition16)
    End Get
  End Property


  Public ReadOnly Property FilterLength As Integer
    Get
      Return GetFilterLength(Partition16)
    End Get
  End Property


  Public ReadOnly Property PartitionLength As Integer
    Get
      Return GetPartitionLength(Partition16)
    End Get
  End Property


  Public Overrides Function GetBody() As String
    Return Filter2.ToString() & StringResources.ReadString(2903) & GetTagPattern()
  End Function


  Public Overrides Function GetTagPattern() As String
    Dim cnpref As Integer
    ' idref (SerialLength) sets the digit count for CompanyPrefix, and cnpref, the rest of a fixed
    ' total, sets it for SerialNumber. Each count is appended to a format specifier taken from
    ' StringResources.
    Dim idref As Integer = SerialLength
    cnpref = EmbeddedData.ReadInt32(12752) - SerialLength
    Dim idrefUri As String
    Dim part As ULong = CompanyPrefix
    idrefUri = part.ToString(StringResources.ReadString(26633) & idref.ToString()) & StringResources.ReadString(2903)
    ' When cnpref does not exceed the threshold, the serial is left out. The text then has
    ' nothing between the two separators, and Parse handles that empty field.
    If cnpref > EmbeddedData.ReadInt32(12756) Then
      part = SerialNumber
      idrefUri &= part.ToString(StringResources.ReadString(26633) & cnpref.ToString())
    End If
    ' Extension is always appended, using plain ToString with no width.
    part = Extension
    idrefUri &= StringResources.ReadString(2903) & part.ToString()
    Return idrefUri
  End Function


  ''' <summary>
  ''' TryCast turns any object that is not an EpcTag2 into Nothing before it reaches
  ''' BitVector3.Compare.
  ''' </summary>
  Public Function CompareToObject(obj As Object) As Integer
    Return Compare(Me, TryCast(obj, EpcTag2))
  End Function


  Public Overloads Function CompareTo(other As Grai96Identifier) As Integer Implements IComparable(Of Grai96Identifier).CompareTo
    Return Compare(Me, other)
  End Function


  Public Overloads Function Equals(other As Grai96Identifier) As Boolean Implements IEquatable(Of Grai96Identifier).Equals
    ' Equality holds when Compare returns the value read from EmbeddedData, so Equals and
    ' CompareTo always agree.
    Return Compare(Me, other) = EmbeddedData.ReadInt32(12760)
  End Function


  Public Overloads Shared Function Compare(left As EpcTag2, right As EpcTag2) As Integer
    Return BitVector3.Compare(left, right)
  End Function


  Public Shared Shadows Function Parse(uri As String) As EpcTag
    ' A uri that fails the resource pattern skips straight to the NamedResolverException below,
    ' which carries the scheme name and the input.
    If Regex.Match(uri, StringResources.ReadString(29303)).Success Then
      With uri
        Dim serialValue As ULong, extensionValue As ULong
        Dim separators As Char() = New Char(EmbeddedData.ReadInt32(12764) - 1) {}
        separators(EmbeddedData.ReadInt32(12768)) = ChrW(EmbeddedData.ReadInt32(12772))
        ' The first split isolates the identity part. The second split breaks that part into
        ' pieces at indices read from EmbeddedData.
        Dim vsaye1 As String() = .Split(separators)
        Dim identity As String = vsaye1(EmbeddedData.ReadInt32(12776))
        separators = New Char(EmbeddedData.ReadInt32(12780) - 1) {}
        separators(EmbeddedData.ReadInt32(12784)) = ChrW(EmbeddedData.ReadInt32(12788))
        Dim vsaye2 As String() = identity.Split(separators)

        Dim filterValue As Byte = CByte(vsaye2(EmbeddedData.ReadInt32(12792)))
        ' The partition is not taken from the text. It is derived from the digit count of one
        ' piece through GetSerialLengthForPartition.
        Dim partitionValue As Byte = GetSerialLengthForPartition(vsaye2(EmbeddedData.ReadInt32(12796)).Length)
        Dim prefixValue As ULong = CULng(vsaye2(EmbeddedData.ReadInt32(12800)))

        ' With Option Compare Text this is a text comparison. An empty piece yields a fixed
        ' EmbeddedData value instead of reaching CULng, which would throw on it.
        If vsaye2(EmbeddedData.ReadInt32(12804)) = "" Then
          serialValue = CULng(EmbeddedData.ReadInt32(12816))
        Else
          serialValue = CULng(vsaye2(EmbeddedData.ReadInt32(12820)))
        End If
        extensionValue = CULng(vsaye2(EmbeddedData.ReadInt32(12824)))
        ' Construction goes through the public constructor, so the same setter order applies as
        ' for direct construction.
        Return New Grai96Identifier(filterValue, partitionValue, prefixValue, serialValue, extensionValue)
      End With
    End If
    Throw New NamedResolverException(StringResources.ReadString(26364), uri)
  End Function


  Public Shared Function GetMaxCompanyPrefix(ByVal partition As Integer) As ULong
    ' The power is computed in Double, with the base and the subtracted constant taken from
    ' EmbeddedData and the exponent from GetSerialLength. CULng rounds the Double result to a
    ' whole number before the subtraction.
    Return CULng(EmbeddedData.ReadDouble(12828) ^ CDbl(GetSerialLength(partition))) - CULng(EmbeddedData.ReadInt32(12836))
  End Function


  Public Shared Function GetCompanyPrefixLength(ByVal partition As Integer) As Integer
    ' CheckPartition runs before the array is indexed, so an out-of-range partition raises
    ' OffsetResolverException rather than IndexOutOfRangeException.
    CheckPartition(partition)
    Return FilterLengths(partition)
  End Function


  Public Shared Function GetSerialLength(ByVal partition As Integer) As Integer
    CheckPartition(partition)
    Return PartitionLengths(partition)
  End Function


  Public Shared Function GetMaxSerialNumber(ByVal partition As Integer) As ULong
    ' This has the same form as GetMaxCompanyPrefix, but the exponent is GetPartitionLength, the
    ' fixed total minus the PartitionLengths entry.
    Return CULng(EmbeddedData.ReadDouble(12840) ^ CDbl(GetPartitionLength(partition))) - CULng(EmbeddedData.ReadInt32(12848))
  End Function


  Public Shared Function GetFilterLength(ByVal partition As Integer) As Integer
    CheckPartition(partition)
    ' Returns the fixed total minus the FilterLengths entry for the same partition.
    Return EmbeddedData.ReadInt32(12852) - FilterLengths(partition)
  End Function


  Public Shared Function GetPartitionLength(ByVal partition As Integer) As Integer
    CheckPartition(partition)
    Return EmbeddedData.ReadInt32(12856) - PartitionLengths(partition)
  End Function


  Protected Overrides ReadOnly Property SchemeName As String
    Get
      ' The same resource string names the scheme in the exceptions raised by Parse and
      ' CheckPartition.
      Return StringResources.ReadString(26364)
    End Get
  End Property


  Protected Overrides ReadOnly Property TagUriBody As String
    Get
      Return StringResources.ReadString(26043)
    End Get
  End Property


  Protected Overrides ReadOnly Property IdUriBody As String
    Get
      Return StringResources.ReadString(29294)
    End Get
  End Property


  Protected Shared Function GetSerialLengthForPartition(ByVal serialLength As Integer) As Byte
    ' This is the inverse of the length lookup used by Parse: a fixed total minus the digit
    ' count, cast to Byte. A count larger than the total makes CByte throw.
    Return CByte(EmbeddedData.ReadInt32(12860) - serialLength)
  End Function


  Protected Shared Sub CheckPartition(ByVal partition As Integer)
    ' Or evaluates both bounds even when the first already fails. The exception carries the
    ' scheme, the field name, the rejected value and both bounds as bytes.
    If partition < EmbeddedData.ReadInt32(12864) Or EmbeddedData.ReadInt32(12868) < partition Then _
        Throw New OffsetResolverException(StringResources.ReadString(26364), StringResources.ReadString(26546), partition, CByte(EmbeddedData.ReadInt32(12872)), CByte(EmbeddedData.ReadInt32(12876)))
  End Sub


  ''' <summary>
  ''' Values 0 through 7 cover every filter that the [0-7] pattern and MinFilterValue to
  ''' MaxFilterValue allow. Only 0 is named for use, and the others are named as reserved.
  ''' </summary>
  Friend Enum Grai96Filter As Byte
    AllOthers = 0
    Reserved1 = 1
    Reserved2 = 2
    Reserved3 = 3
    Reserved4 = 4
    Reserved5 = 5
    Reserved6 = 6
    Reserved7 = 7
  End Enum

End Class
