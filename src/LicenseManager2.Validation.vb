' Exposes the license's expiration, duration, owner name and machine fingerprint as properties
' that keep the bits of Flags in step with the stored values, and runs the full license check in
' Validate. Each setter requires IsInitialized and then sets or masks a Flags bit, which the Has*
' getters and Validate read back. Validate resets Status, may start MonitorLoop and RunChecks on
' background threads, then runs a series of independent checks that each OR a bit into Status.
' Fingerprint checks compare the stored Data against bytes built by GetLocalMachineCode from a
' registry value.
Imports System.Threading
Imports Microsoft.Win32
Imports System.Text

Partial Public Class LicenseManager2

    Public Property Expiration() As Date
        Get
            Me.Validate2()
            Return Me.ExpirationDate
        End Get
        Set(ByVal value As Date)
            ' Every setter in this file throws InvalidOperationException before IsInitialized is
            ' true, so no field or flag changes on an uninitialized instance.
            If Not Me.IsInitialized Then
                Throw New InvalidOperationException(StringResources.ReadString(40016))
            End If
            Me.ExpirationDate = value
            ' Date.MaxValue takes the second branch; any earlier date takes the first. And
            ' &HFFFFFFFFL keeps only the low 32 bits of the widened Int32, so a stored -1 ORs in
            ' 4294967295, not all 64 bits.
            If Me.ExpirationDate < Date.MaxValue Then
                Me.Flags = CType(CLng(Me.Flags) Or (EmbeddedData.ReadInt32(24823) And &HFFFFFFFFL), StatusFlags)
                Return
            End If
            ' Without the &HFFFFFFFFL mask the Int32 is sign-extended to Long, so a negative
            ' stored value leaves every upper bit of Flags as it was.
            Me.Flags = CType(CLng(Me.Flags) And EmbeddedData.ReadInt32(24827), StatusFlags)
        End Set
    End Property

    Public Property Span() As TimeSpan
        Get
            Me.Validate2()
            Return Me.Duration
        End Get
        Set(ByVal value As TimeSpan)
            If Not Me.IsInitialized Then
                Throw New InvalidOperationException(StringResources.ReadString(40016))
            End If
            Me.Duration = value
            ' Durations whose tick count equals the stored value take the And branch; every other
            ' duration ORs the masked value into Flags.
            If Me.Duration.Ticks = EmbeddedData.ReadInt32(24831) Then
                Me.Flags = CType(CLng(Me.Flags) And EmbeddedData.ReadInt32(24835), StatusFlags)
                Return
            End If
            Me.Flags = CType(CLng(Me.Flags) Or (EmbeddedData.ReadInt32(24839) And &HFFFFFFFFL), StatusFlags)
        End Set
    End Property

    Public ReadOnly Property HasExpiration() As Boolean
        Get
            Dim valid As Boolean = Me.Validate2()
            ' Reduces the masked-Flags comparison to 1 or 0 and compares that number with a third
            ' stored value, so the stored values decide whether a match yields True or False.
            Return If((CLng(Me.Flags) And EmbeddedData.ReadInt32(24843)) = (EmbeddedData.ReadInt32(24847) And &HFFFFFFFFL), 1, 0) = EmbeddedData.ReadInt32(24851)
        End Get
    End Property

    Public ReadOnly Property ValidUntil() As Date
        Get
            Dim valid As Boolean = Me.Validate2()
            ' Any nonzero result of the mask selects the last recorded use date from Attempts;
            ' otherwise Date.MinValue is returned.
            If (CLng(Me.Flags) And EmbeddedData.ReadInt32(24855)) <> 0 Then
                Return Me.Attempts.LastUseDate
            End If
            Return Date.MinValue
        End Get
    End Property

    Public ReadOnly Property HasDuration() As Boolean
        Get
            Dim valid As Boolean = Me.Validate2()
            Return If((CLng(Me.Flags) And EmbeddedData.ReadInt32(24859)) = (EmbeddedData.ReadInt32(24863) And &HFFFFFFFFL), 1, 0) = EmbeddedData.ReadInt32(24867)
        End Get
    End Property

    Public Property OwnerName() As String
        Get
            Dim valid As Boolean = Me.Validate2()
            Return Me.ActivationNote
        End Get
        Set(ByVal value As String)
            If Not Me.IsInitialized Then
                Throw New InvalidOperationException(StringResources.ReadString(40016))
            End If
            ' Nothing skips the length check and is stored as is; a string longer than the stored
            ' limit throws ArgumentException and leaves ActivationNote unchanged.
            If value IsNot Nothing Then
                If value.Length > EmbeddedData.ReadInt32(24871) Then
                    Throw New ArgumentException(StringResources.ReadString(40714))
                End If
            End If
            Me.ActivationNote = value
            ' The Or branch needs a non-Nothing note longer than a second stored threshold;
            ' Nothing or a shorter note takes the And branch.
            If Me.ActivationNote IsNot Nothing AndAlso Me.ActivationNote.Length > EmbeddedData.ReadInt32(24875) Then
                Me.Flags = CType(CLng(Me.Flags) Or (EmbeddedData.ReadInt32(24879) And &HFFFFFFFFL), StatusFlags)
                Return
            End If
            Me.Flags = CType(CLng(Me.Flags) And EmbeddedData.ReadInt32(24883), StatusFlags)
        End Set
    End Property

    Public ReadOnly Property HasOwner() As Boolean
        Get
            Dim valid As Boolean = Me.Validate2()
            Return If((CLng(Me.Flags) And EmbeddedData.ReadInt32(24887)) = (EmbeddedData.ReadInt32(24891) And &HFFFFFFFFL), 1, 0) = EmbeddedData.ReadInt32(24895)
        End Get
    End Property

    Public Property FingerprintBytes() As Byte()
        Get
            Dim valid As Boolean = Me.Validate2()
            Return Me.Data
        End Get
        Set(ByVal value As Byte())
            If Not Me.IsInitialized Then
                Throw New InvalidOperationException(StringResources.ReadString(40016))
            End If
            ' Nothing and a zero-length array are treated alike: Data becomes Nothing and Flags is
            ' masked.
            If value Is Nothing OrElse value.Length = 0 Then
                Me.Data = Nothing
                Me.Flags = CType(CLng(Me.Flags) And EmbeddedData.ReadInt32(24899), StatusFlags)
                Return
            End If
            Me.Data = value
            Me.Flags = CType(CLng(Me.Flags) Or (EmbeddedData.ReadInt32(24903) And &HFFFFFFFFL), StatusFlags)
        End Set
    End Property

    Public Property Fingerprint() As String
        Get
            Me.Validate2()
            ' Data is returned as Base64 only when the Flags bit tested by HasFingerprint says it
            ' is present; otherwise the result is String.Empty, never Nothing.
            If Me.HasFingerprint Then
                Return Convert.ToBase64String(Me.Data)
            End If
            Return String.Empty
        End Get
        Set(ByVal value As String)
            If Not Me.IsInitialized Then
                Throw New InvalidOperationException(StringResources.ReadString(40016))
            End If
            ' Unlike FingerprintBytes, Nothing or an empty string leaves the current fingerprint
            ' in place. Text that is not valid Base64 makes Convert.FromBase64String throw
            ' FormatException before anything is stored.
            If value Is Nothing OrElse value.Length = 0 Then
                Return
            End If
            Dim bytes As Byte() = Convert.FromBase64String(value)
            Me.FingerprintBytes = bytes
        End Set
    End Property

    Public ReadOnly Property HasFingerprint() As Boolean
        Get
            Dim valid As Boolean = Me.Validate2()
            Return If((CLng(Me.Flags) And EmbeddedData.ReadInt32(24907)) = (EmbeddedData.ReadInt32(24911) And &HFFFFFFFFL), 1, 0) = EmbeddedData.ReadInt32(24915)
        End Get
    End Property

    ''' <summary>
    ''' Compares the stored fingerprint with the current machine code byte by byte. Loop start and
    ''' step come from stored values, so they decide which indices are compared. If Data is Nothing,
    ''' Data.Length throws, and the exception is recorded in Errors and the Catch result is
    ''' returned.
    ''' </summary>
    Public Overridable Function VerifyFingerprint() As Boolean
        Try

            Dim code As Byte() = Me.GetLocalMachineCode
            ' Arrays of different lengths are decided here without the loop; e.g. a 32-byte hash
            ' against a 10-byte raw code.
            If Me.Data.Length <> code.Length Then
                Return EmbeddedData.ReadInt32(24919) <> 0
            End If
            Dim x As Integer
            For x = EmbeddedData.ReadInt32(24923) To Me.Data.Length - 1 Step EmbeddedData.ReadInt32(24931)
                If code(x) <> Me.Data(x) Then
                    Return EmbeddedData.ReadInt32(24927) <> 0
                End If
            Next
            Return EmbeddedData.ReadInt32(24935) <> 0
        Catch ex As Exception
            Me.Errors(CType(EmbeddedData.ReadInt32(24939), LicenseHost)) = ex
            Return EmbeddedData.ReadInt32(24943) <> 0
        End Try
    End Function

    ''' <summary>
    ''' EncryptionEnabled is another name for UseCache, which decides whether GetLocalMachineCode
    ''' hashes its bytes. Changing it changes the machine code, so a fingerprint saved under the
    ''' other setting may stop matching.
    ''' </summary>
    Public Property EncryptionEnabled() As Boolean
        Get
            Return UseCache
        End Get
        Set(ByVal value As Boolean)
            UseCache = value
        End Set
    End Property

    ''' <summary>
    ''' Reads a string value from a subkey of HKEY_LOCAL_MACHINE and turns it into UTF-8 bytes. When
    ''' opening or reading fails inside the Try, strCode stays empty and the result is a zero-length
    ''' array, or the hash of one when UseCache is set.
    ''' </summary>
    Public Overridable Function GetLocalMachineCode() As Byte()
        Dim strCode As String = String.Empty
        Dim regKey As RegistryKey
        Try
            regKey = Registry.LocalMachine.OpenSubKey(StringResources.ReadString(40809))
            strCode = DirectCast(regKey.GetValue(StringResources.ReadString(38715)), String)
            regKey.Close()
        Catch

            ' the registry key could not be found
        End Try
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(strCode)
        If Me.UseCache Then
            ' The hash takes a stored UInt32 argument; the same bytes and argument must be used
            ' wherever a fingerprint is produced, or VerifyFingerprint will see different bytes.
            bytes = CryptoUtil.ComputeHash(bytes, CUInt(EmbeddedData.ReadInt32(24947)))
        End If
        Return bytes

    End Function

    <System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)> _
    Public Function GetMachineCodeString() As String
        Dim strCode As String = String.Empty
        Dim macCode As Byte() = Me.GetLocalMachineCode
        ' Nothing or a zero-length code gives String.Empty instead of Base64; e.g. a missing
        ' registry value with UseCache off yields empty bytes and so an empty string.
        If ArrayUtil.IsNullOrEmpty(macCode) Then Return strCode
        strCode = Convert.ToBase64String(macCode)
        Return strCode

    End Function

    ''' <summary>
    ''' Both checks return a stored constant; subclasses can override them to enable or disable the
    ''' online and network branches in Validate.
    ''' </summary>
    Friend Overridable Function CanCheckOnline() As Boolean
        Return EmbeddedData.ReadInt32(24951) <> 0
    End Function

    Friend Overridable Function CanUseNetwork() As Boolean
        Return EmbeddedData.ReadInt32(24955) <> 0
    End Function


    ''' <summary>
    ''' Builds a Status bit set. Status is first reset to a stored value. A failed Validate2 ORs in
    ''' one bit and returns at once. Otherwise each later check ORs in its own bit, so one failure
    ''' does not stop the others. Any exception not caught inside replaces Status entirely with a
    ''' stored value and records the exception in Errors.
    ''' </summary>
    Friend Function Validate() As LicenseHost

        Try


            Status = CType(EmbeddedData.ReadInt32(24959), LicenseHost)

            If Not (Me.Validate2()) Then
                Status = CType(Status Or EmbeddedData.ReadInt32(24963), LicenseHost)
                Return Status
            End If

            If (CLng(Me.Flags) And EmbeddedData.ReadInt32(24967)) <> 0 Then
                ' MonitorLoop is started directly only when it is not already running and network
                ' use, an expiry and a not-yet-expired state all hold. Otherwise ActivateLicense
                ' runs first, and the same thread is started only if the tested Status bit is
                ' still clear.
                If Not (Me.IsRunning) AndAlso Me.CanUseNetwork() AndAlso Me.HasExpiry AndAlso Not (Me.IsExpired()) Then
                    Me.ReadySignal = New ManualResetEvent(EmbeddedData.ReadInt32(24971) <> 0)
                    Me.ListenerThread = New Thread(AddressOf Me.MonitorLoop)
                    Me.ListenerThread.Start()
                Else
                    Me.ActivateLicense()
                    If (Me.Status And EmbeddedData.ReadInt32(24975)) = 0 Then
                        If Me.CanUseNetwork() AndAlso Me.HasExpiry AndAlso Not (Me.IsExpired()) Then
                            Me.ReadySignal = New ManualResetEvent(EmbeddedData.ReadInt32(24979) <> 0)
                            Me.ListenerThread = New Thread(AddressOf Me.MonitorLoop)
                            Me.ListenerThread.Start()
                        End If
                    End If

                    If Me.CanCheckOnline() Then
                        ' RunChecks runs on its own thread. Request is set before Start so the
                        ' thread sees it, and it picks one of two targets depending on whether a
                        ' Status bit is set after activation.
                        If Me.AllowOffline AndAlso Me.Attempts2 > EmbeddedData.ReadInt32(24983) Then
                            StopSignal = New ManualResetEvent(EmbeddedData.ReadInt32(24987) <> 0)
                            WorkerThread = New Thread(AddressOf Me.RunChecks)
                            Request = CType(If((Me.Status And EmbeddedData.ReadInt32(24991)) = 0, EmbeddedData.ReadInt32(24999), EmbeddedData.ReadInt32(24995)), ReadTarget)
                            WorkerThread.Start()
                        End If
                    End If
                End If
            End If


            If Me.IsRegistered() Then Status = CType(Status Or EmbeddedData.ReadInt32(25003), LicenseHost)

            ' RestoreState runs before the fingerprint, date and usage checks below, so those
            ' checks use whatever state it loads.
            If (CLng(Me.Flags) And EmbeddedData.ReadInt32(25007)) <> 0 Then
                Me.RestoreState()
            End If

            If (CLng(Me.Flags) And EmbeddedData.ReadInt32(25011)) <> 0 AndAlso Not (Me.VerifyFingerprint()) Then

                Me.Status = CType(Me.Status Or EmbeddedData.ReadInt32(25015), LicenseHost)

            End If

            If (CLng(Me.Flags) And EmbeddedData.ReadInt32(25019)) <> 0 Then
                If System.DateTime.Now > ExpirationDate Then
                    Me.Status = CType(Me.Status Or EmbeddedData.ReadInt32(25023), LicenseHost)
                End If
            End If

            ' Usage-update failures are caught here so the remaining checks still run; the
            ' exception goes into Errors and a bit goes into Status.
            Try
                If (CLng(Me.Flags) And EmbeddedData.ReadInt32(25027)) <> 0 Then
                    Me.Attempts.UpdateUsage()
                End If
            Catch ex As Exception
                Me.Errors(CType(EmbeddedData.ReadInt32(25031), LicenseHost)) = ex
                Me.Status = CType(Me.Status Or EmbeddedData.ReadInt32(25035), LicenseHost)

            End Try

            If (CLng(Me.Flags) And EmbeddedData.ReadInt32(25039)) <> 0 Then
                If Me.Attempts.IsTrialExpired Then
                    Status = CType(Status Or EmbeddedData.ReadInt32(25043), LicenseHost)
                End If
            End If

            If (CLng(Me.Flags) And EmbeddedData.ReadInt32(25047)) <> 0 Then
                ' Each limit check compares a counter from Attempts with a field of this instance:
                ' days since first use with Generation, launch count with BuildNumber, session
                ' count with AttributeBits. Only a value strictly greater sets the bit.
                If Me.Attempts.DaysSinceFirstUse > Me.Generation Then
                    Status = CType(Status Or EmbeddedData.ReadInt32(25051), LicenseHost)
                End If
            End If

            If (CLng(Me.Flags) And EmbeddedData.ReadInt32(25055)) <> 0 Then

                If Me.Attempts.LaunchCount > Me.BuildNumber Then

                    Status = CType(Status Or EmbeddedData.ReadInt32(25059), LicenseHost)

                End If

            End If

            If (CLng(Me.Flags) And EmbeddedData.ReadInt32(25063)) <> 0 Then

                If Me.Attempts.SessionCount > Me.AttributeBits Then
                    Status = CType(Status Or EmbeddedData.ReadInt32(25067), LicenseHost)
                End If

            End If

            If (CLng(Me.Flags) And EmbeddedData.ReadInt32(25071)) <> 0 Then
                Try

                    ' A named Semaphore is shared by all processes on the machine that use the
                    ' same name, here a resource string plus ProductId, with MajorVersion as
                    ' initial and maximum count. When every slot is held, WaitOne times out after
                    ' the stored number of milliseconds, the license stream is closed and a bit is
                    ' set. A failure while creating or waiting gets the same handling.
                    Me.Notifier = New Semaphore(Me.MajorVersion, Me.MajorVersion, StringResources.ReadString(40820) & Me.ProductId)

                    If Not Me.Notifier.WaitOne(EmbeddedData.ReadInt32(25075), EmbeddedData.ReadInt32(25079) <> 0) Then
                        Me.CloseLicenseStream(EmbeddedData.ReadInt32(25083) <> 0)
                        Me.Status = CType(Me.Status Or EmbeddedData.ReadInt32(25087), LicenseHost)
                    End If

                Catch ex As Exception
                    Me.CloseLicenseStream(EmbeddedData.ReadInt32(25091) <> 0)
                    Me.Errors(CType(EmbeddedData.ReadInt32(25095), LicenseHost)) = ex
                    Me.Status = CType(Me.Status Or EmbeddedData.ReadInt32(25099), LicenseHost)
                End Try
            End If

            If (CLng(Me.Flags) And EmbeddedData.ReadInt32(25103)) <> 0 Then
                ' ToFileTime converts both sides to UTC file-time ticks before comparing. The bit
                ' is set when CreatedTime plus a stored number of hours is still later than now.
                If CreatedTime.AddHours(EmbeddedData.ReadDouble(25107)).ToFileTime > Date.Now.ToFileTime Then
                    Me.Status = CType(Me.Status Or EmbeddedData.ReadInt32(25115), LicenseHost)
                End If
            End If

            If (CLng(Me.Flags) And EmbeddedData.ReadInt32(25119)) <> 0 Then
                If Not (Me.IsWithinTimeWindow()) Then
                    Me.Status = CType(Me.Status Or EmbeddedData.ReadInt32(25123), LicenseHost)
                End If
            End If

            ' Monitor.Initialize runs only if no unhandled exception occurred above; otherwise the
            ' Catch replaces Status.
            Me.Monitor.Initialize()
        Catch ex As Exception
            Errors(CType(EmbeddedData.ReadInt32(25127), LicenseHost)) = ex
            Status = CType(EmbeddedData.ReadInt32(25131), LicenseHost)
        End Try

        Return Status

    End Function

    ''' <summary>
    ''' Upper-cases the name, then tests it against ten suffixes loaded from string resources. The
    ''' first match returns one stored boolean, and no match returns another. A Nothing name throws
    ''' on ToUpper. ToUpper and EndsWith both use the current culture.
    ''' </summary>
    Private Function HasBlockedSuffix(ByVal name As String) As Boolean
        name = (name.ToUpper)
        Dim suffixes(EmbeddedData.ReadInt32(25135) - 1) As String
        suffixes(EmbeddedData.ReadInt32(25139)) = StringResources.ReadString(40835)
        suffixes(EmbeddedData.ReadInt32(25143)) = StringResources.ReadString(40868)
        suffixes(EmbeddedData.ReadInt32(25147)) = StringResources.ReadString(40901)
        suffixes(EmbeddedData.ReadInt32(25151)) = StringResources.ReadString(40934)
        suffixes(EmbeddedData.ReadInt32(25155)) = StringResources.ReadString(40967)
        suffixes(EmbeddedData.ReadInt32(25159)) = StringResources.ReadString(41000)
        suffixes(EmbeddedData.ReadInt32(25163)) = StringResources.ReadString(41033)
        suffixes(EmbeddedData.ReadInt32(25167)) = StringResources.ReadString(41066)
        suffixes(EmbeddedData.ReadInt32(25171)) = StringResources.ReadString(41099)
        suffixes(EmbeddedData.ReadInt32(25175)) = StringResources.ReadString(41132)

        For index As Integer = EmbeddedData.ReadInt32(25179) To suffixes.Length - 1 Step EmbeddedData.ReadInt32(25187)
            Dim suffix As String = suffixes(index)
            If name.EndsWith(suffix) Then Return EmbeddedData.ReadInt32(25183) <> 0
        Next
        Return EmbeddedData.ReadInt32(25191) <> 0
    End Function

    Private Sub ReleaseResources()

    End Sub

End Class
