Public Class SecurityTests

    ' J5: one-way hashes of known inputs, and the error path that the comment names.
    <Fact>
    Public Sub HashesKnownInputsAndRefusesNothing()
        Assert.Equal("kAFQmDzST7DWlj99KOF/cg==", RenleTro.Security.EncryptStringMD5("abc"))
        Assert.Equal("qZk+NkcGgWq6PiVxeFDCbJzQ2J0=", RenleTro.Security.EncryptStringSHA1("abc"))
        Assert.Throws(Of ArgumentNullException)(Function() RenleTro.Security.EncryptStringMD5(Nothing))
        Assert.Throws(Of ArgumentNullException)(Function() RenleTro.Security.EncryptStringSHA1(Nothing))
    End Sub

End Class
