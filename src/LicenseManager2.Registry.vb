' Keeps registration markers and license bytes in the Windows registry and runs license checks
' against a remote service, using validation, hashing, encryption and request members of the rest
' of the partial class. Every registry path tries HKEY_CLASSES_ROOT first and then
' HKEY_CURRENT_USER, under prefixes from StringResources, with key names derived from ProductId.
' DecryptLicenseData and SaveLicense both hash license bytes with KeyBytes and then scramble the
' result, so text built by one can be checked by the other. Most methods swallow exceptions and
' return a fallback from EmbeddedData, or record the exception in Errors.
Option Strict On

Partial Public Class LicenseManager2

    ''' <summary>
    ''' Validate2 runs first, so a validation exception skips registration entirely. If
    ''' EnsureRegistered reports failure, the result is Nothing without an error being recorded.
    ''' Exceptions from Validate2 or the cached-id step are stored in Errors under a LicenseHost
    ''' slot read from EmbeddedData. DecryptLicenseData catches its own failures, so those also
    ''' return Nothing here but are never recorded.
    ''' </summary>
    Public Function TryGetLicense() As String
        Try
            Validate2()
            If EnsureRegistered() Then
                Return DecryptLicenseData()
            End If
        Catch ex As Exception
            Errors(CType(EmbeddedData.ReadInt32(27507), LicenseHost)) = ex
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The hash input and the output parts are jagged arrays whose lengths and slot positions come
    ''' from EmbeddedData. Any change to the slot order, the hash seed or the Scramble step also has
    ''' to be made in SaveLicense, or text built here will fail its checksum comparison there.
    ''' </summary>
    Friend Function DecryptLicenseData() As String
        Try
            Dim hashInput As Byte()() = New Byte(EmbeddedData.ReadInt32(27511) - 1)() {}
            hashInput(EmbeddedData.ReadInt32(27515)) = LicenseBytes2
            hashInput(EmbeddedData.ReadInt32(27519)) = KeyBytes
            Dim hashed() As Byte = CryptoUtil.ComputeHash(hashInput, CUInt(EmbeddedData.ReadInt32(27523) And &HFFFFFFFFL))
            hashed = ArrayUtil.Scramble(hashed)
            Dim parts As Byte()() = New Byte(EmbeddedData.ReadInt32(27527) - 1)() {}
            parts(EmbeddedData.ReadInt32(27531)) = hashed
            parts(EmbeddedData.ReadInt32(27535)) = LicenseBytes2
            ' Concat joins the parts in array order, so the slot indices above decide whether the
            ' scrambled hash comes before or after LicenseBytes2 in the text.
            Dim combined() As Byte = ArrayUtil.Concat(parts)
            Dim licenseText As String = ArrayUtil.BytesToString(combined)
            ' The separator comes from StringResources, and the group size and boolean flag come
            ' from EmbeddedData. Any exception in this method, including one from formatting,
            ' makes it return Nothing.
            licenseText = ArrayUtil.FormatGroups(licenseText, StringResources.ReadString(487), EmbeddedData.ReadInt32(27539), EmbeddedData.ReadInt32(27543) <> 0)
            Return licenseText
        Catch
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Parses license text back to bytes, splits off a checksum and a payload, and rehashes the
    ''' payload with KeyBytes. Object state changes only when the recomputed bytes match the
    ''' checksum.
    ''' </summary>
    Friend Function SaveLicense(ByVal licenseText As String) As Boolean
        Dim data() As Byte
        Dim checksum() As Byte
        Dim payload() As Byte
        Dim computed() As Byte
        Try
            data = ArrayUtil.StringToBytes(licenseText)
            ' The checksum length, source offset and copy count all come from EmbeddedData. If the
            ' text yields fewer bytes than needed, BlockCopy throws and the catch returns the
            ' fallback result.
            checksum = New Byte(EmbeddedData.ReadInt32(27547) - 1) {}
            Buffer.BlockCopy(data, EmbeddedData.ReadInt32(27551), checksum, EmbeddedData.ReadInt32(27555), EmbeddedData.ReadInt32(27559))
            ' The payload size is the total length minus a fixed count. If data is two or more
            ' bytes shorter than that count, the array bound is below -1, the allocation throws,
            ' and the method falls to the catch.
            payload = New Byte(data.Length - EmbeddedData.ReadInt32(27563) - 1) {}
            Buffer.BlockCopy(data, EmbeddedData.ReadInt32(27567), payload, EmbeddedData.ReadInt32(27571), payload.Length)
            Dim hashInput As Byte()() = New Byte(EmbeddedData.ReadInt32(27575) - 1)() {}
            hashInput(EmbeddedData.ReadInt32(27579)) = payload
            hashInput(EmbeddedData.ReadInt32(27583)) = KeyBytes
            computed = CryptoUtil.ComputeHash(hashInput, CUInt(EmbeddedData.ReadInt32(27587) And &HFFFFFFFFL))
            computed = ArrayUtil.Scramble(computed)
            ' On a mismatch the method returns before LoadFromBuffer runs, so ProductId, Status
            ' and State keep their previous values.
            If Not ArrayUtil.CompareBytes(checksum, EmbeddedData.ReadInt32(27591), computed, EmbeddedData.ReadInt32(27595), checksum.Length) Then
                Return EmbeddedData.ReadInt32(27599) <> 0
            End If
            ' These assignments run only after the payload has passed the checksum, and they run
            ' in this order. ProductId is cleared after loading, so anything LoadFromBuffer put
            ' there is overwritten. CachedId is not reset.
            LoadFromBuffer(payload)
            ProductId = String.Empty
            Status = CType(EmbeddedData.ReadInt32(27603), LicenseHost)
            State = CType(EmbeddedData.ReadInt32(27607), LicenseState)
            Return EmbeddedData.ReadInt32(27611) <> 0
        Catch
        End Try
        Return EmbeddedData.ReadInt32(27615) <> 0
    End Function

    ''' <summary>
    ''' ProductId is prefixed to value before ComputeId, so the same value gives different ids for
    ''' different products.
    ''' </summary>
    Public Overloads Function BuildProtectedValue(ByVal value As String) As String
        Return ArrayUtil.ComputeId(ProductId & value)
    End Function

    ''' <summary>
    ''' The id is computed only while CachedId is Nothing. After that, later changes to ProductId do
    ''' not change the registry key name used by IsRegistered, EnsureRegistered or Unregister.
    ''' </summary>
    Private Sub EnsureCachedId()
        If CachedId Is Nothing Then
            CachedId = ArrayUtil.ComputeId(ProductId, EmbeddedData.ReadInt32(27619) <> 0)
        End If
    End Sub

    ''' <summary>
    ''' Returns true when the key is found in either hive. An exception from computing the id yields
    ''' the EmbeddedData fallback.
    ''' </summary>
    Friend Function IsRegistered() As Boolean
        Try
            EnsureCachedId()
            Return RegistryKeyExists(CachedId)
        Catch
        End Try
        Return EmbeddedData.ReadInt32(27623) <> 0
    End Function

    ''' <summary>
    ''' Opens read-only and closes at once, so only the key's existence matters. A failure or miss
    ''' in HKEY_CLASSES_ROOT is swallowed so that HKEY_CURRENT_USER is still tried.
    ''' </summary>
    Public Overridable Function RegistryKeyExists(ByVal keyName As String) As Boolean
        Try
            Dim rootKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(StringResources.ReadString(44197) & keyName)
            If Not rootKey Is Nothing Then
                rootKey.Close()
                Return EmbeddedData.ReadInt32(27627) <> 0
            End If
        Catch
        End Try
        Try
            Dim userKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(StringResources.ReadString(44210) & keyName)
            If Not userKey Is Nothing Then
                userKey.Close()
                Return EmbeddedData.ReadInt32(27631) <> 0
            End If
        Catch
        End Try
        Return EmbeddedData.ReadInt32(27635) <> 0
    End Function

    Friend Function EnsureRegistered() As Boolean
        EnsureCachedId()
        Return CreateRegistryKey(CachedId)
    End Function

    ''' <summary>
    ''' CreateSubKey opens the key if it already exists, so repeated calls are harmless. If writing
    ''' under HKEY_CLASSES_ROOT throws, for example when access is denied, the HKEY_CURRENT_USER
    ''' path is tried instead.
    ''' </summary>
    Public Overridable Function CreateRegistryKey(ByVal keyName As String) As Boolean
        Try
            Dim rootKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(StringResources.ReadString(44197) & keyName)
            If Not rootKey Is Nothing Then
                rootKey.Close()
                Return EmbeddedData.ReadInt32(27639) <> 0
            End If
        Catch
        End Try
        Try
            Dim userKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(StringResources.ReadString(44210) & keyName)
            If Not userKey Is Nothing Then
                userKey.Close()
                Return EmbeddedData.ReadInt32(27643) <> 0
            End If
        Catch
        End Try
        Return EmbeddedData.ReadInt32(27647) <> 0
    End Function

    ''' <summary>
    ''' Deletes the markers named by the cached id. An exception while computing that id returns the
    ''' EmbeddedData fallback.
    ''' </summary>
    Public Function Unregister() As Boolean
        Try
            EnsureCachedId()
            Return DeleteRegistryKeys(CachedId)
        Catch
        End Try
        Return EmbeddedData.ReadInt32(27651) <> 0
    End Function

    ''' <summary>
    ''' Both hives are attempted independently, and a throw in one does not stop the other. Each
    ''' flag keeps its EmbeddedData start value unless its DeleteSubKey call returns normally.
    ''' </summary>
    Public Overridable Function DeleteRegistryKeys(ByVal keyName As String) As Boolean
        Dim rootDeleted As Boolean = EmbeddedData.ReadInt32(27655) <> 0
        Dim userDeleted As Boolean = EmbeddedData.ReadInt32(27659) <> 0
        Try
            Microsoft.Win32.Registry.ClassesRoot.DeleteSubKey(StringResources.ReadString(44197) & keyName, EmbeddedData.ReadInt32(27663) <> 0)
            rootDeleted = EmbeddedData.ReadInt32(27667) <> 0
        Catch
        End Try
        Try
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKey(StringResources.ReadString(44210) & keyName, EmbeddedData.ReadInt32(27671) <> 0)
            userDeleted = EmbeddedData.ReadInt32(27675) <> 0
        Catch
        End Try
        ' When rootDeleted holds, the result is an EmbeddedData value. Otherwise the result is
        ' whatever userDeleted holds.
        Return If(rootDeleted, EmbeddedData.ReadInt32(27679) <> 0, userDeleted)
    End Function

    ''' <summary>
    ''' Sends ClientVersion under one field name. The response is discarded, so the caller only
    ''' learns whether an exception occurred, which is returned instead of thrown.
    ''' </summary>
    Public Function RunSetupCommand() As Exception
        Dim result As Exception = Nothing
        Try
            Dim names As String() = New String(EmbeddedData.ReadInt32(27683) - 1) {}
            names(EmbeddedData.ReadInt32(27687)) = StringResources.ReadString(38944)
            Dim values As String() = New String(EmbeddedData.ReadInt32(27691) - 1) {}
            values(EmbeddedData.ReadInt32(27695)) = ClientVersion
            Dim response As String = SendRequest(StringResources.ReadString(44257), names, values)
        Catch ex As Exception
            result = ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Sends the encrypted ProductId, the Base64 machine code and ClientVersion as parallel
    ''' name/value arrays. The reply is decrypted and passed to Boolean.Parse, so any text other
    ''' than True or False (case-insensitive, surrounding whitespace ignored) throws and is recorded
    ''' in Errors. An empty reply, before or after decryption, gives the fallback.
    ''' </summary>
    Public Function ValidateMachineLicense() As Boolean
        Try
            Dim nameList As String() = New String(EmbeddedData.ReadInt32(27699) - 1) {}
            nameList(EmbeddedData.ReadInt32(27703)) = StringResources.ReadString(41706)
            nameList(EmbeddedData.ReadInt32(27707)) = StringResources.ReadString(41729)
            nameList(EmbeddedData.ReadInt32(27711)) = StringResources.ReadString(38944)
            Dim names As String() = nameList
            Dim valueList As String() = New String(EmbeddedData.ReadInt32(27715) - 1) {}
            valueList(EmbeddedData.ReadInt32(27719)) = Encrypt(ProductId)
            valueList(EmbeddedData.ReadInt32(27723)) = Convert.ToBase64String(GetLocalMachineCode())
            valueList(EmbeddedData.ReadInt32(27727)) = ClientVersion
            Dim values As String() = valueList
            Dim response As String = SendRequest(StringResources.ReadString(44294), names, values)
            If Not ArrayUtil.IsNullOrEmpty(response) Then
                response = Decrypt(response)
                If Not ArrayUtil.IsNullOrEmpty(response) Then
                    Return Boolean.Parse(response)
                End If
            End If
        Catch ex As Exception
            Errors(CType(EmbeddedData.ReadInt32(27731), LicenseHost)) = ex
        End Try
        Return EmbeddedData.ReadInt32(27735) <> 0
    End Function

    ''' <summary>
    ''' Sends the same three fields as ValidateMachineLicense to a different endpoint string, and
    ''' handles the reply and errors the same way.
    ''' </summary>
    Public Function ValidateUserLicense() As Boolean
        Try
            Dim nameList As String() = New String(EmbeddedData.ReadInt32(27739) - 1) {}
            nameList(EmbeddedData.ReadInt32(27743)) = StringResources.ReadString(41706)
            nameList(EmbeddedData.ReadInt32(27747)) = StringResources.ReadString(41729)
            nameList(EmbeddedData.ReadInt32(27751)) = StringResources.ReadString(38944)
            Dim names As String() = nameList
            Dim valueList As String() = New String(EmbeddedData.ReadInt32(27755) - 1) {}
            valueList(EmbeddedData.ReadInt32(27759)) = Encrypt(ProductId)
            valueList(EmbeddedData.ReadInt32(27763)) = Convert.ToBase64String(GetLocalMachineCode())
            valueList(EmbeddedData.ReadInt32(27767)) = ClientVersion
            Dim values As String() = valueList
            Dim response As String = SendRequest(StringResources.ReadString(44321), names, values)
            If Not ArrayUtil.IsNullOrEmpty(response) Then
                response = Decrypt(response)
                If Not ArrayUtil.IsNullOrEmpty(response) Then
                    Return Boolean.Parse(response)
                End If
            End If
        Catch ex As Exception
            Errors(CType(EmbeddedData.ReadInt32(27771), LicenseHost)) = ex
        End Try
        Return EmbeddedData.ReadInt32(27775) <> 0
    End Function

    ''' <summary>
    ''' The decrypted reply must be a Windows file time. FromFileTime converts it to local time,
    ''' which is then compared with DateTime.Now. For example, a reply that maps to 10:00 while the
    ''' local clock reads 12:30 gives -2.5 hours, and its absolute value of 2.5 is tested against
    ''' the EmbeddedData threshold. A non-numeric reply makes Long.Parse throw, and the exception is
    ''' recorded.
    ''' </summary>
    Private Function IsWithinTimeWindow() As Boolean
        Try
            Dim nameList As String() = New String(EmbeddedData.ReadInt32(27779) - 1) {}
            nameList(EmbeddedData.ReadInt32(27783)) = StringResources.ReadString(38944)
            Dim names As String() = nameList
            Dim valueList As String() = New String(EmbeddedData.ReadInt32(27787) - 1) {}
            valueList(EmbeddedData.ReadInt32(27791)) = ClientVersion
            Dim values As String() = valueList
            Dim response As String = SendRequest(StringResources.ReadString(44350), names, values)
            If Not ArrayUtil.IsNullOrEmpty(response) Then
                response = Decrypt(response)
                If Not ArrayUtil.IsNullOrEmpty(response) Then
                    Dim fileTime As Long = Long.Parse(response)
                    Dim serverTime As DateTime = DateTime.FromFileTime(fileTime)
                    Dim difference As TimeSpan = serverTime - DateTime.Now
                    If Math.Abs(difference.TotalHours) <= EmbeddedData.ReadDouble(27795) Then
                        Return EmbeddedData.ReadInt32(27803) <> 0
                    End If
                End If
            End If
        Catch ex As Exception
            Errors(CType(EmbeddedData.ReadInt32(27807), LicenseHost)) = ex
        End Try
        Return EmbeddedData.ReadInt32(27811) <> 0
    End Function

    ''' <summary>
    ''' Reads and writes ClientVersion, the same field that the remote requests send. Assigning
    ''' Nothing stores an empty string instead.
    ''' </summary>
    Public Property LicenseOwner() As String
        Get
            Return ClientVersion
        End Get
        Set(ByVal Value As String)
            ClientVersion = Value
            If ClientVersion Is Nothing Then ClientVersion = String.Empty
        End Set
    End Property

    ''' <summary>
    ''' Reads the key's default value. A missing key, or a value that is not a byte array, gives
    ''' Nothing. Using disposes the key even when it is returned empty.
    ''' </summary>
    Protected Friend Overridable Function ReadStoredBytes() As Byte()
        Using licenseKey As Microsoft.Win32.RegistryKey = Me.OpenLicenseKey(EmbeddedData.ReadInt32(27815) <> 0)
            If Not licenseKey Is Nothing Then
                Dim value As Object = licenseKey.GetValue(Nothing)
                Return TryCast(value, Byte())
            End If
        End Using
        Return Nothing
    End Function

    Protected Friend Overridable Sub WriteStoredBytes(ByVal data() As Byte)
        Using licenseKey As Microsoft.Win32.RegistryKey = Me.OpenLicenseKey(EmbeddedData.ReadInt32(27819) <> 0)
            If Not licenseKey Is Nothing Then
                licenseKey.SetValue(Nothing, data)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The key id hashes ProductId plus a resource suffix, so it differs from OpenSecondaryKey,
    ''' which hashes ProductId alone. The writable flag for OpenSubKey comes from EmbeddedData. A
    ''' failure in either hive is swallowed, so the result may be Nothing.
    ''' </summary>
    Private Function OpenLicenseKey(ByVal create As Boolean) As Microsoft.Win32.RegistryKey
        Dim keyId As String = ArrayUtil.ComputeId(ProductId & StringResources.ReadString(44377))
        Dim registryKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            If create Then
                registryKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(StringResources.ReadString(44197) & keyId & StringResources.ReadString(42939))
            Else
                registryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(StringResources.ReadString(44197) & keyId & StringResources.ReadString(42939), EmbeddedData.ReadInt32(27823) <> 0)
            End If
        Catch
        End Try
        If registryKey Is Nothing Then
            Try
                If create Then
                    registryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(StringResources.ReadString(44210) & keyId & StringResources.ReadString(42939))
                Else
                    registryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(StringResources.ReadString(44210) & keyId & StringResources.ReadString(42939), EmbeddedData.ReadInt32(27827) <> 0)
                End If
            Catch
            End Try
        End If
        Return registryKey
    End Function

    Protected Friend Overridable Function ReadSecondaryBytes() As Byte()
        Using secondaryKey As Microsoft.Win32.RegistryKey = Me.OpenSecondaryKey(EmbeddedData.ReadInt32(27831) <> 0)
            If Not secondaryKey Is Nothing Then
                Dim value As Object = secondaryKey.GetValue(Nothing)
                Return TryCast(value, Byte())
            End If
        End Using
        Return Nothing
    End Function

    Protected Friend Overridable Sub WriteSecondaryBytes(ByVal data() As Byte)
        Using secondaryKey As Microsoft.Win32.RegistryKey = Me.OpenSecondaryKey(EmbeddedData.ReadInt32(27835) <> 0)
            If Not secondaryKey Is Nothing Then
                secondaryKey.SetValue(Nothing, data)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Unlike OpenLicenseKey, the HKEY_CURRENT_USER attempt here is not inside a Try. Its
    ''' exceptions therefore reach ReadSecondaryBytes and WriteSecondaryBytes callers.
    ''' </summary>
    Private Function OpenSecondaryKey(ByVal create As Boolean) As Microsoft.Win32.RegistryKey
        Dim keyId As String = ArrayUtil.ComputeId(ProductId)
        Dim registryKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            If create Then
                registryKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(StringResources.ReadString(44197) & keyId & StringResources.ReadString(42939))
            Else
                registryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(StringResources.ReadString(44197) & keyId & StringResources.ReadString(42939), EmbeddedData.ReadInt32(27839) <> 0)
            End If
        Catch
        End Try
        If registryKey Is Nothing Then
            If create Then
                registryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(StringResources.ReadString(44210) & keyId & StringResources.ReadString(42939))
            Else
                registryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(StringResources.ReadString(44210) & keyId & StringResources.ReadString(42939), EmbeddedData.ReadInt32(27843) <> 0)
            End If
        End If
        Return registryKey
    End Function

    ''' <summary>
    ''' The getter calls Validate2 for its effects on object state and returns Hash whatever the
    ''' validation result is.
    ''' </summary>
    Public Property LicenseKey2() As String
        Get
            Dim isValid As Boolean = Me.Validate2()
            Return Hash
        End Get
        Set(ByVal Value As String)
            ' The setter requires initialization. When Hash is longer than an EmbeddedData length,
            ' mask bits are ORed into Flags. Otherwise, including when Hash is Nothing, Flags is
            ' ANDed with a second mask to clear bits.
            If Not IsInitialized Then Throw New InvalidOperationException(StringResources.ReadString(40016))
            Hash = Value
            If Not Hash Is Nothing AndAlso Hash.Length > EmbeddedData.ReadInt32(27847) Then
                Flags = Flags Or CType(CUInt(EmbeddedData.ReadInt32(27851) And &HFFFFFFFFL), StatusFlags)
            Else
                Flags = Flags And CType(CUInt(EmbeddedData.ReadInt32(27855) And &HFFFFFFFFL), StatusFlags)
            End If
        End Set
    End Property

End Class
