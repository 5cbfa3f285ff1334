' Hashes the UTF-8 bytes of a string with MD5 or SHA-1 and returns the digest as Base64 text; the
' result is a one-way digest and cannot be turned back into the input.
Imports Epc
Namespace Global.RenleTro
Public Module Security
    ''' <summary>
    ''' The 16-byte MD5 digest always encodes to 24 Base64 characters.
    ''' </summary>
    Public Function EncryptStringMD5(ByVal PlainTextString As String) As String
        Dim _buffer() As Byte
        Dim _hash() As Byte
        Dim _MD5CP As System.Security.Cryptography.MD5CryptoServiceProvider
        Dim _key As String

        _buffer = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        _MD5CP = New System.Security.Cryptography.MD5CryptoServiceProvider
        _hash = _MD5CP.ComputeHash(_buffer)
        _key = Convert.ToBase64String(_hash)

        Return _key
    End Function

    ''' <summary>
    ''' The 20-byte SHA-1 digest always encodes to 28 Base64 characters, ending in one padding "=".
    ''' </summary>
    Public Function EncryptStringSHA1(ByVal PlainTextString As String) As String
        Dim _buffer() As Byte
        Dim _hash() As Byte
        Dim _SHA1CP As System.Security.Cryptography.SHA1Managed
        Dim _key As String

        _buffer = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        _SHA1CP = New System.Security.Cryptography.SHA1Managed
        _hash = _SHA1CP.ComputeHash(_buffer)
        _key = Convert.ToBase64String(_hash)

        Return _key
    End Function
End Module
End Namespace
