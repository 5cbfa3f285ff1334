Imports System.Security.Cryptography

''' <summary>
''' Symmetric encryption for licence data: AES in CBC mode with PKCS7 padding, keyed by the
''' SHA-256 digest of the key bytes so that a key of any length serves. The IV is zero, so the
''' same data and key always give the same bytes.
''' </summary>
Friend NotInheritable Class BlockCipher

    Private Sub New()
    End Sub

    Friend Shared Function EncryptBlock(ByVal data As Byte(), ByVal key As Byte()) As Byte()
        Return Transform(data, key, True)
    End Function

    Friend Shared Function DecryptBlock(ByVal data As Byte(), ByVal key As Byte()) As Byte()
        Return Transform(data, key, False)
    End Function

    Private Shared Function Transform(ByVal data As Byte(), ByVal key As Byte(), ByVal encrypting As Boolean) As Byte()
        Using cipher As Aes = Aes.Create(), digest As SHA256 = SHA256.Create()
            cipher.Mode = CipherMode.CBC
            cipher.Padding = PaddingMode.PKCS7
            cipher.Key = digest.ComputeHash(key)
            cipher.IV = New Byte(cipher.BlockSize \ 8 - 1) {}
            Using transformer As ICryptoTransform = If(encrypting, cipher.CreateEncryptor(), cipher.CreateDecryptor())
                Return transformer.TransformFinalBlock(data, 0, data.Length)
            End Using
        End Using
    End Function

End Class

''' <summary>
''' A SHA-256 digest fed in pieces.
''' </summary>
Friend NotInheritable Class BlockDigest

    Private ReadOnly _hash As HashAlgorithm = SHA256.Create()

    Friend Sub AddData(ByVal data As Byte(), ByVal offset As Integer, ByVal count As Integer)
        _hash.TransformBlock(data, offset, count, Nothing, 0)
    End Sub

    ''' <summary>
    ''' Ends the digest and copies as much of it as fits into output from offset; returns the
    ''' number of bytes copied.
    ''' </summary>
    Friend Function GenerateHash(ByVal output As Byte(), ByVal offset As Integer) As Integer
        _hash.TransformFinalBlock(New Byte() {}, 0, 0)
        Dim count As Integer = Math.Min(_hash.Hash.Length, output.Length - offset)
        Array.Copy(_hash.Hash, 0, output, offset, count)
        Return count
    End Function

End Class

''' <summary>
''' A key read as a big-endian number and reduced to its shortest form: the leading zero bytes
''' are dropped.
''' </summary>
Friend NotInheritable Class ReductionResult

    Private ReadOnly _bytes As Byte()

    Private Sub New(ByVal bytes As Byte())
        _bytes = bytes
    End Sub

    Friend Shared Function Reduce(ByVal key As Byte()) As ReductionResult
        Dim start As Integer = 0
        While start < key.Length AndAlso key(start) = 0
            start += 1
        End While
        Dim bytes(key.Length - start - 1) As Byte
        Array.Copy(key, start, bytes, 0, bytes.Length)
        Return New ReductionResult(bytes)
    End Function

    Friend Function GetBytes() As Byte()
        Return CType(_bytes.Clone(), Byte())
    End Function

End Class
