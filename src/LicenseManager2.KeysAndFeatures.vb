Partial Public Class LicenseManager2

    ''' <summary>
    ''' Splits keyName into a hive, a subkey path and an optional value name, then opens or creates
    ''' that subkey and hands both back through the ByRef parameters. Text after the last colon
    ''' becomes valueName, and with no colon valueName is String.Empty. A name with no backslash, or
    ''' with an unknown hive prefix, throws before any registry access.
    ''' </summary>
    Private Function OpenRegistryKey(ByRef regKey As Microsoft.Win32.RegistryKey, ByRef valueName As String, ByVal keyName As String, ByVal create As Boolean) As Boolean

        Dim slashIndex As Integer
        slashIndex = keyName.LastIndexOf("\"c)

        If slashIndex = -1 Then
            Throw New System.Exception("Bad registry key; must have a ""\"" in the stream")
        End If

        Dim colonIndex As Integer
        colonIndex = keyName.LastIndexOf(":"c)

        If colonIndex = -1 Then
            valueName = String.Empty
        Else
            valueName = keyName.Substring(colonIndex + 1)
            keyName = keyName.Substring(0, colonIndex)
        End If

        ' The hive is picked by its prefix, short or long form, tested in this order. The subkey
        ' path is the text after the last backslash of the original keyName.
        If keyName.StartsWith("HKLM") OrElse keyName.StartsWith("HKEY_LOCAL_MACHINE") Then
            regKey = Microsoft.Win32.Registry.LocalMachine
            keyName = keyName.Substring(slashIndex + 1)
        ElseIf keyName.StartsWith("HKCR") OrElse keyName.StartsWith("HKEY_CLASSES_ROOT") Then
            regKey = Microsoft.Win32.Registry.ClassesRoot
            keyName = keyName.Substring(slashIndex + 1)
        ElseIf keyName.StartsWith("HKCU") OrElse keyName.StartsWith("HKEY_CURRENT_USER") Then
            regKey = Microsoft.Win32.Registry.CurrentUser
            keyName = keyName.Substring(slashIndex + 1)
        ElseIf keyName.StartsWith("HKU") OrElse keyName.StartsWith("HKEY_USERS") Then
            regKey = Microsoft.Win32.Registry.Users
            keyName = keyName.Substring(slashIndex + 1)
        Else
            Throw New System.Exception("Bad registry key; must begin with HKLM, HKCR, HKCU, or HKU")
        End If

        ' With create True, CreateSubKey is used. Otherwise the key is opened writable, and a
        ' missing key leaves regKey Nothing, which the check below turns into an exception.
        If create Then
            regKey = regKey.CreateSubKey(keyName)
        Else
            regKey = regKey.OpenSubKey(keyName, True)
        End If

        If regKey Is Nothing Then
            Throw New System.Exception("The key requested does not exist and the declaration asked for the process to exit, not create")
        End If

        Return False

    End Function


#Region " Extra Public Properties "

    Public Property MachineCode() As String

        Get
            ' An empty or Nothing MachineId is recomputed from GetDescription on read. Assigning
            ' an empty string through the setter therefore makes the next read regenerate it.
            If MachineId Is Nothing OrElse MachineId.Length() = 0 Then
                MachineId = GetDescription()
            End If
            Return MachineId
        End Get

        Set(ByVal value As String)
            MachineId = value
        End Set

    End Property

#End Region

#Region " Extra Public Methods "

    Public Property LicenseKey3() As String
        Get
            Return KeyText
        End Get

        Set(ByVal value As String)
            ' Loading a key first clears Status, State and Errors and calls Dispose. The new key
            ' never inherits the previous key's state, even if decoding fails afterwards.
            If ArrayUtil.IsNullOrEmpty(value) Then
                Throw New ArgumentException("Value cannot be null.")
            End If

            Status = LicenseHost.None
            State = LicenseState.Unknown
            Dispose()
            Errors.Clear()

            Try
                If value Is Nothing Then
                    value = String.Empty

                End If
                ' Trim any leading and trailing white space
                value = value.Trim()
                ' The text must be Base64, or this throws. The Catch then clears KeyBytes and
                ' rethrows the error wrapped. The decoded bytes are rearranged by mode: left as
                ' they are in trial mode, passed through SwapBytes in standard mode, fully
                ' reversed in pro mode.
                Dim keyData As Byte() = Convert.FromBase64String(value)
                If Not ArrayUtil.IsNullOrEmpty(keyData) Then
                    If Not IsTrialMode Then
                        If IsStandardMode Then
                            ArrayUtil.SwapBytes(keyData)
                        ElseIf IsProMode Then
                            Array.Reverse(keyData)
                        End If
                    End If

                    ' KeyBytes and KeyText change only when decoding yields at least one byte.
                    KeyBytes = keyData
                    KeyText = value
                End If

                If Not Validate2() Then ' Not yet loaded 
                    ResetState()
                End If

            Catch exp As System.Exception
                KeyBytes = Nothing
                Throw New System.Exception("The encryption key provided is invalid.", exp)
            End Try
        End Set

    End Property

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Sub ResetProvider()
        ' Reading Attempts creates the tracker on first use, so this works before any other trial
        ' call.
        Attempts.ApplyPending()
    End Sub

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig)> _
 Public Function IsActivated3() As Boolean
        ' Validate2 runs for its effect on State and Flags, and its return value is ignored. Any
        ' State other than Unlicensed counts as activated. Otherwise the Activated flag alone
        ' decides.
        Validate2() ' Load up our settings so we know what config we can use
        If State <> LicenseState.Unlicensed Then
            Return True
        End If

        Return ((Flags And StatusFlags.Activated) = StatusFlags.Activated)
    End Function

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig)> _
    Public Function IsTrial() As Boolean
        ' Going through HostContext may run Validate first, via RefreshState.
        Return ((HostContext And LicenseHost.Trial) = LicenseHost.Trial)
    End Function

#End Region

#Region " Encryption "

    Public Property ActivationMode() As ResetMode
        Get
            ' Activation selects the Encrypt and Decrypt formats, so both sides of an exchange
            ' must use the same mode.
            Return Activation
        End Get
        Set(ByVal value As ResetMode)
            Activation = value
        End Set
    End Property

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig)> _
    Public Function Encrypt(ByVal text As String) As String
        ' NoEncryption returns the input unchanged, Nothing included. Every other mode turns
        ' Nothing or empty text into String.Empty.
        If Activation = ResetMode.NoEncryption Then
            Return text
        End If

        If ArrayUtil.IsNullOrEmpty(text) Then
            Return String.Empty
        End If

        Dim plainBytes As Byte()
        plainBytes = System.Text.Encoding.UTF8.GetBytes(text)

        ' Mode 0 builds a packet from a 40-byte hash of the UTF-8 bytes followed by the
        ' block-cipher output under KeyBytes, then Base64-encodes it. Decrypt relies on the hash
        ' coming first and being exactly 40 bytes.
        If CInt(Activation) = 0 Then
            Dim cipherBytes As Byte()
            Dim hashBytes As Byte()
            hashBytes = CryptoUtil.ComputeHash(plainBytes, 40)
            cipherBytes = BlockCipher.EncryptBlock(plainBytes, KeyBytes)
            Dim packet As Byte()
            packet = ArrayUtil.Concat(New Byte()() {hashBytes, cipherBytes})
            'This sends the byte() to be Converted to and returned as a Base64String
            Return System.Convert.ToBase64String(packet)
        Else
            ' Other modes mask the bytes in place with ApplyMask and Base64 the result. Decrypt
            ' reverses this with the same call on the decoded bytes.
            ArrayUtil.ApplyMask(plainBytes)
            'This sends the byte() to be Converted to and returned as a Base64String
            Return System.Convert.ToBase64String(plainBytes)
        End If
    End Function

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig)> _
    Public Function Decrypt(ByVal text As String) As String
        If Activation = ResetMode.NoEncryption Then
            Return text
        End If

        If ArrayUtil.IsNullOrEmpty(text) Then
            Return String.Empty
        End If

        Dim result As String = Nothing
        Dim packetBytes As Byte()
        'Returns the byte() representation of the base64string
        packetBytes = System.Convert.FromBase64String(text)
        If CInt(Activation) = 0 Then
            Dim hashBytes As Byte()
            Dim cipherBytes As Byte()
            ' The first 40 bytes are taken as the stored hash and the rest as cipher text. The
            ' plain text is returned only when its recomputed hash matches. Otherwise the result
            ' is Nothing, which Activate2 treats as failure.
            ArrayUtil.Split(packetBytes, hashBytes, cipherBytes, 40)
            Dim plainBytes As Byte()
            plainBytes = BlockCipher.DecryptBlock(cipherBytes, KeyBytes)
            Dim checkBytes As Byte()
            checkBytes = CryptoUtil.ComputeHash(plainBytes, 40)
            If ArrayUtil.CompareBytes(hashBytes, 0, checkBytes, 0, 40) Then
                result = System.Text.Encoding.UTF8.GetString(plainBytes, 0, plainBytes.Length)
            End If
            Return result
        Else
            ArrayUtil.ApplyMask(packetBytes)
            Return System.Text.Encoding.UTF8.GetString(packetBytes, 0, packetBytes.Length)
        End If
    End Function

    Friend Shared Function IsValidKey(ByVal key As String) As Boolean
        If (key Is Nothing) Then
            Return False
        End If
        ' Every '=' and '%' is removed before the length test. A 22-character key with two
        ' trailing '=' therefore counts as 20 characters. The key is valid only when DecodeKey
        ' also returns bytes.
        key = key.Replace("=", String.Empty)
        key = key.Replace("%", String.Empty)

        If (key.Length <> 20) Then
            Return False
        End If
        Dim keyData As Byte()
        keyData = ArrayUtil.DecodeKey(key)
        If (keyData Is Nothing) Then
            Return False
        End If
        Return True
    End Function

    Public Shared Function IsValidLicenseKey(ByVal key As String) As Boolean
        Return IsValidKey(key)
    End Function


    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig)> _
    Public Function HasFeature(ByVal mask As EventMask, ByVal orHigher As Boolean) As Boolean
        ' A manager not yet initialized is validated first. If that fails, no feature is reported.
        If Not IsInitialized Then
            If Not Validate2() Then
                Return False
            End If
        End If

        ' For example, Attributes 6 and mask 2 give 6 And 2 = 2, so the result is True. With
        ' Attributes 4 and mask 3, 4 And 3 = 0, and only orHigher makes it True, since 4 > 3.
        ' Attributes 0 always gives False.
        If Attributes = 0 Then
            Return False
        ElseIf (Attributes And mask) = mask Then
            Return True
        ElseIf orHigher Then
            Return (Attributes > mask)
        End If
        Return False
    End Function

#End Region


#Region " New WriteProtect Bitfield Methods "

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig)> _
    Public Function HasFeature(ByVal location As Integer) As Boolean
        ' orHigher defaults to False, so only the exact location is tested.
        Return HasFeature(location, False)
    End Function

    ' Check to see if this area of memory has been write-protected.
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig)> _
    Public Function HasFeature(ByVal location As Integer, ByVal orHigher As Boolean) As Boolean
        If Not (IsInitialized) Then
            If Not (Me.Validate2()) Then
                Return False
            End If
        End If

        ' With no attribute bytes loaded, every location reports False.
        If (AttributeBytes Is Nothing) Then
            Return False
        End If
        Try
            ' adjust for the fact that we start with address 8 (user defined)
            location -= 8
            ' These are kept in the byte array, 4 locations per byte, starting with the lowest order bits
            Dim byteIndex As Integer = (location \ 4)
            ' Worked example: location 13 becomes 5, giving byteIndex 1 and subShift 1. The test
            ' below then checks AttributeBytes(1) against &H3 << 1, which is 6.
            Dim subShift As Integer = location Mod 4
            ' An index past the end returns False. A negative index throws, and the empty Catch
            ' turns that into False as well.
            If (byteIndex >= AttributeBytes.Length) Then
                Return False
            End If

            If (((AttributeBytes(byteIndex)) And (&H3 << (subShift And &H3))) > 0) Then
                Return (True)
            End If
            Dim sourceMask As Integer
            If (orHigher) Then
                ' With orHigher, the location counts as set in two cases: the byte is larger than
                ' 1 << subShift, or any byte after byteIndex is nonzero. For subShift 1 the
                ' threshold is 2, so a byte value of 3 passes.
                sourceMask = (1 << (subShift And &H3))
                ' then verify that all higher values are zero
                If (AttributeBytes(byteIndex) > (sourceMask)) Then
                    Return (True)
                End If
                For n As Integer = (byteIndex + 1) To AttributeBytes.Length - 1 Step +1
                    If (AttributeBytes(n) <> 0) Then
                        Return (True)
                    End If
                Next
            End If
        Catch
        End Try
        Return (False)
    End Function
#End Region

#Region " Activation "

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig)> _
    Public Function Activate2(ByVal licenseKey As String, ByVal note As String) As Boolean
        ' A Nothing licenseKey throws, while a Nothing note is sent as an empty string. The names
        ' and values arrays are parallel, four entries each, and the key and note are encrypted.
        If licenseKey Is Nothing Then
            Throw New ArgumentNullException(StringResources.ReadString(43860))
        End If
        If note Is Nothing Then
            note = String.Empty
        End If

        Dim result As Boolean = False
        Dim names As String()
        Dim values As String()
        Dim response As String
        Try
            names = New String() {StringResources.ReadString(43860), StringResources.ReadString(41846), StringResources.ReadString(41729), StringResources.ReadString(38944)}
            values = New String() {Encrypt(licenseKey), Encrypt(note), GetMachineCodeString(), ClientVersion}
            response = SendRequest(StringResources.ReadString(43883), names, values)
            ' Success means the decrypted reply is non-empty, and that reply is kept in
            ' ActivationPayload. A Nothing from a failed hash check leaves the result False. Any
            ' exception also leaves it False and is stored under ActivationFailed.
            response = Decrypt(response)
            If response IsNot Nothing Then
                If response.Length > 0 Then
                    ActivationPayload = response
                    Return True
                End If
            End If
        Catch ex As System.Exception
            Errors(LicenseHost.ActivationFailed) = ex
        End Try
        Return result
    End Function

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig)> _
    Public Function GetLicensee(ByVal licenseKey As String) As String
        ' Only the encrypted key and ClientVersion are sent, and the decrypted reply is returned
        ' as it is. Any exception is recorded under LicenseeLookupFailed, and Nothing is returned.
        If licenseKey Is Nothing Then
            Throw New ArgumentNullException(StringResources.ReadString(43860))
        End If

        Dim result As String = Nothing
        Dim names As String()
        Dim values As String()
        Dim response As String
        Dim licensee As String
        Try
            names = New String() {StringResources.ReadString(43860), StringResources.ReadString(38944)}
            values = New String() {Encrypt(licenseKey), ClientVersion}
            response = SendRequest(StringResources.ReadString(43926), names, values)
            licensee = Decrypt(response)
        Catch ex As System.Exception
            Errors(LicenseHost.LicenseeLookupFailed) = ex
            Return result
        End Try
        Return licensee
    End Function

#End Region

End Class
