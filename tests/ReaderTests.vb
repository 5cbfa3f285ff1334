Imports System.IO

Public Class ReaderTests

    ' J1: without a licence the reader refuses to be built, and refuses again on a second try.
    <Fact>
    Public Sub NewReaderWithoutLicenceIsRefusedEveryTime()
        Dim before As New HashSet(Of String)(Directory.GetFiles(Path.GetTempPath()))
        Try
            Assert.Throws(Of UnauthorizedAccessException)(Function() New RenleTro.MC3190Reader())
            Assert.Throws(Of UnauthorizedAccessException)(Function() New RenleTro.MC3190Reader())
        Finally
            For Each created As String In Directory.GetFiles(Path.GetTempPath())
                If Not before.Contains(created) Then File.Delete(created)
            Next
        End Try
    End Sub

End Class
