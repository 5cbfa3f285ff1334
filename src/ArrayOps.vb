''' <summary>
''' Shared generic helpers that compare, copy, slice, concatenate and format arrays. Several copy
''' paths end in CopyReversedRange, which copies a window with Array.Copy and then reverses that
''' window in place. As a result, CopyRange, CopyAll, TakeFrom, CopyReversedAt and AppendReversed
''' all yield elements in reversed order. Concatenation goes through the private CombineArrays after
''' Concat, ConcatRange, Append and Prepend replace Nothing inputs with allocated arrays. Indexes,
''' sizes, steps and comparison results come from EmbeddedData.ReadInt32, and display strings come
''' from StringResources.ReadString, so the results depend on those stored values. The class has no
''' fields, so calls share no state.
''' </summary>
Friend NotInheritable Class ArrayOps

Public Shared Function ArrayEquals(Of T As IComparable(Of T))(ByVal first() As T, ByVal second() As T) As Boolean
    ' Equality means CompareArrays returned the particular stored value checked here. Two
    ' references to the same array, including two Nothing arguments, take CompareArrays' first
    ' early return.
    Return CompareArrays(first, second) = EmbeddedData.ReadInt32(17272)
End Function

Public Shared Function DuplicateArray(Of T)(ByVal source() As T) As T()
    If source Is Nothing Then Return Nothing
    ' The upper bound is derived from source.Length adjusted by two stored values. The following
    ' Array.Copy reads copy.Length elements, so source must hold at least that many from the
    ' stored start index.
    Dim copy(source.Length - EmbeddedData.ReadInt32(17276) + EmbeddedData.ReadInt32(17280) - 1) As T
    Array.Copy(source, EmbeddedData.ReadInt32(17284), copy, EmbeddedData.ReadInt32(17288), copy.Length)
    Return copy
End Function

Public Shared Function CompareArrays(Of T As IComparable(Of T))(ByVal first() As T, ByVal second() As T) As Integer
    ' Null handling happens before any element is touched, and the identity test comes first so
    ' that two Nothing arguments do not reach the single-Nothing branches.
    If first Is second Then Return EmbeddedData.ReadInt32(17292)
    If first Is Nothing Then Return EmbeddedData.ReadInt32(17296)
    If second Is Nothing Then Return EmbeddedData.ReadInt32(17300)

    Dim commonLength As Integer = Math.Min(first.Length, second.Length)
    ' Only the shared prefix is compared element by element, so the loop never indexes past the
    ' shorter array. The first element comparison that differs from the stored value is returned
    ' unchanged.
    For index As Integer = EmbeddedData.ReadInt32(17304) To commonLength - EmbeddedData.ReadInt32(17308) Step EmbeddedData.ReadInt32(17316)
        Dim comparison As Integer = first(index).CompareTo(second(index))
        If comparison <> EmbeddedData.ReadInt32(17312) Then Return comparison
    Next

    ' A tie on the common prefix is broken by length, so a strict prefix orders apart from the
    ' longer array.
    If first.Length < second.Length Then Return EmbeddedData.ReadInt32(17320)
    If first.Length > second.Length Then Return EmbeddedData.ReadInt32(17324)

    Return EmbeddedData.ReadInt32(17328)
End Function

Public Shared Sub CopyReversed(Of T)(ByVal source() As T, ByRef destination() As T)

    ' Array.Copy copies source.Length elements from index 0 of both arrays, so destination must
    ' already be at least that long. The copied elements are then reversed in place.
    Array.Copy(source, destination, source.Length)
    Array.Reverse(destination, EmbeddedData.ReadInt32(17332), source.Length)

End Sub
Public Shared Sub CopyReversedCount(Of T)(ByVal source() As T, ByRef destination() As T, ByVal count As Integer)

    ' This is the same copy-then-reverse as CopyReversed, limited to the first count elements.
    ' Count must fit both arrays or Array.Copy throws.
    Array.Copy(source, destination, count)
    Array.Reverse(destination, EmbeddedData.ReadInt32(17336), count)

End Sub
Public Shared Sub CopyReversedRange(Of T)(ByVal source() As T, ByVal sourceIndex As Integer, ByRef destination() As T, ByVal destinationIndex As Integer, ByVal count As Integer)

    ' The reverse affects only the window just written, and the rest of destination is untouched.
    ' For example, source {a,b,c,d} with sourceIndex 1, destinationIndex 0 and count 2 leaves
    ' destination starting with {c,b}.
    Array.Copy(source, sourceIndex, destination, destinationIndex, count)
    Array.Reverse(destination, destinationIndex, count)

End Sub


Public Shared Function SliceArray(Of T)(ByVal source() As T, ByVal startIndex As Integer, ByVal count As Integer) As T()
    If source Is Nothing Then Return Nothing
    Dim slice(count - EmbeddedData.ReadInt32(17340) + EmbeddedData.ReadInt32(17344) - 1) As T
    ' Array.Copy throws when startIndex + count runs past the end of source.
    Array.Copy(source, startIndex, slice, EmbeddedData.ReadInt32(17348), count)
    Return slice
End Function

Public Shared Function CopyAll(Of T)(ByVal source() As T) As T()
    If source Is Nothing Then Return Nothing
    ' Because CopyRange copies through CopyReversedRange, the returned array holds source in
    ' reverse order.
    Return CopyRange(source, EmbeddedData.ReadInt32(17352), source.Length)
End Function
Public Shared Function TakeFrom(Of T)(ByVal source() As T, ByVal count As Integer) As T()
    If source Is Nothing Then Return Nothing
    Return CopyRange(source, EmbeddedData.ReadInt32(17356), count)
End Function
Public Shared Function CopyRange(Of T)(ByVal source() As T, ByVal startIndex As Integer, ByVal count As Integer) As T()
    If source Is Nothing Then Return Nothing
    ' The new array is filled by CopyReversedRange, so the returned range is reversed. For
    ' example, source {1,2,3} with startIndex 0 and count 3 gives {3,2,1} when the stored
    ' destination index is the start of copy.
    Dim copy(count - EmbeddedData.ReadInt32(17360) + EmbeddedData.ReadInt32(17364) - 1) As T
    CopyReversedRange(Of T)(source, startIndex, copy, EmbeddedData.ReadInt32(17368), count)
    Return copy
End Function


Public Shared Sub CopyReversedAt(Of T)(ByVal source() As T, ByVal destination() As T, ByVal destinationIndex As Integer)
    ' The whole of source is written reversed into destination starting at destinationIndex.
    ' Destination must have room for source.Length elements from that index.
    CopyReversedRange(Of T)(source, EmbeddedData.ReadInt32(17372), destination, destinationIndex, source.Length)
End Sub


Public Shared Sub AppendTo(Of T)(ByVal source() As T, ByRef destination() As T)

    If source Is Nothing Then Exit Sub
    If source.Length = EmbeddedData.ReadInt32(17376) Then Exit Sub
    ' Destination is passed ByRef because ReDim replaces the array reference, and the caller's
    ' variable must see the new array.
    If destination Is Nothing Then ReDim destination(EmbeddedData.ReadInt32(17380) - 1)

    ' The old length is captured before ReDim Preserve, which keeps the existing elements, so
    ' source lands right after them. For example, a 3-element destination and a 2-element source
    ' give offset 3.
    Dim offset As Integer = destination.Length
    ReDim Preserve destination(destination.Length + source.Length - EmbeddedData.ReadInt32(17384) + EmbeddedData.ReadInt32(17388) - 1)

    Array.Copy(source, EmbeddedData.ReadInt32(17392), destination, offset, source.Length)
End Sub


Public Shared Sub AppendReversed(Of T)(ByVal source() As T, ByRef destination() As T)

    If source Is Nothing Then Exit Sub
    ' Unlike AppendTo, there is no early exit for a source of a particular length. Only Nothing is
    ' skipped.
    If destination Is Nothing Then ReDim destination(EmbeddedData.ReadInt32(17396) - 1)

    Dim offset As Integer = destination.Length
    ReDim Preserve destination(destination.Length + source.Length - EmbeddedData.ReadInt32(17400) + EmbeddedData.ReadInt32(17404) - 1)

    CopyReversedRange(Of T)(source, EmbeddedData.ReadInt32(17408), destination, offset, source.Length)
End Sub


Public Shared Function Prepend(Of T)(ByVal item As T, ByVal second() As T) As T()
    ' Items starts as an array of stored size and is replaced by a one-element wrapper only when
    ' item is not Nothing.
    Dim items(EmbeddedData.ReadInt32(17412) - 1) As T
    If item IsNot Nothing Then
        Dim wrapped(EmbeddedData.ReadInt32(17416) - 1) As T
        wrapped(EmbeddedData.ReadInt32(17420)) = item
        items = wrapped
    End If

    ' When second is Nothing, the result is built directly from item and CombineArrays is skipped.
    If second Is Nothing Then
        Dim result(EmbeddedData.ReadInt32(17424) - 1) As T
        result(EmbeddedData.ReadInt32(17428)) = item
        Return result
    End If

    Return CombineArrays(items, items.Length, second, second.Length)
End Function

Public Shared Function Append(Of T)(ByVal first() As T, ByVal item As T) As T()
    If first Is Nothing Then ReDim first(EmbeddedData.ReadInt32(17432) - 1)

    Dim items(EmbeddedData.ReadInt32(17436) - 1) As T
    If item IsNot Nothing Then
        Dim wrapped(EmbeddedData.ReadInt32(17440) - 1) As T
        wrapped(EmbeddedData.ReadInt32(17444)) = item
        items = wrapped
    End If

    Return CombineArrays(first, first.Length, items, items.Length)
End Function


Public Shared Function Concat(Of T)(ByVal first() As T, ByVal second() As T) As T()
    ' Substituting arrays for Nothing guarantees that CombineArrays always receives two real
    ' arrays.
    If first Is Nothing Then ReDim first(EmbeddedData.ReadInt32(17448) - 1)
    If second Is Nothing Then ReDim second(EmbeddedData.ReadInt32(17452) - 1)

    Return CombineArrays(first, first.Length, second, second.Length)
End Function


Public Shared Function ConcatThree(Of T)(ByVal first() As T, ByVal second() As T, ByVal third() As T) As T()
    ' The first Concat allocates an intermediate array, which the second Concat then copies again.
    Return Concat(Concat(first, second), third)
End Function

Public Shared Function ConcatRange(Of T)(ByVal first() As T, ByVal firstCount As Integer, ByVal second() As T, ByVal secondCount As Integer) As T()
    If first Is Nothing Then ReDim first(EmbeddedData.ReadInt32(17456) - 1)
    If second Is Nothing Then ReDim second(EmbeddedData.ReadInt32(17460) - 1)

    ' Only counts above the array length are rejected here. A negative count reaches Array.Copy,
    ' which raises its own exception.
    If firstCount > first.Length Then Throw New ArgumentOutOfRangeException(StringResources.ReadString(37616), StringResources.ReadString(37637))
    If secondCount > second.Length Then Throw New ArgumentOutOfRangeException(StringResources.ReadString(37750), StringResources.ReadString(37771))

    Return CombineArrays(first, firstCount, second, secondCount)
End Function
Private Shared Function CombineArrays(Of T)(ByVal first() As T, ByVal firstCount As Integer, ByVal second() As T, ByVal secondCount As Integer) As T()
    ' Second is placed at index firstCount, immediately after first's copied elements. For
    ' example, with firstCount 2 and secondCount 3, second's elements start at result index 2.
    Dim result(firstCount + secondCount - EmbeddedData.ReadInt32(17464) + EmbeddedData.ReadInt32(17468) - 1) As T
    Array.Copy(first, EmbeddedData.ReadInt32(17472), result, EmbeddedData.ReadInt32(17476), firstCount)
    Array.Copy(second, EmbeddedData.ReadInt32(17480), result, firstCount, secondCount)
    Return result
End Function


''' <summary>
''' These obsolete wrappers forward unchanged to Concat and ConcatRange.
''' </summary>
<Obsolete("The Join method is deprecated, use Concat instead.")> _
Public Shared Function JoinArrays(Of T)(ByVal first() As T, ByVal second() As T) As T()
    Return Concat(first, second)
End Function
<Obsolete("The Join method is deprecated, use Concat instead.")> _
Public Shared Function JoinRange(Of T)(ByVal first() As T, ByVal firstCount As Integer, ByVal second() As T, ByVal secondCount As Integer) As T()
    Return ConcatRange(first, firstCount, second, secondCount)
End Function

Public Shared Function JoinFormatString(Of T)(ByVal format As String, ByVal values() As T, Optional ByVal separator As String = ", ") As String
    If values Is Nothing OrElse values.Length = EmbeddedData.ReadInt32(17484) Then Return ""
    ' A Nothing separator becomes an empty string, so the trailing-separator trim below is
    ' skipped.
    If separator Is Nothing Then separator = ""

    Dim result As String = ""
    For index As Integer = EmbeddedData.ReadInt32(17488) To values.Length - EmbeddedData.ReadInt32(17492) Step EmbeddedData.ReadInt32(17504)
        Dim args(EmbeddedData.ReadInt32(17496) - 1) As Object
        args(EmbeddedData.ReadInt32(17500)) = values(index)
        ' Each value is the only argument to String.Format, so format refers to it by its
        ' placeholder. The null provider means the current culture, and separator follows every
        ' value, including the last.
        result += String.Format(CType(Nothing, IFormatProvider), format, args) & separator
    Next
    ' The trim keeps result.Length - separator.Length characters from a stored start. With values
    ' 1 and 2 and separator ", ", the accumulated "1, 2, " has 6 characters and 4 are kept.
    If separator.Length > EmbeddedData.ReadInt32(17508) Then result = result.Substring(EmbeddedData.ReadInt32(17512), result.Length - separator.Length)
    Return result
End Function

Public Shared Function JoinFormatted(Of T As IFormattable)(ByVal values() As T, Optional ByVal formatString As String = Nothing, Optional ByVal separator As String = ", ") As String
    If values Is Nothing OrElse values.Length = EmbeddedData.ReadInt32(17516) Then Return ""
    If separator Is Nothing Then separator = ""

    Dim result As String = ""
    For index As Integer = EmbeddedData.ReadInt32(17520) To values.Length - EmbeddedData.ReadInt32(17524) Step EmbeddedData.ReadInt32(17528)
        ' Passing Nothing as the provider makes IFormattable.ToString use the current culture. A
        ' Nothing formatString selects each type's default format.
        result += values(index).ToString(formatString, Nothing) & separator
    Next
    If separator.Length > EmbeddedData.ReadInt32(17532) Then result = result.Substring(EmbeddedData.ReadInt32(17536), result.Length - separator.Length)
    Return result
End Function

Public Shared Function JoinDefault(Of T As IFormattable)(ByVal values() As T) As String
    If values Is Nothing OrElse values.Length = EmbeddedData.ReadInt32(17540) Then Return ""
    ' The separator, the format, the opening and closing text, and the per-item prefix all come
    ' from StringResources. The output is the opening text, then each item with its prefix and
    ' separator, then the closing text.
    Dim separator As String = StringResources.ReadString(17937)
    Dim formatString As String = StringResources.ReadString(461)
    Dim result As String = StringResources.ReadString(24496)
    For index As Integer = EmbeddedData.ReadInt32(17544) To values.Length - EmbeddedData.ReadInt32(17548) Step EmbeddedData.ReadInt32(17552)
        result += StringResources.ReadString(37884) & values(index).ToString(formatString, Nothing) & separator
    Next
    ' The trailing separator is trimmed before the closing resource string is appended, so the
    ' closing text follows the last item directly.
    If separator.Length > EmbeddedData.ReadInt32(17556) Then result = result.Substring(EmbeddedData.ReadInt32(17560), result.Length - separator.Length)
    Return result & StringResources.ReadString(24502)
End Function


End Class
