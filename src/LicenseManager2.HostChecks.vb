' Guards licensed use of a host in three ways: identity and strong-name checks on a loaded
' assembly and on this class's own assembly, trial-use counting driven by timer callbacks, and
' activation and restore exchanges with a server. Status is a LicenseHost flag set that most
' methods OR bits into. Failures are stored in Errors, keyed by a LicenseHost value, instead of
' being thrown. Attempts and Monitor build their helpers lazily through overridable factory
' methods. Check results come from EmbeddedData reads rather than literal True or False.
Imports System.Reflection

Partial Public Class LicenseManager2

    ''' <summary>
    ''' Raised by OnAttemptsChanged after the trial-start timer is stopped and a Status bit is
    ''' added.
    ''' </summary>
    Public Event Validated As EventHandler
    ''' <summary>
    ''' Raised by OnCounterTick once the accumulated use count reaches GraceDaysValue.
    ''' </summary>
    Public Event LockedOut As EventHandler

    ''' <summary>
    ''' Compares LoadedAssembly's name with AssemblyId through MatchAssemblyName. Any exception,
    ''' including the one thrown when no assembly is loaded, is recorded in Errors and replaced by
    ''' the EmbeddedData fallback result.
    ''' </summary>
    Friend Overridable Function CheckAssemblyIdentity() As Boolean
        Dim name As AssemblyName
        Dim result As Boolean
        Try
            ' ReleaseResources runs on every call before the null check, so it runs even when the
            ' check then fails.
            ReleaseResources()
            If LoadedAssembly Is Nothing Then
                ' Throwing sends the missing-assembly case through the same catch block as any
                ' other failure, so it too is recorded in Errors.
                Throw New Exception(StringResources.ReadString(41165))
            End If
            name = LoadedAssembly.GetName()
            result = MatchAssemblyName(name)
        Catch ex As Exception
            Errors(CType(EmbeddedData.ReadInt32(25195), LicenseHost)) = ex
            Return EmbeddedData.ReadInt32(25199) <> 0
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Compares the name part by part, each part only when its AssemblyFlags bit is set: simple
    ''' name, major, minor, build, revision, then public key token. The first enabled part that
    ''' differs returns at once, and later parts are not compared. If none differs, the final read
    ''' decides the result. Example: with only the major-version bit set, names that differ only in
    ''' minor version reach the final read.
    ''' </summary>
    Friend Function MatchAssemblyName(ByVal name As AssemblyName) As Boolean
        If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(25203)) <> 0 Then
            If name.Name <> AssemblyId.Name Then
                Return EmbeddedData.ReadInt32(25207) <> 0
            End If
        End If
        If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(25211)) <> 0 Then
            If name.Version.Major <> AssemblyId.Version.Major Then
                Return EmbeddedData.ReadInt32(25215) <> 0
            End If
        End If
        If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(25219)) <> 0 Then
            If name.Version.Minor <> AssemblyId.Version.Minor Then
                Return EmbeddedData.ReadInt32(25223) <> 0
            End If
        End If
        If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(25227)) <> 0 Then
            If name.Version.Build <> AssemblyId.Version.Build Then
                Return EmbeddedData.ReadInt32(25231) <> 0
            End If
        End If
        If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(25235)) <> 0 Then
            If name.Version.Revision <> AssemblyId.Version.Revision Then
                Return EmbeddedData.ReadInt32(25239) <> 0
            End If
        End If
        If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(25243)) <> 0 Then
            ' Both offsets and the single length shared by the two tokens come from EmbeddedData.
            If Not ArrayUtil.CompareBytes(name.GetPublicKeyToken(), EmbeddedData.ReadInt32(25247), AssemblyId.GetPublicKeyToken(), EmbeddedData.ReadInt32(25251), EmbeddedData.ReadInt32(25255)) Then
                Return EmbeddedData.ReadInt32(25259) <> 0
            End If
        End If
        Return EmbeddedData.ReadInt32(25263) <> 0
    End Function

    ''' <summary>
    ''' Requires LoadedAssembly to be present and to carry a non-empty public key. It then derives a
    ''' file path from its CodeBase and passes it to VerifyAssemblyFile. A missing assembly or key
    ''' throws into the catch, which records the error and returns the fallback.
    ''' </summary>
    Friend Overridable Function CheckStrongName() As Boolean
        Dim key As Byte()
        Dim path As String
        Dim result As Boolean
        Try
            ReleaseResources()
            If LoadedAssembly Is Nothing Then
                Throw New Exception(StringResources.ReadString(41345))
            End If
            key = LoadedAssembly.GetName().GetPublicKey()
            If ArrayUtil.IsNullOrEmpty(key) Then
                Throw New Exception(StringResources.ReadString(41551))
            End If
            path = LoadedAssembly.GetName().CodeBase
            ' VerifySelf applies the same two Replace steps, so a change to the path handling
            ' belongs in both places.
            path = path.Replace(StringResources.ReadString(41610), String.Empty)
            path = path.Replace(StringResources.ReadString(41625), StringResources.ReadString(41628))
            result = VerifyAssemblyFile(path)
        Catch ex As Exception
            Errors(CType(EmbeddedData.ReadInt32(25267), LicenseHost)) = ex
            Return EmbeddedData.ReadInt32(25271) <> 0
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Maps whether Type.GetType resolves the named type to 1 or 0, then compares that number with
    ''' a value read from EmbeddedData.
    ''' </summary>
    Private Shared Function IsTypeMissing() As Boolean
        Return If(Type.GetType(StringResources.ReadString(41631)) Is Nothing, 1, 0) = EmbeddedData.ReadInt32(25275)
    End Function

    ''' <summary>
    ''' Checks this class's own assembly in order: its simple name must equal a stored string, its
    ''' token must be non-empty and match PublicKey, and its file signature must verify. Each failed
    ''' step returns its own EmbeddedData result. An exception is recorded and falls through to the
    ''' final read.
    ''' </summary>
    Friend Overridable Function VerifySelf() As Boolean
        Try
            Dim asm As Assembly = GetType(LicenseManager2).Assembly
            Dim name As AssemblyName = asm.GetName()
            If name.Name <> StringResources.ReadString(41656) Then
                Return EmbeddedData.ReadInt32(25303) <> 0
            End If
            Dim token As Byte() = name.GetPublicKeyToken()
            If ArrayUtil.IsNullOrEmpty(token) Then
                Return EmbeddedData.ReadInt32(25307) <> 0
            End If
            ' The comparison length is PublicKey.Length, not the token's length.
            If Not ArrayUtil.CompareBytes(token, EmbeddedData.ReadInt32(25311), PublicKey, EmbeddedData.ReadInt32(25315), PublicKey.Length) Then
                Return EmbeddedData.ReadInt32(25319) <> 0
            End If
            Dim path As String = asm.GetName().CodeBase
            path = path.Replace(StringResources.ReadString(41610), String.Empty)
            path = path.Replace(StringResources.ReadString(41625), StringResources.ReadString(41628))
            Return VerifyAssemblyFile(path)
        Catch ex As Exception
            Errors(CType(EmbeddedData.ReadInt32(25323), LicenseHost)) = ex
        End Try
        Return EmbeddedData.ReadInt32(25327) <> 0
    End Function

    ''' <summary>
    ''' Stops the trial-start timer, adds a Status bit and raises Validated. ReleaseResource
    ''' swallows its own errors, so the event is still raised when stopping fails.
    ''' </summary>
    Friend Sub OnAttemptsChanged(ByVal sender As Object, ByVal e As EventArgs)
        ReleaseResource()
        Status = CType(CInt(Status) Or EmbeddedData.ReadInt32(25331), LicenseHost)
        RaiseEvent Validated(Me, EventArgs.Empty)
    End Sub

    Friend Sub OnCounterTick(ByVal sender As Object, ByVal e As EventArgs)
        ' Each tick adds LicenseVersion to TotalUses. Example: with LicenseVersion 1 and
        ' GraceDaysValue 30, the thirtieth tick locks out. Because the test is >=, every later
        ' tick raises LockedOut again, while ReleaseLock then finds LastTimer already cleared.
        Attempts.TotalUses += LicenseVersion
        If Attempts.TotalUses >= GraceDaysValue Then
            ReleaseLock()
            Status = CType(CInt(Status) Or EmbeddedData.ReadInt32(25335), LicenseHost)
            RaiseEvent LockedOut(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Clearing TrialStart after Stop makes repeated calls do nothing. If Stop throws, the error is
    ''' swallowed and TrialStart stays set.
    ''' </summary>
    Private Sub ReleaseResource()
        Try
            If TrialStart IsNot Nothing Then
                TrialStart.Stop()
                TrialStart = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same stop-then-clear pattern as ReleaseResource, applied to LastTimer.
    ''' </summary>
    Private Sub ReleaseLock()
        Try
            If LastTimer IsNot Nothing Then
                LastTimer.Stop()
                LastTimer = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Notifier is closed and cleared. A later call finds Nothing and does nothing.
    ''' </summary>
    Private Sub CloseLicenseStream(ByVal signal As Boolean)
        Try
            If Notifier IsNot Nothing Then
                ' The previous count that Release returns is discarded. It happens only when signal is True and always
                ' before Close.
                If signal Then
                    Dim result As Integer = Notifier.Release(EmbeddedData.ReadInt32(25339))
                End If
                Notifier.Close()
                Notifier = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reading this property can run a full Validate through RefreshState, so it is not a plain
    ''' field read.
    ''' </summary>
    Public Overridable ReadOnly Property HostContext As LicenseHost
        Get
            RefreshState()
            Return Status
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no error is recorded for the state. Each key holds only the latest
    ''' exception, because the recording sites overwrite by key.
    ''' </summary>
    Public Function GetStateError(ByVal state As LicenseHost) As Exception
        If Errors.ContainsKey(state) Then
            Return TryCast(Errors(state), Exception)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Validate runs only while Status equals a stored value. Its result is discarded, so only its
    ''' effect on Status matters.
    ''' </summary>
    Friend Sub RefreshState()
        If CInt(Status) = EmbeddedData.ReadInt32(25343) Then
            Dim result As LicenseHost = Validate()
        End If
    End Sub

    ''' <summary>
    ''' Created on first access through the overridable CreateAttemptCounter and cached in
    ''' QuotaData.
    ''' </summary>
    Friend ReadOnly Property Attempts As TrialTracker
        Get
            If QuotaData Is Nothing Then
                QuotaData = CreateAttemptCounter()
            End If
            Return QuotaData
        End Get
    End Property

    Friend Overridable Function CreateAttemptCounter() As TrialTracker
        Return New TrialTracker(Me)
    End Function

    ''' <summary>
    ''' Created on first access through CreateMonitor and cached in CurrentSession.
    ''' </summary>
    Friend ReadOnly Property Monitor As SettingsStore
        Get
            If CurrentSession Is Nothing Then
                CurrentSession = CreateMonitor()
            End If
            Return CurrentSession
        End Get
    End Property

    Friend Overridable Function CreateMonitor() As SettingsStore
        Return New SettingsStore(Me)
    End Function

    ''' <summary>
    ''' Returns FallbackValue for an empty key or when Integer.Parse throws, since the exception is
    ''' swallowed. A missing setting yields the StringResources default, which is then parsed like a
    ''' stored value. Example: a stored "12" gives 12, while "abc" gives FallbackValue.
    ''' </summary>
    Public Overridable Function ReadIntSetting(ByVal key As String) As Integer
        If ArrayUtil.IsNullOrEmpty(key) Then
            Return FallbackValue
        End If
        Try
            Dim value As String = GetSettingValue(key, StringResources.ReadString(41703))
            If value IsNot Nothing Then
                Return Integer.Parse(value)
            End If
        Catch
        End Try
        Return FallbackValue
    End Function

    ''' <summary>
    ''' The stored setting for key, or defaultValue when there is none.
    ''' </summary>
    Friend Function GetSettingValue(ByVal key As String, ByVal defaultValue As String) As String
        ' Initialize runs on every lookup, before _entries is read.
        Monitor.Initialize()
        Dim value As Object = Monitor._entries(key)
        If value Is Nothing Then
            Return defaultValue
        End If
        Return value.ToString()
    End Function

    ''' <summary>
    ''' True when the file's strong-name signature verifies.
    ''' </summary>
    Friend Shared Function VerifyAssemblyFile(ByVal path As String) As Boolean
        Dim wasVerified As Boolean
        ' Forces verification through the native strong-name API, and succeeds only when the call
        ' returns true and wasVerified is also set.
        Return NativeMethods.StrongNameSignatureVerificationEx(path, True, wasVerified) AndAlso wasVerified
    End Function

    ''' <summary>
    ''' Reads and writes Edition, the value joined to ProductId in activation requests.
    ''' </summary>
    Public Property LicenseKey As String
        Get
            Return Edition
        End Get
        Set(ByVal value As String)
            Edition = value
        End Set
    End Property

    ''' <summary>
    ''' Sets a Status bit, then sends machine details to the server and decrypts the reply. A reply
    ''' equal to a particular LicenseHost name adds another bit. Any other reply is parsed as a
    ''' license with KeyText. If that license passes Validate2, its state is copied in and saved,
    ''' and Unregister is called. Any exception is recorded under its own key.
    ''' </summary>
    Private Sub ActivateLicense()
        Status = CType(CInt(Status) Or EmbeddedData.ReadInt32(25347), LicenseHost)
        Try
            Dim names, values As String()
            Dim response As String
            Dim license As LicenseManager2
            ' SendRequest receives names and values as parallel arrays, so each field name and its
            ' value are written at matching index reads.
            Dim fields As String() = New String(EmbeddedData.ReadInt32(25351) - 1) {}
            fields(EmbeddedData.ReadInt32(25355)) = StringResources.ReadString(41706)
            fields(EmbeddedData.ReadInt32(25359)) = StringResources.ReadString(41729)
            fields(EmbeddedData.ReadInt32(25363)) = StringResources.ReadString(38944)
            names = fields
            Dim data As String() = New String(EmbeddedData.ReadInt32(25367) - 1) {}
            data(EmbeddedData.ReadInt32(25371)) = Encrypt(ProductId & StringResources.ReadString(41703) & Edition)
            data(EmbeddedData.ReadInt32(25375)) = Convert.ToBase64String(GetLocalMachineCode())
            data(EmbeddedData.ReadInt32(25379)) = ClientVersion
            values = data
            response = SendRequest(StringResources.ReadString(41764), names, values)
            If Not ArrayUtil.IsNullOrEmpty(response) Then
                response = Decrypt(response)
                If Not ArrayUtil.IsNullOrEmpty(response) Then
                    If response = CType(EmbeddedData.ReadInt32(25383), LicenseHost).ToString() Then
                        Status = CType(CInt(Status) Or EmbeddedData.ReadInt32(25387), LicenseHost)
                    Else
                        license = New LicenseManager2(response, KeyText)
                        If license IsNot Nothing Then
                            If license.Validate2() Then
                                ' IsLoaded is set around CopyStateFrom and reset right after it.
                                IsLoaded = EmbeddedData.ReadInt32(25391) <> 0
                                CopyStateFrom(license)
                                IsLoaded = EmbeddedData.ReadInt32(25395) <> 0
                                ' Status is assigned outright, so every bit set earlier, including
                                ' the one from the start of this method, is dropped.
                                Status = CType(EmbeddedData.ReadInt32(25399), LicenseHost)
                                ' With AllowOffline, the license is saved only when HasExpiration
                                ' is true. Without it, the license is always saved. The results of
                                ' TrySave and Unregister are ignored.
                                If AllowOffline Then
                                    If HasExpiration Then
                                        Dim saved As Boolean = TrySave()
                                    End If
                                Else
                                    Dim stored As Boolean = TrySave()
                                End If
                                Dim unregistered As Boolean = Unregister()
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Errors(CType(EmbeddedData.ReadInt32(25403), LicenseHost)) = ex
        End Try
    End Sub

    ''' <summary>
    ''' Sends the same request as ActivateLicense but only reports whether the reply decodes to a
    ''' license that passes Validate2. It leaves Status unchanged and does not catch exceptions, so
    ''' callers see them.
    ''' </summary>
    Private Function ValidateStoredLicense() As Boolean
        Dim names, values As String()
        Dim response As String
        Dim license As LicenseManager2
        Dim fields As String() = New String(EmbeddedData.ReadInt32(25407) - 1) {}
        fields(EmbeddedData.ReadInt32(25411)) = StringResources.ReadString(41706)
        fields(EmbeddedData.ReadInt32(25415)) = StringResources.ReadString(41729)
        fields(EmbeddedData.ReadInt32(25419)) = StringResources.ReadString(38944)
        names = fields
        Dim data As String() = New String(EmbeddedData.ReadInt32(25423) - 1) {}
        data(EmbeddedData.ReadInt32(25427)) = Encrypt(ProductId & StringResources.ReadString(41703) & Edition)
        data(EmbeddedData.ReadInt32(25431)) = Convert.ToBase64String(GetLocalMachineCode())
        data(EmbeddedData.ReadInt32(25435)) = ClientVersion
        values = data
        response = SendRequest(StringResources.ReadString(41764), names, values)
        If Not ArrayUtil.IsNullOrEmpty(response) Then
            response = Decrypt(response)
            If Not ArrayUtil.IsNullOrEmpty(response) Then
                license = New LicenseManager2(response, KeyText)
                If license IsNot Nothing Then
                    If license.Validate2() Then
                        Return EmbeddedData.ReadInt32(25439) <> 0
                    End If
                End If
            End If
        End If
        Return EmbeddedData.ReadInt32(25443) <> 0
    End Function

    ''' <summary>
    ''' Sends only the encrypted ProductId, without Edition, to a different endpoint. A reply that
    ''' decodes to true masks bits out of Status. A reply that Boolean.Parse rejects throws into the
    ''' catch and is recorded in Errors.
    ''' </summary>
    Private Sub RestoreState()
        Status = CType(CInt(Status) Or EmbeddedData.ReadInt32(25447), LicenseHost)
        Try
            Dim names, values As String()
            Dim response As String
            Dim restored As Boolean
            Dim fields As String() = New String(EmbeddedData.ReadInt32(25451) - 1) {}
            fields(EmbeddedData.ReadInt32(25455)) = StringResources.ReadString(41706)
            fields(EmbeddedData.ReadInt32(25459)) = StringResources.ReadString(41729)
            fields(EmbeddedData.ReadInt32(25463)) = StringResources.ReadString(38944)
            names = fields
            Dim data As String() = New String(EmbeddedData.ReadInt32(25467) - 1) {}
            data(EmbeddedData.ReadInt32(25471)) = Encrypt(ProductId)
            data(EmbeddedData.ReadInt32(25475)) = Convert.ToBase64String(GetLocalMachineCode())
            data(EmbeddedData.ReadInt32(25479)) = ClientVersion
            values = data
            response = SendRequest(StringResources.ReadString(41781), names, values)
            If Not ArrayUtil.IsNullOrEmpty(response) Then
                response = Decrypt(response)
                If Not ArrayUtil.IsNullOrEmpty(response) Then
                    restored = Boolean.Parse(response)
                    If restored Then
                        Status = CType(CInt(Status) And EmbeddedData.ReadInt32(25483), LicenseHost)
                    End If
                End If
            End If
        Catch ex As Exception
            Errors(CType(EmbeddedData.ReadInt32(25487), LicenseHost)) = ex
        End Try
    End Sub

    ''' <summary>
    ''' Enabled gets and sets IsVerifying directly.
    ''' </summary>
    Public Property Enabled As Boolean
        Get
            Return IsVerifying
        End Get
        Set(ByVal value As Boolean)
            IsVerifying = value
        End Set
    End Property

End Class
