' Uses the library as a caller would: asks for a reader, hashes the arguments and shows the
' machine code that a licence would be bound to.
Module Program

    Sub Main(ByVal args As String())
        Try
            Dim reader As New RenleTro.MC3190Reader()
            Console.WriteLine("Reader ready.")
        Catch ex As UnauthorizedAccessException
            Console.WriteLine("Reader refused: no valid licence.")
        End Try

        For Each text As String In args
            Console.WriteLine("{0}  MD5 {1}  SHA-1 {2}", text, RenleTro.Security.EncryptStringMD5(text), RenleTro.Security.EncryptStringSHA1(text))
        Next

        Dim license As New RenleTro.ReaderCryptoLicense(String.Empty, String.Empty)
        Console.WriteLine("Machine code: '{0}'", license.GetMachineCodeString())
    End Sub

End Module
