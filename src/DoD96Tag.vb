Imports System.Text.RegularExpressions

''' <summary>Represents a Department Of Defence-96 binary decoded pure identity EPC URI.</summary>
<System.CLSCompliant(False)> _
Friend NotInheritable Class DoD96Tag
	Inherits EpcTag
	Implements IComparable(Of DoD96Tag), IEquatable(Of DoD96Tag)

	''' <summary>
	''' The sixteen members cover 0 to 15, the same range as MinPartition to MaxPartition and
	''' PartitionPattern3.
	''' </summary>
	Friend Enum PartitionNumber As Byte
		Partition0 = 0
		Partition1 = 1
		Partition2 = 2
		Partition3 = 3
		Partition4 = 4
		Partition5 = 5
		Partition6 = 6
		Partition7 = 7
		Partition8 = 8
		Partition9 = 9
		Partition10 = 10
		Partition11 = 11
		Partition12 = 12
		Partition13 = 13
		Partition14 = 14
		Partition15 = 15
	End Enum

	''' <summary>Binary encoding header value (0010 1111) for a <see cref="DoD96Tag">DoD96Tag</see>.</summary>
	Public Const DoDHeader As Byte = _
	  CByte(&H2F)
	''' <summary>Bit length of a <see cref="DoD96Tag">DoD96Tag</see>.</summary>
	Public Const BitLength As Integer = _
	  96

	''' <summary>The TDS Tag Scheme for a <see cref="DoD96Tag">DoD96Tag</see> set by a numeric literal.</summary>
	Public Const SchemeName5 As String = "DoD-96"
	''' <summary>The TDS Tag Scheme for a <see cref="DoD96Tag">DoD96Tag</see> set by a TDS Tag Scheme string.</summary>
	Public Const UrnSchemeName As String = "usdod-96"
	''' <summary>The TDS Tag Scheme for a <see cref="DoD96Tag">DoD96Tag</see> set by an URN or URI.</summary>
	Public Const UriSchemeName As String = "usdod"
	''' <summary>Regular expression pattern for the filter component of a <see cref="System.Text.RegularExpressions.Regex">Regex</see>.</summary>
	Protected Const PartitionPattern3 As String = "([0-9]|1[0-5])"
	''' <summary>Regular expression pattern for the CAGE code component of a <see cref="System.Text.RegularExpressions.Regex">Regex</see>.</summary>
	Protected Const CagePattern As String = "[0-9][A-HJ-NP-Z0-9]{3}[0-9]"
	''' <summary>Regular expression pattern for the Serial Number component of a <see cref="System.Text.RegularExpressions.Regex">Regex</see>.</summary>
	Protected Const SerialPattern As String = "(0|[1-9][0-9]{0,10})"

	''' <summary>Regular expression pattern for a Department Of Defence-96 Binary TDS Encoded TDS encoded as URI components.</summary>
	Public Const TagPattern As String = _
	  "([0-9]|1[0-5])\.[0-9][A-HJ-NP-Z0-9]{3}[0-9]\.(0|[1-9][0-9]{0,10})"
	''' <summary>Regular expression pattern for a Department Of Defence-96 Binary pure identity EPC URI.</summary>
	Public Const UrnPattern As String = _
	  "^urn:epc:tag:usdod-96:([0-9]|1[0-5])\.[0-9][A-HJ-NP-Z0-9]{3}[0-9]\.(0|[1-9][0-9]{0,10})$"

	''' <summary>Minimum filter value for a Department Of Defence-96 Binary.</summary>
	Public Const MinPartition As Byte = _
	  CByte(&H0)
	''' <summary>Maximum filter value for a Department Of Defence-96 Binary.</summary>
	Public Const MaxPartition As Byte = _
	  CByte(&HF)

	''' <summary>Field widths for a Department Of Defence-96 Binary.</summary>
	Public Const CageFieldWidth As Integer = 5
	Public Const SerialFieldWidth As Integer = 48
	Public Const ItemFieldWidth As Integer = 6
	Public Const SerialCharLimit As Integer = 36

	''' <summary>Field value limits for a Department Of Defence-96 Binary.</summary>
	Public Const MinSerial As ULong = 0UL
	''' <summary>
	''' 68719476735 = 2^36 − 1, the largest value that fits in 36 bits, and it has 11 digits.
	''' </summary>
	Public Const MaxSerial As ULong = 68719476735UL

	''' <summary>Encodes a new Department Of Defence-96 Binary pure identity EPC.</summary>
	''' <param name="filterValue">The filter value for the new Department Of Defence-96 Binary.</param>
	''' <param name="prefix">The Company Prefix for the new Department Of Defence-96 Binary.</param>
	''' <param name="serial">The serial number for the new Department Of Defence-96 Binary.</param>
	Public Sub New( _
	  ByVal filterValue As Byte, _
	  ByVal prefix As String, _
	  ByVal serial As ULong _
	  )

		' Call the parent's constructor: ...
		MyBase.New( _
		  EmbeddedData.ReadInt32(8740), _
		  CByte(EmbeddedData.ReadInt32(8744)) _
		)

		' Set properties: ...
		Me.Filter6 = filterValue
		' Trim is called directly on prefix, so a Nothing prefix throws NullReferenceException
		' before anything is encoded. The property setter later encodes the value through
		' EncodeToBytes, which trims again and rejects values that fail validation.
		Me.CompanyPrefix = prefix.Trim() ' Trim any leading or trailing whitespace...
		Me.SerialNumber = serial

	End Sub

	''' <summary>Decodes a Department Of Defence-96 Binary pure identity EPC.</summary>
	''' <param name="header">The leading value for the Department Of Defence-96 Binary.</param>
	''' <param name="words">The binary coding words for the Department Of Defence-96 Binary.</param>
	Protected Friend Sub New(ByVal header As UShort, ByVal words() As UShort)

		' Set the parts: ...
		SetParts( _
		  EmbeddedData.ReadInt32(8748), _
		  header, _
		  words, _
		  CByte(EmbeddedData.ReadInt32(8752)) _
		)

	End Sub

	''' <summary>Gets the filter value of the Department Of Defence-96 Binary.</summary>
	Public Property Filter6() As Byte
		Get
			Return CByte(Me.GetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(8532), EmbeddedData.ReadInt32(8536), CULng(EmbeddedData.ReadInt32(8540)), CULng(EmbeddedData.ReadInt32(8544))))
		End Get
		Set(ByVal Value As Byte)
			Me.SetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(8548), EmbeddedData.ReadInt32(8552), CULng(EmbeddedData.ReadInt32(8556)), CULng(EmbeddedData.ReadInt32(8560)), CULng(Value))
		End Set
	End Property

	''' <summary>Gets the Company Prefix of the Department Of Defence-96 Binary.</summary>
	Public Property CompanyPrefix() As String
		Get
			' Reading the prefix goes through DecodeFromBytes, so stored bytes that do not
			' decode to a valid value raise DetailedResolverException from this getter.
			Return Me.GetField(StringResources.ReadString(22338), _
			  EmbeddedData.ReadInt32(8564), _
			  EmbeddedData.ReadInt32(8568), _
			  EmbeddedData.ReadInt32(8572), _
			  New EpcTag2.BytesFormatter(AddressOf DecodeFromBytes))
		End Get
		Set(ByVal Value As String)
			' Writing the prefix goes through EncodeToBytes, so an invalid value is rejected
			' with DetailedResolverException before any field is changed.
			Me.SetField(StringResources.ReadString(22338), _
			  EmbeddedData.ReadInt32(8576), _
			  EmbeddedData.ReadInt32(8580), _
			  EmbeddedData.ReadInt32(8584), _
			  New EpcTag2.BytesParser(AddressOf EncodeToBytes), _
			  Value)
		End Set
	End Property

	''' <summary>Gets the serial number of the Department Of Defence-96 Binary.</summary>
	Public Property SerialNumber() As ULong
		Get
			Return Me.GetField(StringResources.ReadString(2690), _
			  EmbeddedData.ReadInt32(8588), _
			  EmbeddedData.ReadInt32(8592), _
			  CULng(EmbeddedData.ReadInt32(8596)), _
			  CULng(EmbeddedData.ReadInt64(8600)))
		End Get
		Set(ByVal Value As ULong)
			Me.SetField(StringResources.ReadString(2690), _
			  EmbeddedData.ReadInt32(8608), _
			  EmbeddedData.ReadInt32(8612), _
			  CULng(EmbeddedData.ReadInt32(8616)), _
			  CULng(EmbeddedData.ReadInt64(8620)), _
			  Value)
		End Set
	End Property

	''' <summary>Gets the URI of the Department Of Defence-96 Binary.</summary>
	Public Overrides Function GetBody() As String
		Return Me.GetTagPattern()
	End Function

	''' <summary>Gets the TDS Encoded TDS value of the Department Of Defence-96 Binary.</summary>
	Public Overrides Function GetTagPattern() As String
		' Byte.ToString and ULong.ToString produce no leading zeros, which matches the filter
		' and serial alternatives in TagPattern, since neither allows a leading 0 on
		' multi-digit values.
		Return Me.Filter6.ToString() _
		  & StringResources.ReadString(2903) _
		  & Me.CompanyPrefix _
		  & StringResources.ReadString(2903) _
		  & Me.SerialNumber.ToString()
	End Function

	''' <summary>Compares one or two Department Of Defence-96 Binarys.</summary>
	''' <remarks>Each EPC and then each field of each EPC are tested succesively for their sort order until a relationship is found.</remarks>
	''' <param name="other">Another Department Of Defence-96 Binary to compare to.</param>
	Public Function CompareTo9(ByVal other As Object) As Integer
		' Use the static method for consistency...
		Return DoD96Tag.Compare(Me, TryCast(other, EpcTag2))
	End Function

#Region "Implements IComparable(Of DoD96Tag)"

	''' <summary>
	''' This delegates to the shared Compare for the same reason as CompareTo9, so both
	''' comparison paths give the same order.
	''' </summary>
	Public Function CompareTo(ByVal other As DoD96Tag) As Integer _
	  Implements IComparable(Of DoD96Tag).CompareTo
		' Use the static method for consistency...
		Return DoD96Tag.Compare(Me, other)
	End Function

#End Region

#Region "Implements IEquatable(Of DoD96Tag)"

	Public Overloads Function Equals(ByVal other As DoD96Tag) As Boolean _
		   Implements IEquatable(Of DoD96Tag).Equals
		' Equality is defined through Compare, so Equals and the sort order in CompareTo
		' cannot disagree about two tags.
		Return DoD96Tag.Compare(Me, other) = EmbeddedData.ReadInt32(8652)
	End Function

#End Region

	''' <summary>Compares two Department Of Defence-96 Binarys.</summary>
	''' <remarks>Each EPC and then each field of each EPC are tested succesively for their sort order until a relationship is found.</remarks>
	''' <param name="first">A Department Of Defence-96 Binary to compare.</param>
	''' <param name="second">Another Department Of Defence-96 Binary to compare.</param>
	Public Overloads Shared Function Compare( _
	  ByVal first As EpcTag2, _
	  ByVal second As EpcTag2 _
	  ) As Integer

		' Compare, or fail gracefully:
		Return BitVector3.Compare(first, second)

	End Function

	''' <summary>Decodes a Department Of Defence-96 Binary URI.</summary>
	''' <param name="uri">The Department Of Defence-96 Binary URI to decode.</param>
	''' <exception cref="NamedResolverException">Thrown when the parameter value is not a valid instance.</exception>
	Public Overloads Shared Function Parse(ByVal uri As String) As EpcTag

		' Validate the input: ...
		If Regex.Match(uri, StringResources.ReadString(22385)).Success = True Then

			' Tokenize the components, and return a decoded instance:
			Dim parts() As String = uri.Split(New Char() {ChrW(EmbeddedData.ReadInt32(8664))})
			Dim fields() As String = parts(EmbeddedData.ReadInt32(8668)).Split(New Char() {ChrW(EmbeddedData.ReadInt32(8680))})

			' CType from String throws InvalidCastException for non-numeric text and
			' OverflowException when the value is out of range for Byte.
			Dim filterValue As Byte = CType(fields(EmbeddedData.ReadInt32(8684)), Byte)
			Dim prefix As String = fields(EmbeddedData.ReadInt32(8688))
			' The parsed serial is stored through the SerialNumber setter, which writes the
			' value into the tag's field.
			Dim serial As ULong = CType(fields(EmbeddedData.ReadInt32(8692)), ULong)

			' The constructor trims the prefix, so surrounding whitespace in the field does
			' not reach the stored tag.
			Return New DoD96Tag(filterValue, prefix, serial)

		Else
			' A non-matching uri is reported with the input attached. A Nothing uri throws
			' ArgumentNullException from Regex.Match before reaching this branch.
			Throw New NamedResolverException(StringResources.ReadString(22563), uri)
		End If

	End Function

	''' <summary>Validates the input against the specific pure identity EPC URI regex for the Department Of Defence-96 Binary.</summary>
	''' <param name="value">The Department Of Defence-96 Binary to validate.</param>
	Public Shared Function IsValidUri(ByVal value As String) As Boolean
		' Regex.IsMatch throws ArgumentNullException when value is Nothing, so the null check
		' belongs with the caller.
		Return Regex.IsMatch(value, StringResources.ReadString(22576))
	End Function

	''' <summary>Validates the input value against the specific Company Prefix field pattern.</summary>
	''' <param name="prefix">The Company Prefix value to validate.</param>
	Public Overloads Shared Function IsValidFormat(ByVal prefix As String) As Boolean
		' Length is tested before Trim, so leading or trailing whitespace counts toward both
		' length limits even though the pattern test below ignores it.
		If prefix.Length < EmbeddedData.ReadInt32(8696) Then
			Return False
		ElseIf prefix.Length > EmbeddedData.ReadInt32(8704) Then
			Return False
		Else
			Return DoD96Tag.IsValidUri(prefix.Trim())
		End If
	End Function

	''' <summary>Converts the input value into its binary coded byte array form.</summary>
	''' <param name="value">The Department Of Defence-96 Binary to convert.</param>
	''' <exception cref="DetailedResolverException">Thrown when the parameter value is not a valid instance.</exception>
	Public Shared Function EncodeToBytes(ByVal value As String) As Byte()
		' Trimming happens before validation, so surrounding whitespace never makes an
		' otherwise valid value fail. A Nothing value throws NullReferenceException here.
		value = value.Trim() ' Trim the value...

		If Not DoD96Tag.IsValidUri(value) = True Then
			Throw New DetailedResolverException(StringResources.ReadString(22563), StringResources.ReadString(22338), value)
		Else

			' Encode the prefixed value as ASCII bytes...
			Return System.Text.Encoding.ASCII.GetBytes(StringResources.ReadString(1587) & value)
		End If

	End Function

	''' <summary>Converts the input value into its identity coded string form.</summary>
	''' <param name="data">The Department Of Defence-96 Binary to convert.</param>
	''' <exception cref="DetailedResolverException">Thrown when the parameter value is not a valid instance.</exception>
	Public Shared Function DecodeFromBytes(ByVal data As Byte()) As String

		' The null test comes before the length tests so that a missing array gives a
		' DetailedResolverException rather than a NullReferenceException from data.Length.
		If data Is Nothing Then
			Throw New DetailedResolverException(StringResources.ReadString(22563), StringResources.ReadString(22635), Nothing, StringResources.ReadString(22700))
		End If
		' Arrays that are too short and too long are rejected before any decoding, each with
		' its own detail message.
		If data.Length < EmbeddedData.ReadInt32(8712) _
		  Then
			Throw New DetailedResolverException(StringResources.ReadString(22563), StringResources.ReadString(22635), data, StringResources.ReadString(4494))
		ElseIf data.Length > EmbeddedData.ReadInt32(8716) _
		  Then
			Throw New DetailedResolverException(StringResources.ReadString(22563), StringResources.ReadString(22635), data, StringResources.ReadString(4519))
		End If

		' Unpack the native string and build an URI...
		Dim decoded As String
		' Any exception raised while decoding is replaced by a DetailedResolverException
		' carrying the input bytes, and the original exception is dropped. Callers only ever
		' see the resolver exception type from this step.
		Try

			decoded = System.Text.Encoding.ASCII.GetString(data, _
			  EmbeddedData.ReadInt32(8720), _
			  data.Length)
		Catch ex As Exception
			' Failed to unpack from bit array...
			Throw New DetailedResolverException(StringResources.ReadString(22563), StringResources.ReadString(22635), data, StringResources.ReadString(22721))
		End Try

		' Verify the first octet represents a dot-notation...
		If AscW(decoded.Chars(EmbeddedData.ReadInt32(8724))) = EmbeddedData.ReadInt32(8728) Then

			' Extract each semantic part of the identity, and return the encoding...
			Dim identity As String = decoded.Substring(EmbeddedData.ReadInt32(8732), EmbeddedData.ReadInt32(8736))
			' The decoded text goes through the same IsValidUri test that EncodeToBytes
			' applies, so a value only comes back out of memory if it could have been written
			' in.
			If Not DoD96Tag.IsValidUri(identity) = True Then
				Throw New DetailedResolverException(StringResources.ReadString(22563), StringResources.ReadString(22635), data)
			Else
				Return identity

			End If

		Else
			' First occurring octet is not a dot-notation...
			Throw New DetailedResolverException(StringResources.ReadString(22563), StringResources.ReadString(22635), data, StringResources.ReadString(22764))
		End If
	End Function

#Region "Overrides EpcTag"

	''' <summary>The TDS Tag Scheme for a <see cref="DoD96Tag">DoD96Tag</see> set by a URN or URI.</summary>
	Protected Overrides ReadOnly Property SchemeName() As String
		Get
			' This is the same resource string passed as the first argument to every exception
			' thrown in this class, so error messages name the scheme consistently.
			Return StringResources.ReadString(22563)
		End Get
	End Property
	''' <summary>The TDS Tag Scheme for a <see cref="DoD96Tag">DoD96Tag</see> set by a TDS Tag Scheme string.</summary>
	Protected Overrides ReadOnly Property TagUriBody() As String
		Get
			Return StringResources.ReadString(22827)
		End Get
	End Property
	''' <summary>The TDS Tag Scheme for a <see cref="DoD96Tag">DoD96Tag</see> set by a numeric literal.</summary>
	Protected Overrides ReadOnly Property IdUriBody() As String
		Get
			Return StringResources.ReadString(22844)
		End Get
	End Property

#End Region

End Class
