' Models a GDTI-113 tag whose fields are stored as bit fields in the EpcTag base, and converts
' between that form and a URI made of dot-separated segments. Parse checks a URI against a regular
' expression and splits it into filter, company prefix, document number and serial text. It then
' hands these to the public constructor, which writes each one through its property into the base.
' The offset and width of the company prefix and document fields depend on the partition, so they
' are read from the PrefixBitCounts and PrefixDigitCounts tables that the shared constructor fills
' once.
Imports System.Text.RegularExpressions

''' <summary>
'''Global Document Type Identifier with Serial Number (GDTI-113)
''' </summary>
<CLSCompliant(False)> _
Friend NotInheritable Class GdtiTag
	Inherits EpcTag
	Implements IComparable(Of GdtiTag), IEquatable(Of GdtiTag)

	Public Const TagBitLength As Byte = 58
	Public Const SchemeNumber As Integer = 113
	Public Const LabelUpper As String = "GDTI-113"
	Public Const LabelLower As String = "gdti-113"
	Public Const UriPrefix3 As String = "gdti"

	Protected Const FilterPattern As String = "[0-7]" ' can be 0 - 7 , only takes one character/byte
	''' <summary>
	''' Each alternative has 12 digits in total, with the dot after 12 down to 6 of them. The
	''' company prefix length alone therefore fixes how many document digits follow, and a 12-digit
	''' prefix leaves an empty document segment, for example 0614141.12345 or 061414112345.
	''' </summary>
	Protected Const CompanyPrefixPattern6 As String = "([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})"
	Protected Const SerialPattern As String = "([0-9]{1,17})"
	''' <summary>
	''' Filter digit, dot, prefix-and-document block, dot, serial of 1 to 17 digits, as in
	''' 3.0614141.12345.400.
	''' </summary>
	Public Const BodyPattern As String = FilterPattern & "\." & CompanyPrefixPattern6 & "\." & SerialPattern
	Public Const UriPattern As String = "^urn:epc:tag:" & LabelLower & ":" & BodyPattern & "$"

	Public Const MinFilter As Byte = 0
	Public Const MaxFilter As Byte = 7
	Public Const MinPartition As Byte = 0
	Public Const MaxPartition As Byte = 6

	Public Const MinSerialNumber As ULong = 0
	Public Const MinAssetNumber As ULong = 0
	Public Const MinRemainder As ULong = 0
	''' <summary>
	''' Seventeen nines, the largest value the 17-digit SerialPattern allows.
	''' </summary>
	Public Const MaxSerialNumber As ULong = 99999999999999999UL

	Public Const MinSerialLength As Integer = 1 ' Min value
	Public Const MaxSerialLength As Integer = 17 ' Max value

	Protected Const CompanyPrefixBits As Integer = 41 ' bits
	Protected Const PrefixDigitsLength As Integer = 12 ' digits

	''' <summary>
	''' Company prefix bit width and digit count, indexed by partition. Every lookup goes through
	''' ValidatePartition first, and the serial-side counts are fixed totals minus these entries.
	''' </summary>
	Protected Shared ReadOnly PrefixBitCounts() As Integer
	Protected Shared ReadOnly PrefixDigitCounts() As Integer

	''' <summary>
	''' Runs once before first use and fills both tables entry by entry from embedded data, so the
	''' layout cannot be changed per instance.
	''' </summary>
	Shared Sub New()
		Dim values() As Integer = New Integer(EmbeddedData.ReadInt32(10672) - 1) {}
		values(EmbeddedData.ReadInt32(10676)) = EmbeddedData.ReadInt32(10680)
		values(EmbeddedData.ReadInt32(10684)) = EmbeddedData.ReadInt32(10688)
		values(EmbeddedData.ReadInt32(10692)) = EmbeddedData.ReadInt32(10696)
		values(EmbeddedData.ReadInt32(10700)) = EmbeddedData.ReadInt32(10704)
		values(EmbeddedData.ReadInt32(10708)) = EmbeddedData.ReadInt32(10712)
		values(EmbeddedData.ReadInt32(10716)) = EmbeddedData.ReadInt32(10720)
		values(EmbeddedData.ReadInt32(10724)) = EmbeddedData.ReadInt32(10728)
		PrefixBitCounts = values
		values = New Integer(EmbeddedData.ReadInt32(10732) - 1) {}
		values(EmbeddedData.ReadInt32(10736)) = EmbeddedData.ReadInt32(10740)
		values(EmbeddedData.ReadInt32(10744)) = EmbeddedData.ReadInt32(10748)
		values(EmbeddedData.ReadInt32(10752)) = EmbeddedData.ReadInt32(10756)
		values(EmbeddedData.ReadInt32(10760)) = EmbeddedData.ReadInt32(10764)
		values(EmbeddedData.ReadInt32(10768)) = EmbeddedData.ReadInt32(10772)
		values(EmbeddedData.ReadInt32(10776)) = EmbeddedData.ReadInt32(10780)
		values(EmbeddedData.ReadInt32(10784)) = EmbeddedData.ReadInt32(10788)
		PrefixDigitCounts = values
	End Sub

	''' <summary>
	''' Partition is set before the prefix and serial because the Partition22 setter resets both of
	''' them when the partition changes. Their positions and limits are also computed from the
	''' partition.
	''' </summary>
	Public Sub New(ByVal filterValue As Byte, ByVal partitionValue As Byte, ByVal companyPrefixValue As ULong, ByVal serialNumberValue As ULong, ByVal serialTextValue As String)
		MyBase.New(EmbeddedData.ReadInt32(10792), CByte(EmbeddedData.ReadInt32(10796)))
		Me.Filter9 = filterValue
		Me.Partition22 = partitionValue
		Me.CompanyPrefix = companyPrefixValue
		Me.SerialNumber = serialNumberValue
		Me.SerialText = serialTextValue
	End Sub

	''' <summary>
	''' Builds the tag from raw words through SetParts; the properties then decode each field from
	''' those bits when read.
	''' </summary>
	Protected Friend Sub New(ByVal controlWord As UShort, ByVal words() As UShort)
		SetParts(EmbeddedData.ReadInt32(10800), controlWord, words, CByte(EmbeddedData.ReadInt32(10804)))
	End Sub

	''' <summary>
	''' represents the filter byte that is located in the header.
	''' </summary>
	''' <returns>Byte</returns>
	Public Property Filter9() As Byte
		Get
			' Getter and setter pass the same field name, and the bit position and range come from
			' embedded data, so a value outside the range is rejected by SetField.
			Return CByte(GetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(10404), EmbeddedData.ReadInt32(10408), CULng(EmbeddedData.ReadInt32(10412)), CULng(EmbeddedData.ReadInt32(10416))))
		End Get
		Set(value As Byte)
			SetField(StringResources.ReadString(4469), EmbeddedData.ReadInt32(10420), EmbeddedData.ReadInt32(10424), CULng(EmbeddedData.ReadInt32(10428)), CULng(EmbeddedData.ReadInt32(10432)), value)
		End Set
	End Property

	''' <summary>
	''' represents the partition byte that is also located in the header.
	''' </summary>
	''' <returns>Byte</returns>
	Public Property Partition22 As Byte
		Get
			Return CByte(GetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(10436), EmbeddedData.ReadInt32(10440), CULng(EmbeddedData.ReadInt32(10444)), CULng(EmbeddedData.ReadInt32(10448))))
		End Get
		Protected Set(value As Byte)
			' Only an actual change resets the company prefix and serial to fixed values. The
			' reset runs while the old partition is still stored, so it uses the old layout, and
			' the partition is written afterwards.
			If value <> Partition22 Then
				CompanyPrefix = CULng(EmbeddedData.ReadInt32(10452))
				SerialNumber = CULng(EmbeddedData.ReadInt32(10456))
				SetField(StringResources.ReadString(26546), EmbeddedData.ReadInt32(10460), EmbeddedData.ReadInt32(10464), CULng(EmbeddedData.ReadInt32(10468)), CULng(EmbeddedData.ReadInt32(10472)), value)
			End If
		End Set
	End Property

	''' <summary>
	''' Sets or returns the Company Prefix as seen on the tag.
	''' </summary>
	Public Property CompanyPrefix As ULong
		Get
			' The field boundary is an embedded base minus CompanyPrefixBitCount, so it moves with
			' the partition, and CompanyPrefixLimit caps the value.
			Return GetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(10476), EmbeddedData.ReadInt32(10480) - CompanyPrefixBitCount, CULng(EmbeddedData.ReadInt32(10484)), CompanyPrefixLimit)
		End Get
		Set(value As ULong)
			SetField(StringResources.ReadString(26577), EmbeddedData.ReadInt32(10488), EmbeddedData.ReadInt32(10492) - CompanyPrefixBitCount, CULng(EmbeddedData.ReadInt32(10496)), CompanyPrefixLimit, value)
		End Set
	End Property

	''' <summary>
	''' Sets or returns the Document Identifier based off the length of the company prefix.
	''' </summary>
	Public Property SerialNumber As ULong
		Get
			' Uses the same subtraction of CompanyPrefixBitCount as CompanyPrefix, so the document
			' field grows exactly as the prefix shrinks.
			Return GetField(StringResources.ReadString(26606), EmbeddedData.ReadInt32(10500) - CompanyPrefixBitCount, EmbeddedData.ReadInt32(10504), CULng(EmbeddedData.ReadInt32(10508)), SerialLimit)
		End Get
		Set(value As ULong)
			SetField(StringResources.ReadString(26606), EmbeddedData.ReadInt32(10512) - CompanyPrefixBitCount, EmbeddedData.ReadInt32(10516), CULng(EmbeddedData.ReadInt32(10520)), SerialLimit, value)
		End Set
	End Property

	''' <summary>
	''' Sets or returns the Serial Number of the tag.
	''' </summary>
	Public Property SerialText As String
		Get
			' Stored as a number; FormatSerial turns it into text on read and ParseSerial turns
			' text into a number on write.
			Return GetField(StringResources.ReadString(2690), EmbeddedData.ReadInt32(10524), EmbeddedData.ReadInt32(10528), New EpcTag2.ValueFormatter(AddressOf FormatSerial))
		End Get
		Set(value As String)
			SetField(StringResources.ReadString(2690), EmbeddedData.ReadInt32(10532), EmbeddedData.ReadInt32(10536), New EpcTag2.ValueParser(AddressOf ParseSerial), value)
		End Set
	End Property

	''' <summary>
	''' These derived properties each pass the current Partition22 to the matching shared function,
	''' so they change whenever the partition is set.
	''' </summary>
	Public ReadOnly Property CompanyPrefixLimit As ULong
		Get
			Return CompanyPrefixLimitFor(Partition22)
		End Get
	End Property

	Public ReadOnly Property CompanyPrefixBitCount As Integer
		Get
			Return CompanyPrefixBitCountFor(Partition22)
		End Get
	End Property

	Public ReadOnly Property CompanyPrefixDigits As Integer
		Get
			Return CompanyPrefixDigitsFor(Partition22)
		End Get
	End Property

	Public ReadOnly Property SerialLimit As ULong
		Get
			Return SerialLimitFor(Partition22)
		End Get
	End Property

	Public ReadOnly Property SerialBitCount As Integer
		Get
			Return SerialBitCountFor(Partition22)
		End Get
	End Property

	Public ReadOnly Property SerialDigitCount As Integer
		Get
			Return SerialDigitCountFor(Partition22)
		End Get
	End Property

	Public Overrides Function GetBody() As String
		Return Filter9.ToString & StringResources.ReadString(2903) & GetTagPattern()
	End Function

	Public Overrides Function GetTagPattern() As String
		Dim prefixDigits As Integer = CompanyPrefixDigits
		' The document digit count is a fixed total minus the prefix digit count, so the two
		' counts always add up to that total.
		Dim documentDigits As Integer = EmbeddedData.ReadInt32(10540) - CompanyPrefixDigits
		' Each number is formatted with a format string built from a resource prefix and its digit
		' count, so its width follows the partition.
		Dim result As String = CompanyPrefix.ToString(StringResources.ReadString(26633) & prefixDigits.ToString()) & StringResources.ReadString(2903)
		' When the partition leaves no document digits, only the separator is written, giving an
		' empty segment that Parse accepts.
		If documentDigits > EmbeddedData.ReadInt32(10544) Then
			result &= SerialNumber.ToString(StringResources.ReadString(26633) & documentDigits.ToString())
		End If
		result &= StringResources.ReadString(2903) & SerialText
		Return result
	End Function

#Region "CompareTo() & Equals"

	''' <summary>
	''' Any object that is not an EpcTag2 becomes Nothing through TryCast and is compared as such.
	''' </summary>
	Public Function CompareTo13(ByVal obj As Object) As Integer
		Return Compare(Me, TryCast(obj, EpcTag2))
	End Function

	Public Overloads Function CompareTo(ByVal other As GdtiTag) As Integer Implements System.IComparable(Of GdtiTag).CompareTo
		Return Compare(Me, other)
	End Function

	Public Overloads Function Equals(ByVal other As GdtiTag) As Boolean Implements System.IEquatable(Of GdtiTag).Equals
		' Equal means Compare returns the fixed value read from embedded data.
		Return Compare(Me, other) = EmbeddedData.ReadInt32(10548)
	End Function

	''' <summary>
	''' All comparison paths end here and defer to BitVector3.Compare.
	''' </summary>
	Public Overloads Shared Function Compare(ByVal first As EpcTag2, ByVal second As EpcTag2) As Integer
		Return BitVector3.Compare(first, second)
	End Function

#End Region

	Public Shared Shadows Function Parse(ByVal uri As String) As EpcTag
		' The pattern comes from a resource; on a mismatch the whole input URI is reported in
		' NamedResolverException.
		If Regex.Match(uri, StringResources.ReadString(26636)).Success Then
			Dim lstrInput As String = uri
			Dim lulngCompanyPrefix As ULong
			Dim larrParts() As String
			Dim lulngSerial As ULong
			Dim lbytHeader As Byte
			Dim lbytPartition As Byte
			Dim lstrDocumentType As String
			Dim larrSegments() As String
			Dim lchrDelimiter(EmbeddedData.ReadInt32(10552) - 1) As Char
			lchrDelimiter(EmbeddedData.ReadInt32(10556)) = ChrW(EmbeddedData.ReadInt32(10560))
			' Splits twice: first on one delimiter to take out the body segment, then on a second
			' delimiter to separate its parts.
			larrSegments = lstrInput.Split(lchrDelimiter)
			Dim lstrBinary As String = larrSegments(EmbeddedData.ReadInt32(10564))
			lchrDelimiter = New Char(EmbeddedData.ReadInt32(10568) - 1) {}
			lchrDelimiter(EmbeddedData.ReadInt32(10572)) = ChrW(EmbeddedData.ReadInt32(10576))
			larrParts = lstrBinary.Split(lchrDelimiter)
			lbytHeader = CByte(larrParts(EmbeddedData.ReadInt32(10580)))
			' Partition comes from the length of the company prefix text, not from its value, so
			' leading zeros count.
			lbytPartition = PartitionFromLength(larrParts(EmbeddedData.ReadInt32(10584)).Length)
			lulngCompanyPrefix = CULng(larrParts(EmbeddedData.ReadInt32(10588)))
			' An empty document segment, which GetTagPattern writes when the partition leaves no
			' document digits, gets a fixed value, since CULng of an empty string would throw.
			If larrParts(EmbeddedData.ReadInt32(10592)) = "" Then
				lulngSerial = CULng(EmbeddedData.ReadInt32(10604))
			Else
				lulngSerial = CULng(larrParts(EmbeddedData.ReadInt32(10608)))
			End If
			lstrDocumentType = larrParts(EmbeddedData.ReadInt32(10612))
			' The last part becomes SerialText and goes through ParseSerial, so invalid serial
			' text fails there.
			Return New GdtiTag(lbytHeader, lbytPartition, lulngCompanyPrefix, lulngSerial, lstrDocumentType)
		Else
			Throw New NamedResolverException(StringResources.ReadString(26302), uri)
		End If
	End Function

	Public Shared Function CompanyPrefixLimitFor(ByVal partition As Integer) As ULong
		' Math.Pow works in Double, and the result is converted with CULng after subtracting a
		' constant from the power for the partition's digit count.
		Return CULng(Math.Pow(EmbeddedData.ReadDouble(10616), CompanyPrefixDigitsFor(partition))) - CULng(EmbeddedData.ReadInt32(10624))
	End Function

	Public Shared Function CompanyPrefixBitCountFor(ByVal partition As Integer) As Integer
		ValidatePartition(partition)
		Return PrefixBitCounts(partition)
	End Function

	Public Shared Function CompanyPrefixDigitsFor(ByVal partition As Integer) As Integer
		ValidatePartition(partition)
		Return PrefixDigitCounts(partition)
	End Function

	Public Shared Function SerialLimitFor(ByVal partition As Integer) As ULong
		Return CULng(Math.Pow(EmbeddedData.ReadDouble(10628), SerialDigitCountFor(partition))) - CULng(EmbeddedData.ReadInt32(10636))
	End Function

	Public Shared Function SerialBitCountFor(ByVal partition As Integer) As Integer
		ValidatePartition(partition)
		' Serial bits are a fixed total minus the prefix bits, so for every valid partition the
		' two widths add up to the same number.
		Return EmbeddedData.ReadInt32(10640) - PrefixBitCounts(partition)
	End Function

	Public Shared Function SerialDigitCountFor(ByVal partition As Integer) As Integer
		ValidatePartition(partition)
		' Same pattern on the digit side, and it matches the subtraction used in GetTagPattern.
		Return EmbeddedData.ReadInt32(10644) - PrefixDigitCounts(partition)
	End Function

	Public Shared Function IsValidSerialText(ByVal text As String) As Boolean
		Return Regex.IsMatch(text, StringResources.ReadString(26986))
	End Function

	Public Shared Function ParseSerial(ByVal text As String) As ULong
		' The text is trimmed, then checked against the regex before conversion, so whitespace
		' around it is accepted while other invalid input raises DetailedResolverException naming
		' the field.
		text = text.Trim()
		If Not IsValidSerialText(text) Then
			Throw New DetailedResolverException(StringResources.ReadString(26302), StringResources.ReadString(2690), text)
		Else
			Dim lulngSerial As ULong
			' A resource string is placed before the digits ahead of conversion; FormatSerial
			' looks for the same string and removes it.
			lulngSerial = CULng(StringResources.ReadString(22855) & text)
			Return lulngSerial
		End If
	End Function

	Public Shared Function FormatSerial(ByVal value As ULong) As String
		Dim lstrValue As String
		Dim lstrSerial As String
		lstrValue = value.ToString()
		' The number's decimal text must begin with the same resource string that ParseSerial
		' adds. Otherwise the value is reported instead of being formatted.
		If String.IsNullOrEmpty(lstrValue) OrElse Not lstrValue.StartsWith(StringResources.ReadString(22855)) Then
			Throw New DetailedResolverException(StringResources.ReadString(26302), StringResources.ReadString(27009), value)
		Else
			' A fixed number of leading characters is removed, and the rest must still pass
			' IsValidSerialText.
			lstrSerial = lstrValue.Substring(EmbeddedData.ReadInt32(10648))
			If Not IsValidSerialText(lstrSerial) Then
				Throw New DetailedResolverException(StringResources.ReadString(26302), StringResources.ReadString(2690), lstrSerial)
			Else
				Return lstrSerial
			End If
		End If
	End Function

	Protected Overrides ReadOnly Property SchemeName As String
		Get
			' The same resource is the first argument of every exception raised in this class.
			Return StringResources.ReadString(26302)
		End Get
	End Property

	Protected Overrides ReadOnly Property TagUriBody As String
		Get
			Return StringResources.ReadString(26156)
		End Get
	End Property

	Protected Overrides ReadOnly Property IdUriBody As String
		Get
			Return StringResources.ReadString(27054)
		End Get
	End Property

	Protected Shared Function PartitionFromLength(ByVal digitCount As Integer) As Byte
		' Subtracts the digit count from a fixed value, so a longer prefix gives a lower
		' partition. A count above that value makes the result negative, and CByte throws an
		' OverflowException.
		Return CByte(EmbeddedData.ReadInt32(10652) - digitCount)
	End Function

	Protected Shared Sub ValidatePartition(ByVal partition As Integer)
		' Or evaluates both comparisons; a partition outside either bound throws
		' OffsetResolverException carrying the value and both limits.
		If partition < EmbeddedData.ReadInt32(10656) Or EmbeddedData.ReadInt32(10660) < partition Then
			Throw New OffsetResolverException(StringResources.ReadString(26302), StringResources.ReadString(26546), partition, CByte(EmbeddedData.ReadInt32(10664)), CByte(EmbeddedData.ReadInt32(10668)))
		End If
	End Sub

	''' <summary>
	''' The eight named filter values, matching the single-digit [0-7] FilterPattern and the
	''' MinFilter to MaxFilter range.
	''' </summary>
	Friend Enum FilterValue As Byte
		Value0 = 0
		Value1 = 1
		Value2 = 2
		Value3 = 3
		Value4 = 4
		Value5 = 5
		Value6 = 6
		Value7 = 7
	End Enum

End Class
