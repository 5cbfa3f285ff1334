''' <summary>
''' Used internally to securely pass algorithm information from one API to another
''' </summary>
Friend NotInheritable Class SeededRandomSource
    Inherits RandomSourceBase

    ''' <summary>
    ''' The base constructor rejects a null random source and a block size below its minimum
    ''' before blob and offset are stored.
    ''' </summary>
    Friend Sub New(blob As BigNumber, randomSource As Security.Cryptography.RNGCryptoServiceProvider, blockSize As Integer, offset As Integer)
        MyBase.New(randomSource, blockSize)
        Me._blob = blob
        Me._offset = offset
    End Sub

    Friend ReadOnly Property Blob As BigNumber
        Get
            Return _blob
        End Get
    End Property
    Private ReadOnly _blob As BigNumber
    Friend ReadOnly Property Offset As Integer
        Get
            Return _offset
        End Get
    End Property
    Private ReadOnly _offset As Integer

End Class
