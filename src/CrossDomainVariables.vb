' Manages license state held in two integer bitfields, Flags and StatusFlags, plus an expiry time,
' a check interval, raw license bytes and a persisted key/value store. Getters run Validate2
' before reading. Setters require IsInitialized, then set or clear one masked bit that records
' whether the matching value is present. RunChecks and MonitorLoop loop until a wait handle is
' signalled: the first rechecks the stored license and raises Validated2, the second waits for the
' expiry, then resets state and raises Completed. StopChecking and StopMonitor end those loops
' through their handles.
Imports System

Partial Public Class LicenseManager2

  ''' <summary>
  ''' Every Boolean getter here follows one pattern: mask the bitfield with an embedded constant,
  ''' compare with a second, then compare the resulting 1 or 0 with a third, so the constants alone
  ''' decide which bit and which polarity mean true.
  ''' </summary>
  Public ReadOnly Property IsActivated2() As Boolean
    Get
      Validate2()
      Return If((CInt(Flags) And EmbeddedData.ReadInt32(27859)) = EmbeddedData.ReadInt32(27863), 1, 0) = EmbeddedData.ReadInt32(27867)
    End Get
  End Property

  Public Property IsLocked() As Boolean
    Get
      Validate2()
      Return If((CInt(Flags) And EmbeddedData.ReadInt32(27871)) = EmbeddedData.ReadInt32(27875), 1, 0) = EmbeddedData.ReadInt32(27879)
    End Get
    Set(ByVal value As Boolean)
      If Not IsInitialized Then
        Throw New InvalidOperationException(StringResources.ReadString(40016))
      End If
      If value Then
        Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(27883), StatusFlags)
        Return
      End If
      Flags = CType(CInt(Flags) And EmbeddedData.ReadInt32(27887), StatusFlags)
    End Set
  End Property

  Public Property IsEvaluation() As Boolean
    Get
      Validate2()
      Return If((CInt(Flags) And EmbeddedData.ReadInt32(27891)) = EmbeddedData.ReadInt32(27895), 1, 0) = EmbeddedData.ReadInt32(27899)
    End Get
    Set(ByVal value As Boolean)
      If Not IsInitialized Then
        Throw New InvalidOperationException(StringResources.ReadString(40016))
      End If
      If value Then
        Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(27903), StatusFlags)
        Return
      End If
      Flags = CType(CInt(Flags) And EmbeddedData.ReadInt32(27907), StatusFlags)
    End Set
  End Property

  <System.Runtime.InteropServices.ComVisible(False)> _
  Public Property IsPermanent() As Boolean
    Get
      Validate2()
      Return If((CInt(Flags) And EmbeddedData.ReadInt32(27911)) = EmbeddedData.ReadInt32(27915), 1, 0) = EmbeddedData.ReadInt32(27919)
    End Get
    Set(ByVal value As Boolean)
      If Not IsInitialized Then
        Throw New InvalidOperationException(StringResources.ReadString(40016))
      End If
      If Not value Then
        Flags = CType(CInt(Flags) And EmbeddedData.ReadInt32(27923), StatusFlags)
        Return
      End If
      Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(27927), StatusFlags)
    End Set
  End Property

  ''' <summary>
  ''' Each write lands in Monitor._entries and is persisted at once, so SetValue, RemoveValue and
  ''' ClearValues each end with one Persist call.
  ''' </summary>
  Public Sub SetValue(ByVal key As String, ByVal value As String)
    If key Is Nothing Then
      Throw New ArgumentNullException(StringResources.ReadString(44390))
    End If
    Monitor._entries(key) = value
    Monitor.Persist()
  End Sub

  Public Function TryGetValue(ByVal key As String, ByRef value As String) As Boolean
    If key Is Nothing Then
      Throw New ArgumentNullException(StringResources.ReadString(44390))
    End If
    ' The value is reset first, so callers get Nothing when the key is absent; a stored value that
    ' is not a String also comes back as Nothing through TryCast.
    value = Nothing
    If Monitor._entries.ContainsKey(key) Then
      value = TryCast(Monitor._entries(key), String)
      Return EmbeddedData.ReadInt32(27931) <> 0
    End If
    Return EmbeddedData.ReadInt32(27935) <> 0
  End Function

  Public Sub RemoveValue(ByVal key As String)
    If key Is Nothing Then
      Throw New ArgumentNullException(StringResources.ReadString(44390))
    End If
    Monitor._entries.Remove(key)
    Monitor.Persist()
  End Sub

  Public Sub ClearValues()
    Monitor._entries.Clear()
    Monitor.Persist()
  End Sub

  Public Event Validated2 As ReaderEventHandler

  Friend Sub OnValidated(ByVal args As ValidationEventArgs)
    RaiseEvent Validated2(Me, args)
  End Sub

  ''' <summary>
  ''' Attempts2 holds the check interval; RunChecks multiplies it by two embedded factors to get its
  ''' wait in milliseconds.
  ''' </summary>
  Public Property CheckInterval() As Integer
    Get
      Validate2()
      Return Attempts2
    End Get
    Set(ByVal value As Integer)
      If Not IsInitialized Then
        Throw New InvalidOperationException(StringResources.ReadString(40016))
      End If
      If value <= EmbeddedData.ReadInt32(27939) AndAlso value > EmbeddedData.ReadInt32(27943) Then
        Throw New ArgumentOutOfRangeException(StringResources.ReadString(44397), StringResources.ReadString(44408))
      End If
      Attempts2 = value
      ' A zero interval clears the Flags bit and any other accepted value sets it, keeping that
      ' bit in step with Attempts2.
      If Attempts2 = 0 Then
        Flags = CType(CInt(Flags) And EmbeddedData.ReadInt32(27947), StatusFlags)
        Return
      End If
      Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(27951), StatusFlags)
    End Set
  End Property

  Public ReadOnly Property IsEnabled2() As Boolean
    Get
      Validate2()
      Return If((CInt(Flags) And EmbeddedData.ReadInt32(27955)) = EmbeddedData.ReadInt32(27959), 1, 0) = EmbeddedData.ReadInt32(27963)
    End Get
  End Property

  ''' <summary>
  ''' A second call does nothing, since both fields are cleared once the worker thread has been
  ''' joined.
  ''' </summary>
  Private Sub StopChecking()
    If StopSignal IsNot Nothing Then
      StopSignal.Set()
      WorkerThread.Join()
      StopSignal = Nothing
      WorkerThread = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Loops until StopSignal is set, reusing one ValidationEventArgs for every Validated2 raise, so
  ''' a handler that keeps the object will see it change later.
  ''' </summary>
  Private Sub RunChecks()
    Dim args As New ValidationEventArgs()
    Dim interval As Integer = Attempts2 * EmbeddedData.ReadInt32(27967)
    interval *= EmbeddedData.ReadInt32(27971)
    Dim random As New Random(DateTime.Now.Millisecond)
    ' Each wait is the interval shifted by a random amount starting at minus this jitter, which
    ' spreads the checks out in time.
    Dim jitter As Integer = interval \ EmbeddedData.ReadInt32(27975)
    args.StartedAt = DateTime.Now
    args.CheckedAt = DateTime.Now
    Dim lastResult As ReadTarget = Request
    Dim delay As Integer
    Do
      Try
        delay = interval + random.Next(-jitter, EmbeddedData.ReadInt32(27979))
        If StopSignal.WaitOne(delay, EmbeddedData.ReadInt32(27983) <> 0) Then
          Exit Do
        End If
        ' A failed check goes through the Catch below like any other exception, so both failure
        ' paths fill Error2 and Result the same way.
        If Not ValidateStoredLicense() Then
          Throw New Exception(StringResources.ReadString(44527))
        End If
        args.Error2 = Nothing
        args.Result = CType(EmbeddedData.ReadInt32(27987), ReadTarget)
        args.CheckedAt = DateTime.Now
      Catch ex As Exception
        args.Error2 = ex
        args.Result = CType(EmbeddedData.ReadInt32(27991), ReadTarget)
        ' StartedAt is stamped on failures and CheckedAt on passes, so together they record the
        ' last failure and the last passing check.
        args.StartedAt = DateTime.Now
      End Try
      Try
        ' Handlers run only when the result changes, or on every pass while the result is zero;
        ' exceptions from handlers are swallowed so they cannot end the loop.
        If lastResult <> args.Result OrElse CInt(args.Result) = 0 Then
          lastResult = args.Result
          OnValidated(args)
        End If
      Catch
      End Try
    Loop
  End Sub

  Public Property IsRevoked() As Boolean
    Get
      Validate2()
      ' This property reads the separate StatusFlags bitfield; the StatusFlags type is reached
      ' through Global because the member of the same name hides it.
      Return If((CInt(StatusFlags) And EmbeddedData.ReadInt32(27995)) = EmbeddedData.ReadInt32(27999), 1, 0) = EmbeddedData.ReadInt32(28003)
    End Get
    Set(ByVal value As Boolean)
      If Not IsInitialized Then
        Throw New InvalidOperationException(StringResources.ReadString(40016))
      End If
      If value Then
        StatusFlags = CType(CInt(StatusFlags) Or EmbeddedData.ReadInt32(28007), Global.StatusFlags)
        Return
      End If
      StatusFlags = CType(CInt(StatusFlags) And EmbeddedData.ReadInt32(28011), Global.StatusFlags)
    End Set
  End Property

  ''' <summary>
  ''' Passing wait as False skips the Join, which a caller running on ListenerThread itself needs,
  ''' since a thread cannot join itself.
  ''' </summary>
  Private Sub StopMonitor(ByVal wait As Boolean)
    If ReadySignal IsNot Nothing Then
      ReadySignal.Set()
      If wait Then
        ListenerThread.Join()
      End If
      ReadySignal.Close()
      ReadySignal = Nothing
      ListenerThread = Nothing
    End If
  End Sub

  Friend Sub OnCompleted()
    RaiseEvent Completed(Me, EventArgs.Empty)
  End Sub

  ''' <summary>
  ''' IsRunning is set around Reset, and the Finally restores it even when Reset throws.
  ''' </summary>
  Public Function CheckStatus() As LicenseHost
    IsRunning = EmbeddedData.ReadInt32(28015) <> 0
    Try
      Reset()
      Return HostContext
    Finally
      IsRunning = EmbeddedData.ReadInt32(28019) <> 0
    End Try
  End Function

  Public Event Completed As EventHandler

  Private Sub MonitorLoop()
    Do
      Try
        ' The wait starts as a product of two embedded constants and is cut to the time left
        ' before LastCheck; with 1500.7 ms left and a larger default, it becomes 1500 ms.
        ' Exceptions are swallowed, so the loop keeps waiting.
        Dim waitTime As Integer = EmbeddedData.ReadInt32(28023)
        waitTime *= EmbeddedData.ReadInt32(28027)
        ' On expiry the monitor is stopped, state is reset and Completed is raised, then the loop
        ' ends.
        If IsExpired() Then
          StopMonitor(EmbeddedData.ReadInt32(28031) <> 0)
          Reset()
          OnCompleted()
          Exit Do
        End If
        Dim remaining As TimeSpan = LastCheck - DateTime.Now
        If remaining.TotalMilliseconds < waitTime Then
          waitTime = CInt(Math.Truncate(remaining.TotalMilliseconds))
        End If
        If ReadySignal.WaitOne(waitTime, EmbeddedData.ReadInt32(28035) <> 0) Then
          Exit Do
        End If
      Catch ex As Exception
      End Try
    Loop
  End Sub

  Public Property Expiry() As DateTime
    Get
      Validate2()
      Return LastCheck
    End Get
    Set(ByVal value As DateTime)
      If Not IsInitialized Then
        Throw New InvalidOperationException(StringResources.ReadString(40016))
      End If
      LastCheck = value
      ' DateTime.MaxValue stands for no expiry and clears the StatusFlags bit; any earlier date
      ' sets it.
      If LastCheck < DateTime.MaxValue Then
        StatusFlags = CType(CInt(StatusFlags) Or EmbeddedData.ReadInt32(28039), Global.StatusFlags)
        Return
      End If
      StatusFlags = CType(CInt(StatusFlags) And EmbeddedData.ReadInt32(28043), Global.StatusFlags)
    End Set
  End Property

  Public ReadOnly Property HasExpiry() As Boolean
    Get
      Validate2()
      Return If((CInt(StatusFlags) And EmbeddedData.ReadInt32(28047)) = EmbeddedData.ReadInt32(28051), 1, 0) = EmbeddedData.ReadInt32(28055)
    End Get
  End Property

  ''' <summary>
  ''' Reads through the Expiry getter, so Validate2 also runs on each call.
  ''' </summary>
  Friend Function IsExpired() As Boolean
    Return Expiry < DateTime.Now
  End Function

  Public Property LicenseBytes() As Byte()
    Get
      Validate2()
      Return Blob
    End Get
    Set(ByVal value As Byte())
      If Not IsInitialized Then
        Throw New InvalidOperationException(StringResources.ReadString(40016))
      End If
      ' Null and an empty array both remove the license data, leaving Blob as Nothing.
      If value Is Nothing OrElse value.Length = 0 Then
        Blob = Nothing
        StatusFlags = CType(CInt(StatusFlags) And EmbeddedData.ReadInt32(28059), Global.StatusFlags)
        Return
      End If
      Blob = value
      StatusFlags = CType(CInt(StatusFlags) Or EmbeddedData.ReadInt32(28063), Global.StatusFlags)
    End Set
  End Property

  Public Property LicenseText() As String
    Get
      Validate2()
      ' Base64 is produced only when the data flag is set; otherwise an empty string is returned
      ' rather than Nothing.
      If HasLicenseData Then
        Return Convert.ToBase64String(Blob)
      End If
      Return String.Empty
    End Get
    Set(ByVal value As String)
      If Not IsInitialized Then
        Throw New InvalidOperationException(StringResources.ReadString(40016))
      End If
      ' Unlike LicenseBytes, a null or empty string leaves existing data alone; invalid Base64
      ' makes FromBase64String throw FormatException before anything is stored. "AQID" decodes to
      ' bytes 1, 2, 3 and is stored through LicenseBytes, which also updates the flag.
      If value Is Nothing OrElse value.Length = 0 Then
        Return
      End If
      Dim data As Byte() = Convert.FromBase64String(value)
      LicenseBytes = data
    End Set
  End Property

  Public ReadOnly Property HasLicenseData() As Boolean
    Get
      Validate2()
      Return If((CInt(StatusFlags) And EmbeddedData.ReadInt32(28067)) = EmbeddedData.ReadInt32(28071), 1, 0) = EmbeddedData.ReadInt32(28075)
    End Get
  End Property

  ''' <summary>
  ''' Compares Blob with GetLocalMachineCode, lengths first and then byte by byte; any exception,
  ''' such as Blob being Nothing, becomes the embedded fallback result instead of escaping.
  ''' </summary>
  Public Overridable Function ValidateMachine() As Boolean
    Try
      Dim machineCode As Byte() = GetLocalMachineCode()
      If Blob.Length <> machineCode.Length Then
        Return EmbeddedData.ReadInt32(28079) <> 0
      End If
      Dim index As Integer
      For index = EmbeddedData.ReadInt32(28083) To Blob.Length - 1 Step EmbeddedData.ReadInt32(28091)
        If machineCode(index) <> Blob(index) Then
          Return EmbeddedData.ReadInt32(28087) <> 0
        End If
      Next
      Return EmbeddedData.ReadInt32(28095) <> 0
    Catch
      Return EmbeddedData.ReadInt32(28099) <> 0
    End Try
  End Function

  ''' <summary>
  ''' Walks candidate LicenseHost values, starting from one embedded constant and multiplying by
  ''' another until a limit is passed; for each value present in HostContext it appends the name, a
  ''' separator and the GetStateError message or a default text.
  ''' </summary>
  Public Function DescribeStatus() As String
    Dim sb As New System.Text.StringBuilder()
    Dim flag As Integer = EmbeddedData.ReadInt32(28103)
    While flag <= EmbeddedData.ReadInt32(28115)
      If (flag And CInt(HostContext)) <> 0 Then
        If sb.Length > EmbeddedData.ReadInt32(28107) Then
          sb.Append(StringResources.ReadString(44600))
        End If
        sb.Append(CType(flag, LicenseHost).ToString())
        sb.Append(StringResources.ReadString(2229))
        Dim stateError As Exception = GetStateError(CType(flag, LicenseHost))
        If stateError IsNot Nothing AndAlso Not ArrayUtil.IsNullOrEmpty(stateError.Message) Then
          sb.Append(stateError.Message)
        Else
          sb.Append(StringResources.ReadString(44605))
        End If
      End If
      flag *= EmbeddedData.ReadInt32(28111)
    End While
    Return sb.ToString()
  End Function
End Class

''' <summary>
''' Carries one check result from RunChecks to Validated2 handlers; fields are set internally and
''' only Result2 and Error are exposed.
''' </summary>
Public NotInheritable Class ValidationEventArgs
  Inherits EventArgs

  ''' <summary>
  ''' Nothing after a passing check; holds the thrown exception after a failed one.
  ''' </summary>
  Friend Error2 As System.Exception
  Friend Result As ReadTarget
  Friend StartedAt As System.DateTime
  Friend CheckedAt As System.DateTime

  Friend Sub New()
  End Sub

  Public ReadOnly Property Result2() As ReadTarget
    Get
      Return Result
    End Get
  End Property

  Public ReadOnly Property [Error]() As System.Exception
    Get
      Return Error2
    End Get
  End Property
End Class
