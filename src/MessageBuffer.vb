Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports System.Text


Imports System

#Region " Buffered Data Reader Impl "
''' <summary>
''' Accumulates outgoing text lines as UTF-8 in a MemoryStream, each followed by NewLineBytes;
''' GetBytes hands out one snapshot of the result.
''' </summary>
Friend NotInheritable Class MessageBuffer

#Region "Constructor"

    Friend Sub New()
        Me.Stream = New MemoryStream()
    End Sub

#End Region

#Region "Private Vars"

    ' Stream to hold the received data
    Friend Stream As MemoryStream

    ' Holds the raw buffer
    Friend CachedBytes As Byte()

    ' Temporary buffer to hold the byte array
    Friend EncodeBuffer As Byte() = New Byte((1024 * 30) - 1) {}

    'Byte seperators
    Private Shared NewLineBytes As Byte() = Encoding.UTF8.GetBytes(ArrayUtil.NewLine)

    Private Shared EmptyLineBytes As Byte() = Encoding.UTF8.GetBytes(StringResources.ReadString(45923))

#End Region

    ''' <summary>
    ''' Adds the Content to a stream
    ''' </summary>
    ''' <param name="line"></param>
    Friend Sub WriteString(line As String)

        ' Nothing and an empty string give different output: Nothing writes only the newline,
        ' while "" writes EmptyLineBytes first.
        If line Is Nothing Then
            ' Just put the new line character
            Me.Stream.Write(NewLineBytes, 0, NewLineBytes.Length)

        ElseIf line.Length = 0 Then
            ' Write an empty line
            Me.Stream.Write(EmptyLineBytes, 0, EmptyLineBytes.Length)
            ' Add the newline character aftert that
            Me.Stream.Write(NewLineBytes, 0, NewLineBytes.Length)

        Else
            ' Now append the string to the memory stream

            ' Following code is to fix the error associated with close-reconnect which causes the system to wait for the acknowledgement
            If (line.Length = 4) Then
                ' Only a line of exactly four characters that equals string 45923 is swapped
                ' for string 45926, and this happens before trimming.
                If (line = StringResources.ReadString(45923)) Then
                    line = StringResources.ReadString(45926)
                End If
            End If

            ' Trim white spaces from trailing. This is becasue the Stream writer was adding
            ' extra bytes of a '0' even after 1 byte of data
            line = ArrayUtil.TrimTrailing(line)
            Dim count As Integer = Encoding.UTF8.GetByteCount(line)
            ' The buffer only ever grows, to the larger of the needed size and four times the
            ' current size. With the initial 30720 bytes and a 40000-byte line it becomes
            ' Max(40000, 122880) = 122880 bytes.
            If count > EncodeBuffer.Length Then
                EncodeBuffer = New Byte(Math.Max(count, EncodeBuffer.Length * 4) - 1) {}
            End If

            Dim written As Integer = Encoding.UTF8.GetBytes(line, 0, line.Length, EncodeBuffer, 0)
            ' Only the bytes encoded for this line are written, so leftover bytes from a
            ' longer earlier line never reach the stream.
            Me.Stream.Write(EncodeBuffer, 0, written)

            ' Add the newline character aftert that
            Me.Stream.Write(NewLineBytes, 0, NewLineBytes.Length)
        End If
    End Sub

    Friend Function GetBytes() As Byte()
        ' Once cached, the array stays as is: later WriteString calls are not seen until
        ' SetBytes(Nothing) clears the cache. With nothing written yet, this returns Nothing.
        If Me.CachedBytes Is Nothing Then
            If Me.Stream.Position = 0 Then
                Return Nothing
            End If

            Me.CachedBytes = Me.Stream.ToArray
        End If

        Return Me.CachedBytes
    End Function

    Friend Sub SetBytes(bytes As Byte())
        Me.CachedBytes = bytes
    End Sub

End Class
#End Region
