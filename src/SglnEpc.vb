Imports System.Text.RegularExpressions
Imports System.Math

''' <summary>
''' Represents an SGLN-195 tag
''' </summary>
<CLSCompliant(False)> _
Friend NotInheritable Class SglnEpc
	Inherits EpcTag
	Implements IComparable(Of SglnEpc), IEquatable(Of SglnEpc)

	Public Const EpcHeader As Byte = &H39
	Public Const TagBitLength As Integer = 195
	Public Const UpperSchemeTag As String = "SGLN-195"
	Public Const LowerSchemeTag As String = "sgln-195"
	Public Const SchemeName8 As String = "sgln"
	''' <summary>
	''' The Filter part of the pattern
	''' </summary>
	Protected Const PartitionPattern6 As String = "[0-7]"
	''' <summary>
	''' The Company Prefix and Location Reference part (12 digits)
	''' </summary>
	Protected Const CompanyPrefixPattern7 As String = "([0-9]{12}\." & _
	  "|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0" & _
	  "-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})"
	''' <summary>
	''' The Extension part
	''' </summary>
	Protected Const ExtensionPattern As String = "([!" & _
	  """%-/0-9:-?A-Z_a-z]{1,20})"
	''' <summary>
	''' A REGEX string that can be used to find SGLN-195s 
	''' </summary>
	Public Const ValuePattern As String = PartitionPattern6 & "\." & _
	  CompanyPrefixPattern7 & "\." & _
	  ExtensionPattern
	''' <summary>
	''' A REGEX string that can be used to find URN encoded SGLN-195s 
	''' </summary>
	Public Const UriPattern As String = "^urn:epc:t" & _
	  "ag:sgln-195:[0-7]\.([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0" & _
	  "-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6}" & _
	  ")\.([!""%-/0-9:-?A-Z_a-z]{1,20})$"

	''' <summary>
	''' The minimum Filter value
	''' </summary>
	Public Const MinPartition As Byte = &H0

	''' <summary>
	''' The maximum Filter value
	''' </summary>
	Public Const MaxPartition As Byte = &H7

	''' <summary>
	''' The minimum Partition value
	''' </summary>
	Public Const MinFilter As Byte = &H0

	''' <summary>
	''' The maximum Partition value
	''' </summary>
	Public Const MaxFilter As Byte = &H6

	''' <summary>
	''' The minimum Company Prefix value
	''' </summary>
	Public Const MinCompanyPrefix As ULong = 0UL

	''' <summary>
	''' The minimum Location Reference value
	''' </summary>
	Public Const MinLocationReference As ULong = 0UL

	''' <summary>
	''' The minimum number of string characters available in the Extension value
	''' </summary>
	Public Const MinExtensionLength As Integer = 1

	''' <summary>
	''' The maximum number of string characters available in the Extension value
	''' </summary>
	Public Const MaxExtensionLength As Integer = 20

	''' <summary>
	''' The number of bits shared by the Company Prefix and the Location Reference
	''' </summary>
	Protected Const LocationBits As Integer = 41

	''' <summary>
	''' The number of digits shared by the Company Prefix and the Location Reference
	''' </summary>
	Protected Const MaxLocationDigits As Integer = 12

	''' <summary>
	''' A lookup table for Partition to Company Prefix bit length
	''' </summary>
	Protected Shared ReadOnly PartitionBitTable() As Integer = _
	 { _
		EmbeddedData.ReadInt32(13944), _
		EmbeddedData.ReadInt32(13952), _
		EmbeddedData.ReadInt32(13960), _
		EmbeddedData.ReadInt32(13968), _
		EmbeddedData.ReadInt32(13976), _
		EmbeddedData.ReadInt32(13984), _
		EmbeddedData.ReadInt32(13992) _
	  }

	''' <summary>
	''' A lookup table for Partition to Company Prefix digit length
	''' </summary>
	Protected Shared ReadOnly PartitionDigitTable() As Integer = _
	 { _
		EmbeddedData.ReadInt32(14004), _
		EmbeddedData.ReadInt32(14012), _
		EmbeddedData.ReadInt32(14020), _
		EmbeddedData.ReadInt32(14028), _
		EmbeddedData.ReadInt32(14036), _
		EmbeddedData.ReadInt32(14044), _
		EmbeddedData.ReadInt32(14052) _
	  }

	Public Sub New(ByVal filterValue As Byte, ByVal partitionValue As Byte, ByVal companyPrefixValue As _
	  ULong, ByVal locationReferenceValue As ULong)
		MyBase.New(EmbeddedData.ReadInt32(14056), CByte(EmbeddedData.ReadInt32(14060)))
		Me.Filter10 = filterValue
		' Partition23 must be set before CompanyPrefix and LocationReference, because its
		' setter clears them and their widths and limits depend on it.
		Me.Partition23 = partitionValue
		Me.CompanyPrefix = companyPrefixValue
		Me.LocationReference = locationReferenceValue
		' This default goes through ToBinary like any other extension, so it must satisfy
		' IsValidExtension.
		Me.Extension = StringResources.ReadString(5025)
	End Sub

	Public Sub New(ByVal filterValue As Byte, ByVal partitionValue As Byte, ByVal companyPrefixValue As _
	  ULong, ByVal locationReferenceValue As ULong, ByVal extensionValue As String)
		MyBase.New(EmbeddedData.ReadInt32(14064), CByte(EmbeddedData.ReadInt32(14068)))
		Me.Filter10 = filterValue
		Me.Partition23 = partitionValue
		Me.CompanyPrefix = companyPrefixValue
		Me.LocationReference = locationReferenceValue
		Me.Extension = extensionValue
	End Sub

	''' <summary>
	''' The property setters are not run here, so this path applies none of their per-field
	''' handling.
	''' </summary>
	Protected Friend Sub New(ByVal user_header As UShort, ByVal remaining_bits() _
	  As UShort)
		SetParts(EmbeddedData.ReadInt32(14072), user_header, _
		  remaining_bits, CByte(EmbeddedData.ReadInt32(14076)))
	End Sub

	''' <summary>
	''' The Filter value
	''' </summary>
	Public Property Filter10() As Byte
		Get
			Return CByte(Me.GetField(StringResources.ReadString(4469), _
			  EmbeddedData.ReadInt32(13636), EmbeddedData.ReadInt32(13640), _
			  CULng(EmbeddedData.ReadInt32(13644)), CULng(EmbeddedData.ReadInt32(13648))))
		End Get
		Set(ByVal Value As Byte)
			Me.SetField(StringResources.ReadString(4469), _
			  EmbeddedData.ReadInt32(13652), EmbeddedData.ReadInt32(13656), _
			  CULng(EmbeddedData.ReadInt32(13660)), CULng(EmbeddedData.ReadInt32(13664)), CULng(Value))
		End Set
	End Property

	''' <summary>
	''' The coded partitioning value
	''' </summary>
	Public Property Partition23() As Byte
		Get
			Return CByte(Me.GetField(StringResources.ReadString(26546), _
			  EmbeddedData.ReadInt32(13668), EmbeddedData.ReadInt32(13672), _
			  CULng(EmbeddedData.ReadInt32(13676)), CULng(EmbeddedData.ReadInt32(13680))))
		End Get
		Protected Set(ByVal Value As Byte)
			' Changing the partition moves the boundary between Company Prefix and Location
			' Reference, so both are cleared first. The clearing happens while the old
			' partition is still stored, so each value is zeroed at its old position and no
			' stale bits stay under the new layout. Writing the same partition keeps both
			' values.
			If Value <> Partition23 Then
				CompanyPrefix = CULng(EmbeddedData.ReadInt32(13684))
				LocationReference = CULng(EmbeddedData.ReadInt32(13688))
				Me.SetField(StringResources.ReadString(26546), _
				  EmbeddedData.ReadInt32(13692), EmbeddedData.ReadInt32(13696), _
				  CULng(EmbeddedData.ReadInt32(13700)), CULng(EmbeddedData.ReadInt32(13704)), CULng(Value))
			End If
		End Set
	End Property

	''' <summary>
	''' The Company Prefix value
	''' </summary>
	Public Property CompanyPrefix() As ULong
		Get
			Return Me.GetField(StringResources.ReadString(26577), _
			  EmbeddedData.ReadInt32(13708), EmbeddedData.ReadInt32(13712) - CompanyPrefixBits, _
			  CULng(EmbeddedData.ReadInt32(13716)), CompanyPrefixLimit)
		End Get
		Set(ByVal Value As ULong)
			Me.SetField(StringResources.ReadString(26577), _
			  EmbeddedData.ReadInt32(13720), EmbeddedData.ReadInt32(13724) - CompanyPrefixBits, _
			  CULng(EmbeddedData.ReadInt32(13728)), CompanyPrefixLimit, Value)
		End Set
	End Property

	''' <summary>
	''' The Location Reference value
	''' </summary>
	Public Property LocationReference() As ULong
		Get
			' The Location Reference starts where the Company Prefix ends, so its bounds move
			' whenever CompanyPrefixBits changes with the partition.
			Return Me.GetField(StringResources.ReadString(30288), _
			  EmbeddedData.ReadInt32(13732) - CompanyPrefixBits, EmbeddedData.ReadInt32(13736), _
			  CULng(EmbeddedData.ReadInt32(13740)), LocationLimit)
		End Get
		Set(ByVal Value As ULong)
			Me.SetField(StringResources.ReadString(30288), _
			  EmbeddedData.ReadInt32(13744) - CompanyPrefixBits, EmbeddedData.ReadInt32(13748), _
			  CULng(EmbeddedData.ReadInt32(13752)), LocationLimit, Value)
		End Set
	End Property

	''' <summary>
	''' The Extension value
	''' </summary>
	Public Property Extension() As String
		Get
			Return Me.GetField(StringResources.ReadString(30325), _
			  EmbeddedData.ReadInt32(13756), EmbeddedData.ReadInt32(13760), EmbeddedData.ReadInt32(13764), _
			  New EpcTag2.BytesFormatter(AddressOf FromBinary))
		End Get
		Set(ByVal Value As String)
			Me.SetField(StringResources.ReadString(30325), _
			  EmbeddedData.ReadInt32(13768), EmbeddedData.ReadInt32(13772), EmbeddedData.ReadInt32(13776), _
			  New EpcTag2.BytesParser(AddressOf ToBinary), Value)
		End Set
	End Property

	''' <summary>
	''' The maximum Company Prefix value
	''' </summary>
	Public ReadOnly Property CompanyPrefixLimit() As ULong
		Get
			Return GetCompanyPrefixLimit(Partition23)
		End Get
	End Property

	''' <summary>
	''' The number of bits used to represent the Company Prefix value
	''' </summary>
	Public ReadOnly Property CompanyPrefixBits() As Integer
		Get
			Return GetCompanyPrefixBits(Partition23)
		End Get
	End Property

	''' <summary>
	''' The number of digits of the Company Prefix value
	''' </summary>
	Public ReadOnly Property CompanyPrefixDigits() As Integer
		Get
			Return GetCompanyPrefixDigits(Partition23)
		End Get
	End Property

	''' <summary>
	''' The maximum Location Reference value
	''' </summary>
	Public ReadOnly Property LocationLimit() As ULong
		Get
			Return GetLocationLimit(Partition23)
		End Get
	End Property

	''' <summary>
	''' The number of bits used to represent the Location Reference value
	''' </summary>
	Public ReadOnly Property LocationBitCount() As Integer
		Get
			Return GetLocationBitCount(Partition23)
		End Get
	End Property

	''' <summary>
	''' The number of digits of the Location Reference value
	''' </summary>
	Public ReadOnly Property LocationDigits() As Integer
		Get
			Return GetLocationDigits(Partition23)
		End Get
	End Property

	''' <summary>
	''' Filter comes first, followed by the tag pattern, giving the URN body order filter,
	''' company prefix, location reference, extension.
	''' </summary>
	Public Overrides Function GetBody() As String
		Return Filter10.ToString() & StringResources.ReadString(2903) & GetTagPattern()
	End Function

	Public Overrides Function GetTagPattern() As String
		Dim company_str As String
		Dim bit_len As Integer

		bit_len = EmbeddedData.ReadInt32(13780) - CompanyPrefixDigits
		' Parse takes the partition from the length of this text, so the Company Prefix must
		' always print with exactly CompanyPrefixDigits characters.
		company_str = CompanyPrefix.ToString(StringResources.ReadString(26633) & CompanyPrefixDigits.ToString()) & StringResources.ReadString(2903)

		' When the Company Prefix uses every digit, the Location Reference is left out
		' entirely. The URN then reads prefix, separator and nothing else, which the
		' UriPattern alternative "[0-9]{12}\." accepts.
		If bit_len > EmbeddedData.ReadInt32(13784) Then
			company_str &= _
			  LocationReference.ToString(StringResources.ReadString(26633) & bit_len.ToString())
		End If
		company_str &= _
		  StringResources.ReadString(2903) & _
		  Extension

		Return company_str
	End Function

	''' <summary>
	''' An argument that is not an EpcTag2 reaches Compare as Nothing.
	''' </summary>
	Public Function CompareTo14(ByVal obj As Object) As Integer
		Return Compare(Me, TryCast(obj, EpcTag2))
	End Function

	Public Overloads Function CompareTo(ByVal other As SglnEpc) As Integer _
	  Implements System.IComparable(Of SglnEpc).CompareTo
		Return Compare(Me, other)
	End Function

	Public Overloads Function Equals(ByVal other As SglnEpc) As Boolean _
	  Implements System.IEquatable(Of SglnEpc).Equals
		' Equality is defined through Compare, so Equals and CompareTo always agree.
		Return Compare(Me, other) = EmbeddedData.ReadInt32(13788)
	End Function

	''' <summary>
	''' Shadows hides the base Compare, so callers going through the base type never reach this
	''' method.
	''' </summary>
	Public Shared Shadows Function Compare(ByVal x As EpcTag2, ByVal y As _
	  EpcTag2) As Integer
		Return BitVector3.Compare(x, y)
	End Function

	''' <summary>
	''' Creates an SGLN-195 object from the supplied URN
	''' </summary>
	''' <param name="urn">The URN representing a SGLN-195</param>
	Public Shared Shadows Function Parse(ByVal urn As String) As EpcTag
		Dim m As System.Text.RegularExpressions.Match
		Dim uid As String
		Dim filter As Byte
		Dim p1(), p2() As String
		Dim partition_len As Byte
		Dim company_prefix As ULong
		Dim location_ref As ULong
		Dim extension_str As String

		' The splits and conversions below assume this match succeeded. A non-match throws
		' NamedResolverException carrying the input.
		m = Regex.Match(urn, StringResources.ReadString(30364))
		If m.Success Then
			uid = urn
			p1 = uid.Split(ChrW(EmbeddedData.ReadInt32(13800)))
			p2 = p1(EmbeddedData.ReadInt32(13804)).Split(ChrW(EmbeddedData.ReadInt32(13816)))
			filter = CByte(p2(EmbeddedData.ReadInt32(13820)))
			' The partition comes only from how many digits the Company Prefix text has, not
			' from its value. Leading zeros therefore matter here, though CULng drops them on
			' the next line.
			partition_len = GetPartitionValue(p2(EmbeddedData.ReadInt32(13824)).Length)
			company_prefix = CULng(p2(EmbeddedData.ReadInt32(13828)))
			' An empty Location Reference part is what GetTagPattern writes when the Company
			' Prefix takes all digits.
			If p2(EmbeddedData.ReadInt32(13832)) = "" Then
				location_ref = CULng(EmbeddedData.ReadInt32(13844))
			Else
				location_ref = CULng(p2(EmbeddedData.ReadInt32(13848)))
			End If
			' The extension is passed on as written. The constructor sends it through the
			' Extension setter and ToBinary, so an invalid one throws
			' DetailedResolverException there.
			extension_str = p2(EmbeddedData.ReadInt32(13852))

			Return _
			  New _
			  SglnEpc(filter, partition_len, company_prefix, location_ref, extension_str)
		Else
			Throw New NamedResolverException(StringResources.ReadString(26426), urn)
		End If
	End Function

	''' <summary>
	''' Computes the maximum company prefix value from the partition
	''' </summary>
	''' <param name="partition">The partition value</param>
	''' <returns>The maximum Company Prefix value</returns>
	Public Shared Function GetCompanyPrefixLimit(ByVal partition As Integer) As ULong
		' Pow works in Double and CULng rounds its result. The limit is exact only while the
		' power fits in a Double's 53-bit mantissa.
		Return CULng(Pow(EmbeddedData.ReadDouble(13856), CDbl(GetCompanyPrefixDigits(partition)))) - _
		  CULng(EmbeddedData.ReadInt32(13864))
	End Function

	''' <summary>
	''' Computes the number of company prefix bits that are available based on Partition
	''' </summary>
	''' <param name="partition">The Partition value</param>
	''' <returns>The number of bits available for the Company Prefix</returns>
	Public Shared Function GetCompanyPrefixBits(ByVal partition As Integer) As Integer
		' Validating first turns an out-of-range partition into OffsetResolverException
		' instead of an index error on the table.
		ValidatePartition(partition)
		Return PartitionBitTable(partition)
	End Function

	''' <summary>
	''' Computes the number of company prefix digits that are available based on Partition
	''' </summary>
	''' <param name="partition">The Partition value</param>
	''' <returns>The number of digits available for the Company Prefix</returns>
	Public Shared Function GetCompanyPrefixDigits(ByVal partition As Integer) As Integer
		ValidatePartition(partition)
		Return PartitionDigitTable(partition)
	End Function

	''' <summary>
	''' Computes the maximum location reference value from the partition
	''' </summary>
	''' <param name="partition">The partition value</param>
	''' <returns>The maximum Location Reference value</returns>
	Public Shared Function GetLocationLimit(ByVal partition As Integer) As ULong
		Return CULng(Pow(EmbeddedData.ReadDouble(13868), CDbl(GetLocationDigits(partition)))) - _
		  CULng(EmbeddedData.ReadInt32(13876))
	End Function

	''' <summary>
	''' Returns the number of bits of the location reference
	''' </summary>
	''' <param name="partition">The Partition value</param>
	''' <returns>The number of bits available for the Location Reference</returns>
	Public Shared Function GetLocationBitCount(ByVal partition As Integer) As Integer
		ValidatePartition(partition)
		' The Location Reference gets whatever the Company Prefix leaves of a fixed total, so
		' the two always fill the same shared region together.
		Return EmbeddedData.ReadInt32(13880) - _
		  PartitionBitTable(partition)
	End Function

	''' <summary>
	''' Returns the number of digits of the location reference
	''' </summary>
	''' <param name="partition">The Partition value</param>
	''' <returns>The number of digits available for the Location Reference</returns>
	Public Shared Function GetLocationDigits(ByVal partition As Integer) As Integer
		ValidatePartition(partition)
		' Digits are split the same way: more Company Prefix digits means fewer Location
		' Reference digits.
		Return EmbeddedData.ReadInt32(13884) - _
		  PartitionDigitTable(partition)
	End Function

	''' <summary>
	''' Determines if a string represents a valid SGLN-195 extension
	''' </summary>
	''' <param name="value">The SGLN-195 extension to test</param>
	''' <returns>True if this string is a valid SGLN-195 extension, otherwise false</returns>
	Public Shared Function IsValidExtension(ByVal value As String) As Boolean
		Return EpcTag.MatchesPattern(value) AndAlso _
		  (value.Length() >= EmbeddedData.ReadInt32(13888) And value.Length() <= EmbeddedData.ReadInt32(13896))
	End Function

	''' <summary>
	''' This function converts the SGLN-195 extension into a byte array
	''' </summary>
	Public Shared Function ToBinary(ByVal value As String) As Byte()
		' Nothing is rejected here with a NullReferenceException from Trim. Surrounding
		' whitespace is dropped before validation rather than refused.
		value = value.Trim()
		If Not IsValidExtension(value) Then
			Throw New DetailedResolverException(StringResources.ReadString(26426), StringResources.ReadString(30325), CObj(value))
		End If

		Dim new_bcd_data As Byte() = EpcTag.EncodeAscii(value)
		' ReDim Preserve pads the encoded bytes with zeros or cuts them to a fixed size, so
		' the field width never depends on the extension length.
		ReDim Preserve new_bcd_data(EmbeddedData.ReadInt32(13912) - 1)
		Return new_bcd_data
	End Function

	''' <summary>
	''' Extracts the SGLN-195 extension from a byte array and returns it as a string
	''' </summary>
	Public Shared Function FromBinary(ByVal b As Byte()) As String
		Dim bcd_str As String

		Try
			bcd_str = EpcTag.DecodeAscii(b)
		Catch ex As Exception
			Throw New DetailedResolverException(StringResources.ReadString(26426), StringResources.ReadString(30744), CObj(b))
		End Try

		' The decoded text must pass the same check as ToBinary's input, so a stored extension
		' that breaks the rules fails on read.
		If Not IsValidExtension(bcd_str) Then
			Throw New DetailedResolverException(StringResources.ReadString(26426), StringResources.ReadString(30325), CObj(bcd_str))
		End If
		Return bcd_str
	End Function

	''' <summary>
	''' The scheme name of this tag
	''' </summary>
	Protected Overrides ReadOnly Property SchemeName() As String
		Get
			Return StringResources.ReadString(26426)
		End Get
	End Property

	''' <summary>
	''' The body of the tag URI
	''' </summary>
	Protected Overrides ReadOnly Property TagUriBody() As String
		Get
			Return StringResources.ReadString(26139)
		End Get
	End Property

	''' <summary>
	''' The body of the id URI
	''' </summary>
	Protected Overrides ReadOnly Property IdUriBody() As String
		Get
			Return StringResources.ReadString(30801)
		End Get
	End Property

	''' <summary>
	''' Computes the partition value from the number of company prefix digits
	''' </summary>
	''' <param name="digits">The number of company prefix digits</param>
	''' <returns>The partition value</returns>
	Protected Shared Function GetPartitionValue(ByVal digits As Integer) As Byte
		' Each extra Company Prefix digit lowers the partition by one. CByte throws
		' OverflowException if the difference falls outside 0 to 255.
		Return CByte(EmbeddedData.ReadInt32(13916) - digits)
	End Function

	''' <summary>
	''' Validates the Partition value
	''' </summary>
	''' <param name="partition">The Partition value</param>
	Protected Shared Sub ValidatePartition(ByVal partition As Integer)
		If partition < EmbeddedData.ReadInt32(13920) Or EmbeddedData.ReadInt32(13924) < partition Then
			Throw New OffsetResolverException(StringResources.ReadString(26426), StringResources.ReadString(26546), _
			  CObj(partition), CObj(CByte(EmbeddedData.ReadInt32(13928))), CObj(CByte(EmbeddedData.ReadInt32(13932))))
		End If
	End Sub

	Friend Enum PartitionIndex As Byte
		Index0 = 0
		Index1 = 1
		Index2 = 2
		Index3 = 3
		Index4 = 4
		Index5 = 5
		Index6 = 6
		Index7 = 7
	End Enum
End Class
