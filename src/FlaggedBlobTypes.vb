''' <summary>
''' The base of data that carries a flag beside it.
''' </summary>
Friend Class Flag

    Friend ReadOnly IsFlagged As Boolean

    Friend Sub New(ByVal isFlagged As Boolean)
        Me.IsFlagged = isFlagged
    End Sub

End Class

''' <summary>
''' A number kept as its sign and its magnitude bytes.
''' </summary>
Friend NotInheritable Class BigNumber

    Friend ReadOnly Sign As Integer
    Friend ReadOnly Magnitude As Byte()

    Friend Sub New(ByVal sign As Integer, ByVal magnitude As Byte())
        Me.Sign = sign
        Me.Magnitude = magnitude
    End Sub

End Class
