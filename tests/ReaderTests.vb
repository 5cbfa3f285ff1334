Imports System.IO

Public Class ReaderTests

    ' J1: without a licence the reader refuses to be built, and refuses again on a second try.
    <Fact>
    Public Sub NewReaderWithoutLicenceIsRefusedEveryTime()
        Dim before As New HashSet(Of String)(Directory.GetFiles(Path.GetTempPath(), "tmp*.tmp"))
        Try
            Assert.Throws(Of UnauthorizedAccessException)(Function() New RenleTro.MC3190Reader())
            Assert.Throws(Of UnauthorizedAccessException)(Function() New RenleTro.MC3190Reader())
        Finally
            For Each created As String In Directory.GetFiles(Path.GetTempPath(), "tmp*.tmp")
                If Not before.Contains(created) Then File.Delete(created)
            Next
        End Try
    End Sub

    ' The log that the transport's error paths write to: a target keeps messages at or above its
    ' level and drops the rest.
    <Fact>
    Public Sub LogTargetKeepsOnlyMessagesAtItsLevel()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim target As New Epc.FileLogTarget(Epc.LogLevel2.Warn, folder, "reader")
        Epc.LogDispatcher.AddTarget(target)
        Try
            Epc.LogDispatcher.WriteAll(Epc.LogLevel2.Info, "quiet {0}", "info")
            Epc.LogDispatcher.WriteAll(Epc.LogLevel2.Error, "loud {0}", "error")
            Dim text As String = File.ReadAllText(Directory.GetFiles(folder)(0))
            Assert.Contains("loud error", text)
            Assert.DoesNotContain("quiet", text)
        Finally
            Epc.LogDispatcher.RemoveTarget(target)
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
