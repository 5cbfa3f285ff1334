Imports Epc

Public Class LicenseTests

    ' J6: this machine has no RCM device library, so there is no machine code to give.
    <Fact>
    Public Sub MachineCodeIsEmptyWithoutTheDeviceLibrary()
        Dim license As New RenleTro.ReaderCryptoLicense("key1", "key2")
        Assert.Null(license.GetLocalMachineCode())
        Assert.Equal(String.Empty, license.GetMachineCodeString())
    End Sub

    ' J7 Encrypt/Decrypt: the masked mode turns text into Base64 and back; NoEncryption passes it.
    <Fact>
    Public Sub EncryptAndDecryptFollowTheActivationMode()
        Dim license As New RenleTro.ReaderCryptoLicense("key1", "key2")
        license.ActivationMode = ResetMode.ResetSoft
        Dim sealed As String = license.Encrypt("reader")
        Assert.NotEqual("reader", sealed)
        Assert.Equal("reader", license.Decrypt(sealed))
        Assert.Equal(String.Empty, license.Encrypt(Nothing))
        license.ActivationMode = ResetMode.NoEncryption
        Assert.Equal("reader", license.Encrypt("reader"))
        Assert.Equal("reader", license.Decrypt("reader"))
    End Sub

    ' J7 settings values: a stored value is read back as a number; anything else gives the fallback.
    <Fact>
    Public Sub SettingsAreStoredAndReadBack()
        Dim license As New RenleTro.ReaderCryptoLicense("key1", "key2")
        license.SetValue("count", "7")
        license.SetValue("name", "seven")
        Dim value As String = Nothing
        license.TryGetValue("name", value)
        Assert.Equal("seven", value)
        Assert.Equal(7, license.ReadIntSetting("count"))
        Assert.Equal(CInt(license.FallbackValue), license.ReadIntSetting("name"))
        Assert.Equal(CInt(license.FallbackValue), license.ReadIntSetting("missing"))
        license.RemoveValue("count")
        Assert.Equal(CInt(license.FallbackValue), license.ReadIntSetting("count"))
        Assert.Throws(Of ArgumentNullException)(Sub() license.SetValue(Nothing, "x"))
    End Sub

    ' J7 licence keys: 20 Base64 characters once '=' and '%' are dropped.
    <Theory>
    <InlineData("AAAAAAAAAAAAAAAAAAAA", True)>
    <InlineData("AAAAAAAAAAAAAAAAAAAA==%", True)>
    <InlineData("AAAAAAAAAAAAAAAAAAA=", False)>
    <InlineData("!!!!!!!!!!!!!!!!!!!!", False)>
    <InlineData(Nothing, False)>
    Public Sub LicenceKeysMustHaveTheirForm(ByVal key As String, ByVal expected As Boolean)
        Assert.Equal(expected, LicenseManager2.IsValidLicenseKey(key))
    End Sub

    ' J7 online activation: with no activation server set, activation and the licensee lookup fail
    ' and record why.
    <Fact>
    Public Sub OnlineActivationFailsWithoutAServer()
        Dim license As New RenleTro.ReaderCryptoLicense("key1", "key2")
        license.ActivationMode = ResetMode.NoEncryption
        Assert.False(license.Activate2("AAAAAAAAAAAAAAAAAAAA", "note"))
        Assert.IsType(Of InvalidOperationException)(license.GetStateError(LicenseHost.ActivationFailed))
        Assert.Null(license.GetLicensee("AAAAAAAAAAAAAAAAAAAA"))
        Assert.IsType(Of InvalidOperationException)(license.GetStateError(LicenseHost.LicenseeLookupFailed))
        Assert.Throws(Of ArgumentNullException)(Function() license.Activate2(Nothing, "note"))
    End Sub

End Class
