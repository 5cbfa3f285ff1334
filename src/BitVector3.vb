Option Strict On
Imports System.Text.RegularExpressions

''' <summary>
''' Bit vector made of a 16 bit header word and a list of data words.
''' </summary>
<CLSCompliant(False)> _
<DebuggerDisplay("{ToString(),nq}")> _
Friend Class BitVector3
Implements IComparable, IComparable(Of BitVector3), IEquatable(Of BitVector3)

#Region " Constants "

	Public Const WordBitCount As Integer = 16
	''' <summary>
	''' Five bits hold values 0 to 31, which matches MaxLengthValue.
	''' </summary>
	Public Const LengthFieldBits As Integer = 5
	Public Const MinLength As Integer = 0
	Public Const MaxLengthValue As Integer = 31
	Public Const MinWordValue As Integer = 0
	''' <summary>
	''' 31 words times 16 bits gives 496 bits.
	''' </summary>
	Public Const MaxBitCount As Integer = 496

	Public Const BinaryPattern As String = "^[01]{1,496}$"
	''' <summary>
	''' The four digits before the dot are one 16-bit header word.
	''' </summary>
	Public Const HexDotPattern As String = "^[0-9A-Fa-f]{4}\.[0-9A-Fa-f]{1,124}$"
	''' <summary>
	''' 124 hex digits times 4 bits gives 496 bits, the same limit as the binary pattern.
	''' </summary>
	Public Const HexPattern As String = "^[0-9A-Fa-f]{1,124}$"

	Public Const DefaultValue As String = "3000"

#End Region ' Constants

#Region " Member Declarations "

	Protected HeaderWord As UShort
	Protected Words() As UShort

#End Region ' Member Declarations

#Region " Construction "

	''' <summary>
	''' ctor building the header from a length, a sign flag and a parity.
	''' </summary>
	''' <param name="aLength">Number of data words.</param>
	''' <param name="aIsSigned">Sign flag of the header.</param>
	''' <param name="aParity">Low byte of the header.</param>
	''' <param name="aWords">Data words.</param>
	Private Sub New(ByVal aLength As Integer, ByVal aIsSigned As Boolean, Optional ByVal aParity As Byte = 0, Optional ByVal aWords() As UShort = Nothing)
		Dim nHeader As UShort
		' The length is checked before the header is built, so an out-of-range length never
		' reaches BuildPcWord.
		If aLength < EmbeddedData.ReadInt32(9912) Or EmbeddedData.ReadInt32(9916) < aLength Then
			Dim nFmt As String = StringResources.ReadString(23798)
			Dim nMsg As String = String.Format(nFmt, StringResources.ReadString(25118), aLength, EmbeddedData.ReadInt32(9936), EmbeddedData.ReadInt32(9944))
			Throw New ArgumentOutOfRangeException(StringResources.ReadString(25118), nMsg)
		End If
		nHeader = TagBits.BuildPcWord(aLength, aIsSigned, aParity)
		Initialize(nHeader, aWords)
	End Sub

	''' <summary>
	''' ctor using explicit property values.
	''' </summary>
	''' <param name="aHeader">Header word.</param>
	''' <param name="aWords">Data words.</param>
	Public Sub New(ByVal aHeader As UShort, ByVal aWords() As UShort)
		Initialize(aHeader, aWords)
	End Sub

	''' <summary>
	''' Sets properties from existing class.
	''' </summary>
	''' <param name="aSource">Existing instance.</param>
	Public Sub New(ByVal aSource As BitVector3)
		Initialize(aSource.HeaderWord, aSource.Words)
	End Sub

	''' <summary>
	''' Default ctor, set to all zeros.
	''' </summary>
	Protected Sub New()
		Dim nHeader As UShort = TagBits.BuildPcWord(0, False, 0)
		' Initialize requires the header length to equal the word count, so the empty array must
		' go with a header built for length 0.
		Initialize(nHeader, New UShort() {})
	End Sub

#End Region ' Construction

#Region " Public Properties "

	''' <summary>
	''' Returns the header word.
	''' </summary>
	Public ReadOnly Property Header() As UShort
		Get
			Return HeaderWord
		End Get
	End Property

	''' <summary>
	''' Returns the length stored in the header.
	''' </summary>
	Public ReadOnly Property Length() As Integer
		Get
			Return TagBits.GetPcLength(HeaderWord)
		End Get
	End Property

	Public ReadOnly Property IsNegative() As Boolean
		Get
			Return TagBits.IsFlagOneSet(HeaderWord)
		End Get
	End Property

	Public ReadOnly Property IsSpecial() As Boolean
		Get
			Return TagBits.IsFlagTwoSet(HeaderWord)
		End Get
	End Property

	Public ReadOnly Property IsSigned() As Boolean
		Get
			Return TagBits.IsValidPcWord(HeaderWord)
		End Get
	End Property

	Public ReadOnly Property IsSignBitSet() As Boolean
		Get
			Return If(IsSigned, 1, 0) = EmbeddedData.ReadInt32(9776)
		End Get
	End Property

	Public ReadOnly Property IsSignedValue() As Boolean
		Get
			Return IsSigned
		End Get
	End Property

	''' <summary>
	''' Returns the low byte of the header.
	''' </summary>
	Public ReadOnly Property Parity() As Byte
		Get
			Return TagBits.GetLowByte(HeaderWord)
		End Get
	End Property

	''' <summary>
	''' Indexer for the data words.
	''' </summary>
	Default Public ReadOnly Property Word(ByVal index As Integer) As UShort
		Get
			' An index outside 0 to Length - 1 throws IndexOutOfRangeException.
			Return Words(index)
		End Get
	End Property

#End Region ' Public Properties

#Region " Public Methods "

	''' <summary>
	''' Returns the data words as bytes.
	''' </summary>
	''' <returns>Array of bytes.</returns>
	Public Function ToByteArray() As Byte()
		Dim nEx As New EndianWriter
		nEx.WriteUInt16Array(CopyWords())
		Return nEx.Data
	End Function

	''' <summary>
	''' Returns a copy of the data words.
	''' </summary>
	''' <returns>Array of words.</returns>
	Public Function CopyWords() As UShort()
		Return ArrayOps.DuplicateArray(Of UShort)(Words)
	End Function

	''' <summary>
	''' Returns header and data words as bytes.
	''' </summary>
	''' <returns>Array of bytes.</returns>
	Public Function ToPackedBytes() As Byte()
		Dim nEx As New EndianWriter
		' The header is written before the data words, so readers of these bytes must expect it
		' first.
		nEx.Write(HeaderWord)
		nEx.WriteUInt16Array(Words)
		Return nEx.Data
	End Function

	''' <summary>
	''' Returns header and data words as one array.
	''' </summary>
	''' <returns>Array of words.</returns>
	Public Function GetWordsWithHeader() As UShort()
		Dim nSeed(0) As UShort
		nSeed(0) = HeaderWord
		' The header becomes element 0, so the result holds Length + 1 words.
		Return ArrayOps.Concat(Of UShort)(nSeed, Words)
	End Function

	''' <summary>
	''' Formats the data words into a bit string.
	''' </summary>
	''' <returns>Bit string.</returns>
	Public Overridable Function ToBitString() As String
		Dim nSn As New BitVector(Words)
		Return nSn.ToBinaryString()
	End Function

	''' <summary>
	''' Formats the data words into a hexadecimal string.
	''' </summary>
	''' <returns>Hex string.</returns>
	Public Overridable Function ToHexString() As String
		Dim nSn As New BitVector(Words)
		Return nSn.ToWordString()
	End Function

	''' <summary>
	''' Formats the header followed by the data words.
	''' </summary>
	Public Overridable Function ToDisplayString() As String
		Dim nHeader As UShort = Header
		Return nHeader.ToString(StringResources.ReadString(2234)) & StringResources.ReadString(2903) & ToHexString()
	End Function

	''' <summary>
	''' IComparable
	''' </summary>
	Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
		' TryCast gives Nothing for an object of another type, so such an object is compared as if
		' it were null.
		Return Compare(Me, TryCast(obj, BitVector3))
	End Function

	''' <summary>
	''' IComparable(Of BitVector3)
	''' </summary>
	Public Function CompareTo(ByVal other As BitVector3) As Integer Implements IComparable(Of BitVector3).CompareTo
		Return Compare(Me, other)
	End Function

	''' <summary>
	''' IEquatable(Of BitVector3)
	''' </summary>
	Public Overloads Function Equals(ByVal other As BitVector3) As Boolean Implements IEquatable(Of BitVector3).Equals
		Return Compare(Me, other) = 0
	End Function

	''' <summary>
	''' Static comparison method.
	''' </summary>
	Public Shared Function Compare(ByVal left As BitVector3, ByVal right As BitVector3) As Integer
		' This also covers both sides being Nothing, so the checks below never see two nulls.
		If left Is right Then
			' Same reference.
			Return 0
		End If
		If right Is Nothing Then
			Return EmbeddedData.ReadInt32(9796)
		End If
		If left Is Nothing Then
			Return EmbeddedData.ReadInt32(9800)
		End If
		Dim nHeader As UShort = left.Header
		' Headers are compared first, and the words decide the order only when the headers are
		' equal.
		Dim nCmp As Integer = nHeader.CompareTo(right.Header)
		If nCmp = 0 Then
			Return ArrayOps.CompareArrays(Of UShort)(left.Words, right.Words)
		Else
			Return nCmp
		End If
	End Function

	''' <summary>
	''' Formats header and data words.
	''' </summary>
	Public Overrides Function ToString() As String
		Dim nSn As String = ArrayOps.JoinFormatted(Of UShort)(Words, StringResources.ReadString(2234), _
			StringResources.ReadString(1587))
		' The header is shown as four uppercase hex digits. For example, 12288 is shown as
		' "0x3000".
		Return String.Format("[0x{0:X4}:{1}]", HeaderWord, nSn)
	End Function

#End Region ' Public Methods

#Region " Shared Methods "

	''' <summary>
	''' Constructs from a bit string.
	''' </summary>
	''' <param name="aValue">String containing data.</param>
	''' <returns>Instantiated value.</returns>
	Public Shared Function ParseBits(ByVal aValue As String) As BitVector3
		If Regex.IsMatch(aValue, StringResources.ReadString(24690)) Then
			Dim nHv As BitVector = BitVector.ParseBinary(aValue)
			' The header is built from the parsed word count, so it always passes Initialize's
			' length check.
			Dim nHeader As UShort = TagBits.BuildPcWord(nHv.WordCount, EmbeddedData.ReadInt32(9820) <> 0, CByte(EmbeddedData.ReadInt32(9824)))
			Return New BitVector3(nHeader, nHv.GetWords())
		Else
			Throw New ArgumentException(StringResources.ReadString(24717))
		End If
	End Function

	''' <summary>
	''' Attempts to create a value from a bit string.
	''' </summary>
	''' <param name="aValue">String containing data.</param>
	''' <param name="aResult">Returned instance.</param>
	''' <returns>success/failure</returns>
	Public Shared Function TryParseBits(ByVal aValue As String, ByRef aResult As BitVector3) _
		As Boolean

		' Any failure, including a null input or an out-of-range length, is turned into False with
		' a Nothing result.
		Try
			aResult = ParseBits(aValue)
			Return True
		Catch
			aResult = Nothing
			Return False
		End Try
	End Function

	''' <summary>
	''' Constructs from a hex string or a delimited header and hex string.
	''' </summary>
	''' <param name="aValue">String to parse.</param>
	''' <returns>Instantiated value.</returns>
	Public Shared Function Parse(ByVal aValue As String) As BitVector3
		' Plain hex is tried before the delimited header form. Any input matching neither pattern
		' raises ArgumentException.
		If Regex.IsMatch(aValue, StringResources.ReadString(24760)) Then
			Dim nHv As BitVector = BitVector.ParseHex(aValue)
			Dim nWords() As UShort
			' The header is derived from the parsed word count so that Initialize's length check
			' holds.
			Dim nHeader As UShort = TagBits.BuildPcWord(nHv.WordCount, EmbeddedData.ReadInt32(9836) <> 0, CByte(EmbeddedData.ReadInt32(9840)))
			nWords = nHv.GetWords()
			Return New BitVector3(nHeader, nWords)
		ElseIf Regex.IsMatch(aValue, StringResources.ReadString(24801)) Then
			Dim nValInput As String = aValue
			' The header text before the delimiter is kept as given, so its length field must
			' match the number of words parsed after it, or Initialize throws. Convert.ToUInt16
			' throws when that text is not hex or is above FFFF.
			Dim nCsv() As String = nValInput.Split(New Char() {ChrW(EmbeddedData.ReadInt32(9852))})
			Dim nFirstWord As UShort = Convert.ToUInt16(nCsv(0), 16)
			Dim nHv As BitVector = BitVector.ParseHex(nCsv(1))
			Return New BitVector3(nFirstWord, nHv.GetWords())
		Else
			Throw New ArgumentException(StringResources.ReadString(24874))
		End If
	End Function

	''' <summary>
	''' Attempts to parse a hex string or a delimited header and hex string.
	''' </summary>
	''' <param name="aValue">String to parse.</param>
	''' <param name="aResult">Parsed entity.</param>
	''' <returns>success/failure</returns>
	Public Shared Function TryParse(ByVal aValue As String, ByRef aResult As BitVector3) _
		As Boolean

		' Every exception from Parse is caught here, so callers get False and Nothing rather than
		' a throw.
		Try
			aResult = Parse(aValue)
			Return True
		Catch
			aResult = Nothing
			Return False
		End Try
	End Function

#End Region ' Shared Methods

#Region " Helper Methods "

	''' <summary>
	''' Initializes member variables.
	''' </summary>
	''' <param name="aHeader">Header word.</param>
	''' <param name="aWords">Data words.</param>
	Protected Sub Initialize(ByVal aHeader As UShort, ByVal aWords() As UShort)
		' The header's length field must equal the word count before the range check runs. A
		' header whose length disagrees with the array is rejected here even when the count itself
		' is in range.
		If TagBits.GetPcLength(aHeader) <> aWords.Length Then
			Throw New ArgumentException(StringResources.ReadString(24911))
		End If
		If aWords.Length < EmbeddedData.ReadInt32(9876) _
		Or aWords.Length > EmbeddedData.ReadInt32(9880) Then
			Dim nFmt As String = StringResources.ReadString(23798)
			Dim nMsg As String = String.Format(nFmt, StringResources.ReadString(25089), aWords.Length, EmbeddedData.ReadInt32(9900), EmbeddedData.ReadInt32(9908))
			Throw New ArgumentOutOfRangeException(StringResources.ReadString(6680), nMsg)
		End If
		' Fields are assigned only after both checks pass, so a failed check leaves no partly set
		' instance.
		HeaderWord = aHeader
		Words = ArrayOps.DuplicateArray(Of UShort)(aWords)
	End Sub

#End Region ' Helper Methods

End Class
