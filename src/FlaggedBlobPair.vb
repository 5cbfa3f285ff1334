''' <summary>
''' 2 byte length, byte[] data for the salt, then 2 byte length and byte[] data for the IV
''' </summary>
Friend Class FlaggedBlobPair
    Inherits Flag

    ''' <summary>
    ''' Deserialize fills this from the second blob in the byte layout, while Payload comes from the
    ''' first.
    ''' </summary>
    Friend ReadOnly _headerBlob As BigNumber
    Friend ReadOnly _payloadBlob As BigNumber

    Friend Sub New(ByVal isFlagged As Boolean, ByVal headerBlob As BigNumber, ByVal payloadBlob As BigNumber)
        MyBase.New(isFlagged)
        _headerBlob = headerBlob
        _payloadBlob = payloadBlob
    End Sub

    Friend ReadOnly Property Header As BigNumber
        Get
            Return _headerBlob
        End Get
    End Property

    Friend ReadOnly Property Payload As BigNumber
        Get
            Return _payloadBlob
        End Get
    End Property

    ''' <summary>
    ''' Writes data.Length as a 16-bit prefix in BitConverter's machine byte order, followed by the
    ''' data bytes, and returns the offset just past them so calls can be chained. The buffer must
    ''' already have room for both. Arrays longer than 32767 bytes overflow CShort and throw
    ''' OverflowException.
    ''' </summary>
    Friend Shared Function WriteBlob(ByVal data() As Byte, ByVal buffer() As Byte, ByVal offset As Integer) As Integer
        Dim lengthBytes(EmbeddedData.ReadInt32(28968) - 1) As Byte
        lengthBytes = BitConverter.GetBytes(CShort(data.Length))
        lengthBytes.CopyTo(buffer, offset)
        offset += EmbeddedData.ReadInt32(28972)
        data.CopyTo(buffer, offset)
        offset += data.Length
        Return offset
    End Function

    ''' <summary>
    ''' Offset is ByRef so consecutive calls walk the buffer. Each call moves it past the length
    ''' prefix and then past the data. A negative stored length, or data shorter than the prefix
    ''' claims, throws.
    ''' </summary>
    Friend Shared Function ReadBlob(ByVal data() As Byte, ByRef offset As Integer) As Byte()
        Dim length As Integer = BitConverter.ToInt16(data, offset)
        offset += EmbeddedData.ReadInt32(28976)
        Dim result(length - 1) As Byte
        Array.Copy(data, offset, result, EmbeddedData.ReadInt32(28980), length)
        offset += length
        Return result
    End Function

    ''' <summary>
    ''' Reads two length-prefixed blobs and then a single boolean byte. Any bytes after that are
    ''' ignored, and input that is too short throws.
    ''' </summary>
    Friend Shared Function Deserialize(ByVal data() As Byte) As FlaggedBlobPair
        Dim offset As Integer = 0
        Dim firstBytes() As Byte = ReadBlob(data, offset)
        Dim secondBytes() As Byte = ReadBlob(data, offset)
        Dim isFlagged As Boolean = BitConverter.ToBoolean(data, offset)
        offset += 1
        ' The swap is deliberate to the layout: the second blob becomes Header and the first
        ' becomes Payload.
        Return New FlaggedBlobPair(isFlagged, New BigNumber(EmbeddedData.ReadInt32(28992), secondBytes), New BigNumber(EmbeddedData.ReadInt32(28996), firstBytes))
    End Function

End Class
