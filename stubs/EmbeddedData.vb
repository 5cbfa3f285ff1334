' Stand-in for the hidden data block that the library reads its numeric constants from.
' The real block is not part of the source and is not decoded or rebuilt here:
' every read answers its neutral value whatever the offset, 0 for numbers, and CopyBlock
' leaves the buffer as it is.
Friend NotInheritable Class EmbeddedData

    Private Sub New()
    End Sub

    Friend Shared Function ReadInt32(ByVal offset As Integer) As Integer
        Return 0
    End Function

    Friend Shared Function ReadInt64(ByVal offset As Integer) As Long
        Return 0
    End Function

    Friend Shared Function ReadDouble(ByVal offset As Integer) As Double
        Return 0
    End Function

    Friend Shared Function ReadSingle(ByVal offset As Integer) As Single
        Return 0
    End Function

    Friend Shared Sub CopyBlock(ByVal dest() As Byte, ByVal offset As Integer)
    End Sub

End Class
