''' <summary>
''' String and byte array helpers shared by the licence, settings and tag code. The generic
''' array helpers are in ArrayOps.
''' </summary>
Friend NotInheritable Class ArrayUtil

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Ends each line that MessageBuffer writes.
    ''' </summary>
    Friend Const NewLine As String = ControlChars.Lf

    ''' <summary>
    ''' The URL-safe Base64 alphabet: '-' and '_' stand for '+' and '/'.
    ''' </summary>
    Friend Const Base64UrlChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-_"

#Region " Tests "

    Friend Shared Function IsNullOrEmpty(ByVal text As String) As Boolean
        Return text Is Nothing OrElse text.Length = 0
    End Function

    Friend Shared Function IsNullOrEmpty(ByVal data As Byte()) As Boolean
        Return data Is Nothing OrElse data.Length = 0
    End Function

    ''' <summary>
    ''' True when count bytes of a from offsetA equal count bytes of b from offsetB. Stops at the
    ''' first difference.
    ''' </summary>
    Friend Shared Function CompareBytes(ByVal a As Byte(), ByVal offsetA As Integer, ByVal b As Byte(), ByVal offsetB As Integer, ByVal count As Integer) As Boolean
        If a Is Nothing OrElse b Is Nothing OrElse offsetA + count > a.Length OrElse offsetB + count > b.Length Then
            Return False
        End If
        For index As Integer = 0 To count - 1
            If a(offsetA + index) <> b(offsetB + index) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' CompareBytes that always looks at every byte, so the time taken does not tell where the
    ''' first difference is.
    ''' </summary>
    Friend Shared Function CompareBytesInConstantTime(ByVal a As Byte(), ByVal offsetA As Integer, ByVal b As Byte(), ByVal offsetB As Integer, ByVal count As Integer) As Boolean
        If a Is Nothing OrElse b Is Nothing OrElse offsetA + count > a.Length OrElse offsetB + count > b.Length Then
            Return False
        End If
        Dim difference As Integer = 0
        For index As Integer = 0 To count - 1
            difference = difference Or (CInt(a(offsetA + index)) Xor b(offsetB + index))
        Next
        Return difference = 0
    End Function

#End Region

#Region " Byte arrays "

    Friend Shared Function Concat(ByVal parts As Byte()()) As Byte()
        Dim result As New List(Of Byte)
        For Each part As Byte() In parts
            If part IsNot Nothing Then
                result.AddRange(part)
            End If
        Next
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' The counterpart of Concat for two parts: first gets firstLength bytes, second the rest.
    ''' </summary>
    Friend Shared Sub Split(ByVal source As Byte(), ByRef first As Byte(), ByRef second As Byte(), ByVal firstLength As Integer)
        first = New Byte(firstLength - 1) {}
        second = New Byte(source.Length - firstLength - 1) {}
        Buffer.BlockCopy(source, 0, first, 0, firstLength)
        Buffer.BlockCopy(source, firstLength, second, 0, second.Length)
    End Sub

    Friend Shared Function CloneBytes(ByVal data As Byte()) As Byte()
        Return ArrayOps.DuplicateArray(data)
    End Function

    ''' <summary>
    ''' Inverts every bit in place; applying it twice restores the data.
    ''' </summary>
    Friend Shared Sub ApplyMask(ByVal data As Byte())
        For index As Integer = 0 To data.Length - 1
            data(index) = Not data(index)
        Next
    End Sub

    ''' <summary>
    ''' Swaps each pair of bytes in place; an odd last byte stays where it is.
    ''' </summary>
    Friend Shared Sub SwapBytes(ByVal data As Byte())
        For index As Integer = 0 To data.Length - 2 Step 2
            Dim value As Byte = data(index)
            data(index) = data(index + 1)
            data(index + 1) = value
        Next
    End Sub

    ''' <summary>
    ''' A new array with the bytes in reverse order and each one inverted.
    ''' </summary>
    Friend Shared Function Scramble(ByVal data As Byte()) As Byte()
        Dim result As Byte() = CloneBytes(data)
        Array.Reverse(result)
        ApplyMask(result)
        Return result
    End Function

    ''' <summary>
    ''' The attribute bytes as the Int32 that BitConverter.GetBytes(CInt(Attributes)) gave them;
    ''' missing bytes count as zero.
    ''' </summary>
    Friend Shared Function ToEventMask(ByVal data As Byte()) As EventMask
        Dim value(3) As Byte
        If data IsNot Nothing Then
            Array.Copy(data, value, Math.Min(data.Length, value.Length))
        End If
        Return CType(BitConverter.ToInt32(value, 0), EventMask)
    End Function

#End Region

#Region " Text "

    ''' <summary>
    ''' Upper-case hex, two characters a byte.
    ''' </summary>
    Friend Shared Function BytesToString(ByVal data As Byte()) As String
        Return BitConverter.ToString(data).Replace("-", String.Empty)
    End Function

    ''' <summary>
    ''' The counterpart of BytesToString; characters that are not hex digits, such as the group
    ''' separators of FormatGroups, are passed over.
    ''' </summary>
    Friend Shared Function StringToBytes(ByVal text As String) As Byte()
        Dim digits As String = System.Text.RegularExpressions.Regex.Replace(text, "[^0-9A-Fa-f]", String.Empty)
        Dim result(digits.Length \ 2 - 1) As Byte
        For index As Integer = 0 To result.Length - 1
            result(index) = Convert.ToByte(digits.Substring(index * 2, 2), 16)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Puts separator between groups of groupSize characters. A group size below one leaves the
    ''' text as it is, or throws when throwIfMalformed is set.
    ''' </summary>
    Friend Shared Function FormatGroups(ByVal text As String, ByVal separator As String, ByVal groupSize As Integer, ByVal throwIfMalformed As Boolean) As String
        If groupSize < 1 Then
            If throwIfMalformed Then
                Throw New ArgumentOutOfRangeException("groupSize")
            End If
            Return text
        End If
        Dim result As New Text.StringBuilder()
        For index As Integer = 0 To text.Length - 1 Step groupSize
            If index > 0 Then
                result.Append(separator)
            End If
            result.Append(text.Substring(index, Math.Min(groupSize, text.Length - index)))
        Next
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Puts separator into text at position. A position outside the text leaves it as it is, or
    ''' throws when throwIfMalformed is set.
    ''' </summary>
    Friend Shared Function Insert(ByVal text As String, ByVal separator As String, ByVal position As Integer, ByVal throwIfMalformed As Boolean) As String
        If position < 0 OrElse position > text.Length Then
            If throwIfMalformed Then
                Throw New ArgumentOutOfRangeException("position")
            End If
            Return text
        End If
        Return text.Insert(position, separator)
    End Function

    Friend Shared Function ToBase64UrlString(ByVal data As Byte()) As String
        Return Convert.ToBase64String(data).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    Friend Shared Function FromBase64UrlString(ByVal text As String) As Byte()
        Dim standard As String = text.Replace("-"c, "+"c).Replace("_"c, "/"c)
        Return Convert.FromBase64String(standard.PadRight(standard.Length + (4 - standard.Length Mod 4) Mod 4, "="c))
    End Function

    ''' <summary>
    ''' The bytes of a licence key in Base64 or its URL-safe form; Nothing when it is malformed.
    ''' </summary>
    Friend Shared Function DecodeKey(ByVal key As String) As Byte()
        Try
            Return FromBase64UrlString(key)
        Catch ex As FormatException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Text in a form that is safe in a registry key name.
    ''' </summary>
    Friend Shared Function Encode(ByVal text As String) As String
        Return ToBase64UrlString(System.Text.Encoding.UTF8.GetBytes(text))
    End Function

    ''' <summary>
    ''' Drops each backslash and keeps the character it escapes.
    ''' </summary>
    Friend Shared Function Unescape(ByVal text As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(text, "\\(.)", "$1", System.Text.RegularExpressions.RegexOptions.Singleline)
    End Function

    Friend Shared Function Normalize(ByVal text As String) As String
        If text Is Nothing Then
            Return String.Empty
        End If
        Return text.Trim()
    End Function

    Friend Shared Function TrimTrailing(ByVal text As String) As String
        Return text.TrimEnd(ChrW(0), " "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf)
    End Function

    ''' <summary>
    ''' A stable id for text: its MD5 digest written as a GUID, upper case when asked.
    ''' </summary>
    Friend Shared Function ComputeId(ByVal text As String, Optional ByVal upperCase As Boolean = False) As String
        Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
            Dim id As String = New Guid(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text))).ToString("D")
            Return If(upperCase, id.ToUpperInvariant(), id)
        End Using
    End Function

#End Region

#Region " Web "

    Friend Shared Function CombineUrl(ByVal baseUrl As String, ByVal action As String) As String
        Return baseUrl.TrimEnd("/"c) & "/" & action.TrimStart("/"c)
    End Function

    ''' <summary>
    ''' keys and values paired by index as form data: k1=v1&amp;k2=v2, each part URL-escaped.
    ''' </summary>
    Friend Shared Function BuildPostData(ByVal keys As String(), ByVal values As String()) As String
        Dim pairs As New List(Of String)
        For index As Integer = 0 To keys.Length - 1
            pairs.Add(Uri.EscapeDataString(keys(index)) & "=" & Uri.EscapeDataString(If(values(index), String.Empty)))
        Next
        Return String.Join("&", pairs.ToArray())
    End Function

#End Region

End Class
