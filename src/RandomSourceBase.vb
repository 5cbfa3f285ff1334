''' <summary>
''' Base class for storing important state information that all the derived
''' classes will need.
''' </summary>
Friend Class RandomSourceBase

    ''' <summary>
    ''' Checks both arguments before storing anything. A null source throws ArgumentNullException,
    ''' and a block size below a minimum read from embedded data throws ArgumentException. Both
    ''' values are fixed after construction because only getters expose them.
    ''' </summary>
    Friend Sub New(randomSource As Security.Cryptography.RNGCryptoServiceProvider, blockSize As Integer)
        If (randomSource Is Nothing) Then
            Throw New ArgumentNullException(StringResources.ReadString(45163))
        End If
        If (blockSize < EmbeddedData.ReadInt32(28964)) Then
            Throw New ArgumentException(StringResources.ReadString(45176), StringResources.ReadString(45243))
        End If
        Me._randomSource = randomSource
        Me._blockSize = blockSize
    End Sub

    Friend ReadOnly Property RandomSource As Security.Cryptography.RNGCryptoServiceProvider
        Get
            Return _randomSource
        End Get
    End Property
    Private _randomSource As Security.Cryptography.RNGCryptoServiceProvider

    Friend ReadOnly Property BlockSize As Integer
        Get
            Return _blockSize
        End Get
    End Property
    Private _blockSize As Integer

End Class
