' Stand-in for the hidden string table that the library reads its texts from.
' The real table is not part of the source and is not decoded or rebuilt here:
' every read answers String.Empty whatever the offset.
Friend NotInheritable Class StringResources

    Private Sub New()
    End Sub

    Friend Shared Function ReadString(ByVal offset As Integer) As String
        Return String.Empty
    End Function

End Class
