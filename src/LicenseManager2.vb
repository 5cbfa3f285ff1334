' Holds one license's state and exposes it through COM-visible properties: identifiers, numeric
' limits, date bounds, flag bits, timers and the cached outcome of validation. Constructors first
' apply defaults, then assign the key and payload through properties, so those setters drive
' validation. Validation is lazy and cached: Validate2 calls TryValidate(message) only while State
' is zero, stores the outcome in State and records failures in Errors, and most getters call it
' before reading a field. Setters for the numeric limits require IsInitialized and keep a matching
' bit in Flags in step with whether the new value lies in range.
<System.Runtime.InteropServices.Guid("D5C6A29A-0399-46ad-880C-33F3A8A5B19F")> _
<System.Runtime.InteropServices.ComVisible(True)> _
Partial Public Class LicenseManager2

    Private Const ReadOnlyMessage As String = "Setting a license property is not allowed."
    Friend Const ValidationSeed As Integer = 31
    ''' <summary>
    ''' Shared by every instance and set once by the shared constructor; each new instance copies it
    ''' into InitialMode, and IsTrialMode, IsStandardMode and IsProMode compare against it.
    ''' </summary>
    Friend Shared Mode As ChannelFlag
    Friend InitialMode As ChannelFlag
    Friend ProductId As String
    Friend NotesText As String
    Friend KeyBytes As Byte()
    Friend DataBytes As Byte()
    Friend Flags As Global.Epc.StatusFlags
    Friend Validation As DeviceFlag
    Friend StatusFlags As Global.StatusFlags
    Friend State As LicenseState
    Friend IsInitialized As Boolean
    Friend Sequence As Short
    Friend MajorVersion As Short
    Friend Alignment As Short
    Friend GraceDaysValue As Short
    Friend Priority As Short
    Friend Generation As Short
    Friend BuildNumber As Short
    Friend AttributeBits As Short
    Friend AttributeBytes As Byte()
    Friend Attributes As EventMask
    Friend CreatedTime As DateTime
    Friend ExpirationDate As DateTime
    Friend Duration As TimeSpan
    Friend ActivationNote As String
    Friend Data As Byte()
    Private UseCache As Boolean
    ''' <summary>
    ''' Maps a LicenseHost value to the exception recorded for it; Validate2 writes entries, while
    ''' Reset and the ActivationPayload setter clear them.
    ''' </summary>
    Friend Errors As Hashtable
    Private Shared PublicKey As Byte()
    Friend Shared LicenseVersion As Integer
    Private StatusChanged As EventHandler
    Private TrialStart As TickTimer
    Private LockChanged As EventHandler
    Private LastTimer As TickTimer
    Private Notifier As Threading.Semaphore
    Friend Status As LicenseHost
    Private QuotaData As TrialTracker
    Private CurrentSession As SettingsStore
    Friend Edition As String
    Private IsLoaded As Boolean
    Private IsVerifying As Boolean
    Private LicenseBytes2 As Byte()
    Friend Label As String
    Friend AssemblyFlags As NameFlags
    Friend LoadedAssembly As System.Reflection.Assembly
    Friend MachineId As String
    Friend KeyText As String
    Private Activation As ResetMode
    Friend CachedId As String
    Friend ClientVersion As String
    Friend Hash As String
    Private Worker As ReaderEventHandler
    Friend Attempts2 As Integer
    Private StopSignal As System.Threading.ManualResetEvent
    Private WorkerThread As System.Threading.Thread
    Private Request As ReadTarget
    Private LastCheck As DateTime
    Private IsRunning As Boolean
    Private ErrorRaised As EventHandler
    Private ReadySignal As System.Threading.ManualResetEvent
    Private ListenerThread As System.Threading.Thread
    Friend Blob As Byte()

    Sub New(ByVal descriptorSource As String)
        ' Running the parameterless constructor first means Errors, State and the defaults already
        ' exist when the LicenseKey3 setter runs.
        Me.New()
        Me.LicenseKey3 = descriptorSource
    End Sub
    Sub New(ByVal contentText As String, ByVal descriptorSource As String)
        ' The key is assigned before the payload, so the payload setter validates against the key
        ' already stored.
        Me.New(descriptorSource)
        Me.ActivationPayload = contentText
    End Sub
    Sub New(ByVal storageMode As InventoryMode, ByVal descriptorSource As String)
        ' Passing String.Empty means the branch chosen by storageMode stores an empty string as
        ' the description.
        Me.New(storageMode, String.Empty, descriptorSource)
    End Sub
    Sub New(ByVal storageMode As InventoryMode, ByVal description As String, ByVal descriptorSource As String)
        Me.New()
        Me.LicenseType = storageMode

        ' The description goes to FilePath, MachineCode or OwnerEmail depending on which embedded
        ' value storageMode equals; if storageMode matches none of them, the description is
        ' dropped. The key is assigned last in every case.
        If CInt(storageMode) = EmbeddedData.ReadInt32(28119) Then
            Me.FilePath = description
        End If

        If CInt(storageMode) = EmbeddedData.ReadInt32(28123) Then
            Me.MachineCode = description
        End If

        If CInt(storageMode) = EmbeddedData.ReadInt32(28127) Then
            Me.OwnerEmail = description
        End If

        Me.LicenseKey3 = descriptorSource

    End Sub
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub New()
        UseCache = EmbeddedData.ReadInt32(28131) <> 0

        Errors = New Hashtable

        AssemblyFlags = CType(EmbeddedData.ReadInt32(28135), NameFlags)

        LicenseTypeValue = CType(EmbeddedData.ReadInt32(28139), InventoryMode)
        ProductCode = String.Empty
        ProductVersion = String.Empty
        MachineId = String.Empty
        KeyText = String.Empty
        ClientVersion = String.Empty
        ' A snapshot of the shared Mode taken at construction; later changes to Mode do not change
        ' it.
        InitialMode = Mode
        Status = CType(EmbeddedData.ReadInt32(28143), LicenseHost)
        State = CType(EmbeddedData.ReadInt32(28147), LicenseState)
        ' A new instance has IsInitialized False, so this call always applies the field defaults
        ' here.
        ResetState()
        NotesText = String.Empty
    End Sub

    Shared Sub New()
        Mode = CType(EmbeddedData.ReadInt32(28151), ChannelFlag)
        ' VB array declarations take the upper bound, so the length read from EmbeddedData is
        ' reduced by one; a length of zero gives an empty array.
        Dim keyData(EmbeddedData.ReadInt32(28155) - 1) As Byte
        EmbeddedData.CopyBlock(keyData, 28159)
        PublicKey = keyData
        LicenseVersion = EmbeddedData.ReadInt32(28168)
    End Sub

    Friend Shared ReadOnly Property IsTrialMode() As Boolean
        Get
            Return CInt(Mode) = EmbeddedData.ReadInt32(24211)
        End Get
    End Property
    Friend Shared ReadOnly Property IsStandardMode() As Boolean
        Get
            Return CInt(Mode) = EmbeddedData.ReadInt32(24215)
        End Get
    End Property
    Friend Shared ReadOnly Property IsProMode() As Boolean
        Get
            Return CInt(Mode) = EmbeddedData.ReadInt32(24219)
        End Get
    End Property

    Friend Sub ResetState()
        ' Once IsInitialized is set, the loaded values survive every later ResetState call,
        ' including the one made after a failed validation.
        If IsInitialized Then
            Return
        End If
        Attributes = CType(EmbeddedData.ReadInt32(24223), EventMask)
        AttributeBytes = Nothing
        ' MinValue for the creation time and MaxValue for expiration and the last check mean no
        ' date bounds apply until real values are loaded.
        CreatedTime = DateTime.MinValue
        ExpirationDate = DateTime.MaxValue
        LastCheck = DateTime.MaxValue
        Blob = Nothing
        Data = Nothing
        ActivationNote = String.Empty
        Priority = CShort(EmbeddedData.ReadInt32(24227))
        Generation = CShort(EmbeddedData.ReadInt32(24231))
        BuildNumber = CShort(EmbeddedData.ReadInt32(24235))
        AttributeBits = CShort(EmbeddedData.ReadInt32(24239))
        MajorVersion = CShort(EmbeddedData.ReadInt32(24243))
        Alignment = CShort(EmbeddedData.ReadInt32(24247))
        GraceDaysValue = CShort(EmbeddedData.ReadInt32(24251))
        Sequence = CShort(EmbeddedData.ReadInt32(24255))
        Flags = CType(EmbeddedData.ReadInt32(24259), Global.Epc.StatusFlags)
        Validation = CType(EmbeddedData.ReadInt32(24263), DeviceFlag)
        StatusFlags = CType(EmbeddedData.ReadInt32(24267), Global.StatusFlags)
        DataBytes = Nothing
        Hash = Nothing
        ' Assigning Nothing to a TimeSpan gives TimeSpan.Zero.
        Duration = Nothing
        Attempts2 = EmbeddedData.ReadInt32(24271)
        AssemblyId = Nothing
    End Sub

    Public Property ActivationPayload() As String
        Get
            Return ProductId
        End Get
        Set(ByVal value As String)
            If IsValidLicenseKey(value) Then
                Throw New Exception(StringResources.ReadString(39828))
            End If
            ' The value is normalized before it is stored. Then the cached id, quota data and
            ' session are dropped so that they are rebuilt for the new payload.
            ProductId = ArrayUtil.Normalize(value)
            CachedId = Nothing
            Status = CType(EmbeddedData.ReadInt32(24275), LicenseHost)
            State = CType(EmbeddedData.ReadInt32(24279), LicenseState)
            QuotaData = Nothing
            CurrentSession = Nothing
            ' Resources and recorded errors are cleared before Validate2, so errors from an
            ' earlier payload never mix with the new result.
            Dispose()
            Errors.Clear()
            ' On failure the fields return to their defaults, unless IsInitialized keeps them.
            If Not Validate2() Then
                ResetState()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clears the same cached data as the ActivationPayload setter, but keeps ProductId and does
    ''' not revalidate.
    ''' </summary>
    Public Sub Reset()
        Dispose()
        CachedId = Nothing
        Status = CType(EmbeddedData.ReadInt32(24283), LicenseHost)
        State = CType(EmbeddedData.ReadInt32(24287), LicenseState)
        QuotaData = Nothing
        CurrentSession = Nothing
        Errors.Clear()
    End Sub

    Public Property Notes() As String
        Get
            Return NotesText
        End Get
        Set(ByVal value As String)
            NotesText = value
        End Set
    End Property

    Public Function TryValidate() As Boolean
        Return Validate2()
    End Function

    Friend Function Validate2() As Boolean
        ' Validation runs only while State is zero. After that the stored State answers every call
        ' until something assigns State again.
        If CInt(State) = 0 Then
            Try
                Dim message As String = Nothing
                ' The result of TryValidate picks one of two embedded state values. A non-empty
                ' message is recorded even if validation succeeded.
                Me.State = CType(If(Not TryValidate(message), EmbeddedData.ReadInt32(24291), EmbeddedData.ReadInt32(24295)), LicenseState)
                If message IsNot Nothing Then
                    If message.Length <> 0 Then
                        Errors(CType(EmbeddedData.ReadInt32(24299), LicenseHost)) = New Exception(message)
                    End If
                End If
            Catch ex As Exception
                ' Any exception from TryValidate is caught and stored under a host key, so callers
                ' of Validate2 see False and never the exception itself.
                State = CType(EmbeddedData.ReadInt32(24303), LicenseState)
                Errors(CType(EmbeddedData.ReadInt32(24307), LicenseHost)) = ex
            End Try
        End If
        ' Returns True only when State equals the embedded success value, whether it was set just
        ' now or on an earlier call.
        Return CInt(State) = EmbeddedData.ReadInt32(24311)
    End Function

    Public Property ValidDays() As Short
        Get
            Validate2()
            Return Sequence
        End Get
        Set(ByVal value As Short)
            ' Limit setters need IsInitialized; otherwise they throw InvalidOperationException
            ' with a resource message.
            If Not IsInitialized Then
                Throw New InvalidOperationException(StringResources.ReadString(40016))
            End If
            Sequence = value
            ' With a threshold t, a value of t or lower clears the bit in Flags, and t + 1 sets
            ' it.
            If Sequence <= EmbeddedData.ReadInt32(24315) Then
                Flags = CType(CInt(Flags) And EmbeddedData.ReadInt32(24319), Global.Epc.StatusFlags)
                Return
            End If
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(24323), Global.Epc.StatusFlags)
        End Set
    End Property

    Public ReadOnly Property IsLocked2() As Boolean
        Get
            Dim valid As Boolean = Validate2()
            ' The masked bit is compared with one embedded value and turned into 1 or 0. That
            ' number is then compared with a second embedded value, so those two values decide the
            ' polarity of the result.
            Return If((CInt(Flags) And EmbeddedData.ReadInt32(24327)) = EmbeddedData.ReadInt32(24331), 1, 0) = EmbeddedData.ReadInt32(24335)
        End Get
    End Property

    Public Property TrialDays() As Short
        Get
            Dim valid As Boolean = Validate2()
            Return MajorVersion
        End Get
        Set(ByVal value As Short)
            If Not IsInitialized Then
                Throw New InvalidOperationException(StringResources.ReadString(40016))
            End If
            MajorVersion = value
            ' Values on or outside either bound clear the bit, and values strictly between the
            ' bounds set it. Or evaluates both comparisons.
            If MajorVersion <= EmbeddedData.ReadInt32(24339) Or MajorVersion >= EmbeddedData.ReadInt32(24343) Then
                Flags = CType(CInt(Flags) And EmbeddedData.ReadInt32(24347), Global.Epc.StatusFlags)
                Return
            End If
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(24351), Global.Epc.StatusFlags)
        End Set
    End Property

    Public ReadOnly Property IsBlocked() As Boolean
        Get
            Dim valid As Boolean = Validate2()
            Return If((CInt(Flags) And EmbeddedData.ReadInt32(24355)) = EmbeddedData.ReadInt32(24359), 1, 0) = EmbeddedData.ReadInt32(24363)
        End Get
    End Property

    Public Property RemainingMinutes() As Short
        Get
            Dim valid As Boolean = Validate2()
            Return Alignment
        End Get
        Set(ByVal value As Short)
            If Not IsInitialized Then
                Throw New InvalidOperationException(StringResources.ReadString(40016))
            End If
            Alignment = value
            ' Uses the same range rule as TrialDays, applied to Alignment with its own pair of
            ' bounds.
            If Alignment <= EmbeddedData.ReadInt32(24367) Or Alignment >= EmbeddedData.ReadInt32(24371) Then
                Flags = CType(CInt(Flags) And EmbeddedData.ReadInt32(24375), Global.Epc.StatusFlags)
                Return
            End If
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(24379), Global.Epc.StatusFlags)
        End Set
    End Property

    Public ReadOnly Property IsActivated() As Boolean
        Get
            Validate2()
            Return If((CInt(Flags) And EmbeddedData.ReadInt32(24383)) = EmbeddedData.ReadInt32(24387), 1, 0) = EmbeddedData.ReadInt32(24391)
        End Get
    End Property

    Public ReadOnly Property ElapsedMinutes() As Short
        Get
            Dim valid As Boolean = Validate2()
            ' When this Status bit is set, elapsed time is reported as the whole allowance.
            ' MinutesLeft then computes RemainingMinutes minus itself, which is zero before
            ' clamping.
            If (CInt(Status) And EmbeddedData.ReadInt32(24395)) <> 0 Then
                Return RemainingMinutes
            End If
            ' Without a trial timer, a fixed embedded value is returned instead of a measured
            ' time.
            If TrialStart Is Nothing Then
                Return CShort(EmbeddedData.ReadInt32(24399))
            End If
            If (CInt(Flags) And EmbeddedData.ReadInt32(24403)) <> 0 Then
                ' Fix truncates toward zero, so 59.9 minutes counts as 59. CShort throws
                ' OverflowException if more than 32,767 minutes have passed.
                Return CShort(Fix((DateTime.Now - TrialStart.CreatedAt).TotalMinutes))
            End If
            Return CShort(EmbeddedData.ReadInt32(24407))
        End Get
    End Property

    Public ReadOnly Property MinutesLeft() As Short
        Get
            ' Example: an allowance of 60 with 75 elapsed gives -15. When the difference is below
            ' the embedded floor, it is replaced by an embedded value.
            Dim minutes As Short = RemainingMinutes - ElapsedMinutes
            If minutes < EmbeddedData.ReadInt32(24411) Then
                minutes = CShort(EmbeddedData.ReadInt32(24415))
            End If
            Return minutes
        End Get
    End Property

    Public Property GraceDays() As Short
        Get
            Dim valid As Boolean = Validate2()
            Return GraceDaysValue
        End Get
        Set(ByVal value As Short)
            If Not IsInitialized Then
                Throw New InvalidOperationException(StringResources.ReadString(40016))
            End If
            GraceDaysValue = value
            ' Uses the same range rule as TrialDays, applied to GraceDaysValue.
            If GraceDaysValue <= EmbeddedData.ReadInt32(24419) Or GraceDaysValue >= EmbeddedData.ReadInt32(24423) Then
                Flags = CType(CInt(Flags) And EmbeddedData.ReadInt32(24427), Global.Epc.StatusFlags)
                Return
            End If
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(24431), Global.Epc.StatusFlags)
        End Set
    End Property

    Public Property UsageCount() As Short
        Get
            Dim valid As Boolean = Validate2()
            ' The count comes from Attempts.TotalUses only while this Flags bit is set; otherwise
            ' an embedded constant is returned.
            If (CInt(Flags) And EmbeddedData.ReadInt32(24435)) <> 0 Then
                Return CShort(Attempts.TotalUses)
            End If
            Return CShort(EmbeddedData.ReadInt32(24439))
        End Get
        Set(ByVal value As Short)
            Dim valid As Boolean = Validate2()
            ' While the bit is clear, the assignment is silently ignored.
            If (CInt(Flags) And EmbeddedData.ReadInt32(24443)) <> 0 Then
                Attempts.TotalUses = value
            End If
        End Set
    End Property

    Public ReadOnly Property UsageRemaining() As Short
        Get
            ' Both getters run Validate2 first. Example: GraceDays 10 and UsageCount 4 give 6, and
            ' a negative result is clamped the same way as MinutesLeft.
            Dim remaining As Short = GraceDays - UsageCount
            If remaining < EmbeddedData.ReadInt32(24447) Then
                remaining = CShort(EmbeddedData.ReadInt32(24451))
            End If
            Return remaining
        End Get
    End Property

End Class
