''' <summary>
''' Defines two tag classes for a header word plus data words that expose no body or pattern text,
''' and a registry that picks a tag class for raw words. InvalidTag can carry an exception, and
''' ErrorMessage reports its text. NonEpcTag builds its header word from a length, parity and flag
''' through TagBits.BuildPcWord. Both classes leave ordering and equality to BitVector3.Compare.
''' TagRegistry keeps a shared list of LookupBase handlers, checks the header, asks each handler in
''' registration order, and falls back to a plain NonEpcTag when none accepts the data.
''' </summary>
<CLSCompliant(False)> Friend NotInheritable Class InvalidTag
	Inherits EpcTag
	Implements IComparable(Of InvalidTag), IEquatable(Of InvalidTag)

	Public Const TagLabel As String = "Invalid"

	''' <summary>
	''' Set only by the four-argument constructor; the shorter overloads chain with Nothing, so
	''' ErrorMessage returns Nothing for tags built through them.
	''' </summary>
	Private m_Error As Exception = Nothing

	Public Sub New(ByVal partition As Integer, ByVal filter As Byte)
		MyBase.New(partition, filter)
	End Sub

	Protected Friend Sub New(ByVal header As UInt16, ByVal words As UInt16())
		Me.New(header, words, Nothing)
	End Sub

	Protected Friend Sub New(ByVal header As UInt16, ByVal words As UInt16(), ByVal e As Exception)
		' Derives the partition from the header's length field (TagBits.GetPcLength) multiplied by
		' a stored factor, then chains to the overload that takes an explicit partition.
		Me.New(TagBits.GetPcLength(header) * EmbeddedData.ReadInt32(13416), header, words, e)
	End Sub

	Protected Friend Sub New(ByVal partition As Integer, ByVal header As UInt16, ByVal words As UInt16())
		Me.New(partition, header, words, Nothing)
	End Sub

	Protected Friend Sub New(ByVal partition As Integer, ByVal header As UInt16, ByVal words As UInt16(), ByVal e As Exception)
		' The parts are stored before the error so the tag is fully populated even when e is
		' Nothing.
		SetParts(partition, header, words)
		m_Error = e
	End Sub

	Public ReadOnly Property ErrorMessage() As String
		Get
			If m_Error IsNot Nothing Then
				Return m_Error.Message
			End If
			Return Nothing
		End Get
	End Property

	Public Overrides Function GetBody() As String
		Return Nothing
	End Function

	Public Overrides Function GetTagPattern() As String
		Return Nothing
	End Function

	Public Function CompareTo3(ByVal obj As Object) As Integer
		' TryCast yields Nothing for any obj that is not an EpcTag2, and that case is left to
		' BitVector3.Compare.
		Return Compare(Me, TryCast(obj, EpcTag2))
	End Function

	Public Function CompareTo(ByVal other As InvalidTag) As Integer Implements IComparable(Of InvalidTag).CompareTo
		Return Compare(Me, other)
	End Function

	Public Overloads Function Equals(ByVal other As InvalidTag) As Boolean Implements IEquatable(Of InvalidTag).Equals
		' Equality reuses the same comparison as ordering and tests its result against a stored
		' value, so Equals and CompareTo cannot disagree about which tags match.
		Return Compare(Me, other) = EmbeddedData.ReadInt32(13412)
	End Function

	Public Overloads Shared Function Compare(ByVal left As EpcTag2, ByVal right As EpcTag2) As Integer
		Return BitVector3.Compare(left, right)
	End Function

	Protected Overrides ReadOnly Property SchemeName() As String
		Get
			Return StringResources.ReadString(30070)
		End Get
	End Property

	Protected Overrides ReadOnly Property TagUriBody() As String
		Get
			Return Nothing
		End Get
	End Property

	Protected Overrides ReadOnly Property IdUriBody() As String
		Get
			Return Nothing
		End Get
	End Property

End Class

<CLSCompliant(False)> Friend Class NonEpcTag
  Inherits EpcTag2
  Implements IComparable(Of UndefinedEpc), IEquatable(Of UndefinedEpc)

  Public Const TagLabel As String = "Non-EPC"

  Public Sub New(ByVal bits As BitVector3)
    ' Takes both the header and the words from the given bit vector, so the new tag mirrors its
    ' layout.
    MyBase.New(bits.Header, bits.CopyWords())
  End Sub

  Public Sub New(ByVal header As UInt16, ByVal words As UInt16())
    MyBase.New(header, words)
  End Sub

  Public Sub New(ByVal partition As Integer, ByVal header As UInt16, ByVal words As UInt16())
    MyBase.New(partition, header, words)
  End Sub

  Public Sub New(ByVal length As Integer, ByVal parity As Byte, ByVal words As UInt16())
    ' isSigned is a stored value tested against zero, and BuildPcWord uses parity only when that
    ' flag is True; the words pass through unchanged.
    MyBase.New(TagBits.BuildPcWord(length, EmbeddedData.ReadInt32(13580) <> 0, parity), words)
  End Sub

  Public Sub New(ByVal parity As Byte, ByVal words As UInt16())
    ' The length field is taken from words.Length, so the header always agrees with the array;
    ' four words give a length of 4.
    MyBase.New(TagBits.BuildPcWord(words.Length, EmbeddedData.ReadInt32(13584) <> 0, parity), words)
  End Sub

  Public Sub New(ByVal length As Integer, ByVal parity As Byte)
    ' Words come from CreateWordArray(length), keeping the header length and the array size in
    ' step.
    MyBase.New(TagBits.BuildPcWord(length, EmbeddedData.ReadInt32(13588) <> 0, parity), EpcTag2.CreateWordArray(length))
  End Sub

  ''' <summary>
  ''' Leaves the tag unset so that derived classes can fill it through Initialize2.
  ''' </summary>
  Protected Sub New()
  End Sub

  Public Overrides ReadOnly Property UriPrefix() As String
    Get
      Return Nothing
    End Get
  End Property

  Public Overrides Function GetBody() As String
    Return Nothing
  End Function

  Public Overrides Function GetTagPattern() As String
    Return Nothing
  End Function

  Public Function CompareTo2(ByVal obj As Object) As Integer
    Return Compare(Me, TryCast(obj, EpcTag))
  End Function

  Public Function CompareTo(ByVal other As UndefinedEpc) As Integer Implements IComparable(Of UndefinedEpc).CompareTo
    Return Compare(Me, other)
  End Function

  Public Overloads Function Equals(ByVal other As UndefinedEpc) As Boolean Implements IEquatable(Of UndefinedEpc).Equals
    Return Compare(Me, other) = EmbeddedData.ReadInt32(13576)
  End Function

  Public Overloads Shared Function Compare(ByVal left As EpcTag2, ByVal right As EpcTag2) As Integer
    Return BitVector3.Compare(left, right)
  End Function

  Protected Sub Initialize2(ByVal partition As Integer, ByVal header As UInt16, ByVal words As UInt16())
    ' The header is checked before Initialize runs, so a rejected header leaves no partial state;
    ' the exception message formats the header value.
    If Not TagBits.IsValidPcWord(header) Then
      Dim message As String = String.Format(StringResources.ReadString(30085), header)
      Throw New ArgumentException(message, StringResources.ReadString(5233))
    End If
    Initialize(partition, header, words)
  End Sub

  Protected Overrides ReadOnly Property SchemeName() As String
    Get
      Return StringResources.ReadString(30188)
    End Get
  End Property

End Class

Friend NotInheritable Class TagRegistry

  ''' <summary>
  ''' Shared process-wide; list order is lookup order, so CreateTag and TryGetTag use the first
  ''' handler that accepts.
  ''' </summary>
  Protected Shared Handlers As List(Of LookupBase) = New List(Of LookupBase)

  Public Shared Sub Register(ByVal handler As LookupBase)
    ' Contains keeps duplicates out, so a handler is consulted once per lookup and a single
    ' Unregister removes it.
    If Not Handlers.Contains(handler) Then
      Handlers.Add(handler)
    End If
  End Sub

  Public Shared Sub Unregister(ByVal handler As LookupBase)
    ' List.Remove returns False for an unknown handler without throwing.
    Handlers.Remove(handler)
  End Sub

  Public Shared Function CreateTag(ByVal header As UInt16, ByVal words As UInt16()) As NonEpcTag
    ' Passes a stored partition value; if it is below the threshold tested in the next overload,
    ' the partition is derived from the header.
    Return CreateTag(EmbeddedData.ReadInt32(13592), header, words)
  End Function

  Public Shared Function CreateTag(ByVal partition As Integer, ByVal header As UInt16, ByVal words As UInt16()) As NonEpcTag
    ' A partition below the stored threshold is replaced by the header length times a stored
    ' factor, so callers can ask for automatic derivation.
    If partition < EmbeddedData.ReadInt32(13596) Then
      partition = TagBits.GetPcLength(header) * EmbeddedData.ReadInt32(13600)
    End If
    ' Validation happens before any handler is asked, so handlers only ever receive headers that
    ' pass TagBits.IsValidPcWord.
    If Not TagBits.IsValidPcWord(header) Then
      Throw New ArgumentException(StringResources.ReadString(30203))
    End If

    Dim tag As NonEpcTag = Nothing
    For Each handler As LookupBase In Handlers
      ' The first handler that reports success supplies the returned tag; later handlers are not
      ' asked.
      If handler.TryFetch(partition, header, words, tag) Then
        Return tag
      End If
    Next
    ' When no handler claims the data, the result is a plain NonEpcTag built from the same
    ' partition, header and words.
    Return New NonEpcTag(partition, header, words)
  End Function

  Public Shared Function TryGetTag(ByVal name As String, ByRef tag As NonEpcTag) As Boolean
    For Each handler As LookupBase In Handlers
      If handler.TryFetchByName(name, tag) Then
        ' The result on a name match and the result when no handler matches are both stored
        ' values, not literals; tag is whatever the matching handler's TryFetchByName set.
        Return EmbeddedData.ReadInt32(13604) <> 0
      End If
    Next
    Return EmbeddedData.ReadInt32(13608) <> 0
  End Function

End Class
