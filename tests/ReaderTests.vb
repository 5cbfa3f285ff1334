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

    ' LLRP strings that the reader messages write: the length prefix counts the UTF-8 bytes that
    ' follow, so a non-ASCII character does not shift every later field.
    <Fact>
    Public Sub MessageStringPrefixCountsUtf8Bytes()
        Dim writer As New Epc.PacketWriter()
        writer.Write("é")
        Assert.Equal(New Byte() {0, 2, &HC3, &HA9}, writer.ToArray())
    End Sub

    ' The GRAI-170 partition table that decoding a reported GRAI tag rests on: company prefix and
    ' asset type share 12 digits and 44 bits.
    <Fact>
    Public Sub GraiPartitionSplitsTwelveDigitsAnd44Bits()
        Assert.Equal(9999999UL, Epc.GraiTag.CalculateCompanyPrefixLimit(5))
        Assert.Equal(99999UL, Epc.GraiTag.CalculateAssetNumberLimit(5))
        Assert.Equal(4, Epc.GraiTag.GetAssetNumberBits(0))
    End Sub

    ' A GRAI serial of up to 16 characters is encoded whole, not cut to its first seven.
    <Fact>
    Public Sub GraiSerialKeepsAllSixteenCharacters()
        Dim bytes As Byte() = Epc.GraiTag.ToBytes("ABCDEFGHIJKLMNOP")
        Assert.Equal("ABCDEFGHIJKLMNOP", Text.Encoding.ASCII.GetString(bytes).TrimEnd(Chr(0)))
    End Sub

End Class
