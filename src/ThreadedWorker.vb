''' <summary>
''' Runs a subclass's Run method on its own named thread and lets callers signal, wait for or abort
''' it. Start creates a ManualResetEvent together with the thread, and Run is expected to watch that
''' event through StopSignal. When Run returns or throws, ThreadProc clears the event, so a later
''' Start launches a new thread. Stop combines signalling with a timed join, and StopAll signals
''' every worker before joining any.
''' </summary>
Friend MustInherit Class ThreadedWorker
    Protected WorkerThread As System.Threading.Thread
    Private _stopSignal As System.Threading.ManualResetEvent

    Public MustOverride ReadOnly Property ThreadName() As String
    Protected MustOverride Sub Run()

    Protected Sub New()
    End Sub

    Public ReadOnly Property IsStopped() As Boolean
        Get
            ' Depends only on whether WorkerThread has been assigned, compared with an embedded
            ' value; it does not check whether the thread is still alive.
            Return If(WorkerThread Is Nothing, 1, 0) = EmbeddedData.ReadInt32(17208)
        End Get
    End Property

    Public Sub Start()
        StartWorker()
    End Sub

    Public Sub RequestStop()
        SignalStop()
    End Sub

    Public Sub Abort()
        AbortWorker()
    End Sub

    ''' <summary>
    ''' A timeout of -1 makes Thread.Join wait with no limit.
    ''' </summary>
    Public Function [Stop](Optional ByVal timeout As Integer = -1) As Boolean
        SignalStop()
        Return WaitForThread(timeout)
    End Function

    Public Function Join(Optional ByVal timeout As Integer = -1) As Boolean
        Return WaitForThread(timeout)
    End Function

    Public Sub Pause(ByVal milliseconds As Integer)
        System.Threading.Thread.Sleep(milliseconds)
    End Sub

    Public Shared Sub StopAll(ByVal timeout As Integer, ByVal ParamArray workers() As ThreadedWorker)
        For Each worker As ThreadedWorker In workers
            If worker Is Nothing Then Continue For
            worker.RequestStop()
        Next

        ' Joining only after every worker has been signalled lets them shut down in parallel; each
        ' join may still wait up to the full timeout, and the result is ignored.
        For Each worker As ThreadedWorker In workers
            If worker Is Nothing Then Continue For
            Dim joined As Boolean = worker.Join(timeout)
        Next
    End Sub

    Protected ReadOnly Property StopSignal() As System.Threading.ManualResetEvent
        Get
            Return _stopSignal
        End Get
    End Property

    Protected Overridable Sub OnStopped()
    End Sub

    Private Sub StartWorker()
        ' A non-null event marks a worker as running, so Start is ignored until ThreadProc has
        ' cleared it.
        If _stopSignal Is Nothing Then
            _stopSignal = New System.Threading.ManualResetEvent(EmbeddedData.ReadInt32(17228) <> 0)
            WorkerThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf ThreadProc))
            WorkerThread.Name = ThreadName
            WorkerThread.Start()
        End If
    End Sub

    Private Sub SignalStop()
        ' Local copy, so ThreadProc clearing the field between the check and Set cannot cause a
        ' null reference.
        Dim signal As System.Threading.ManualResetEvent = _stopSignal
        If Not signal Is Nothing Then
            Dim signaled As Boolean = signal.[Set]()
            ' Called on the caller's thread right after signalling, not when the worker thread
            ' actually exits.
            OnStopped()
        End If
    End Sub

    Private Sub AbortWorker()
        If Not WorkerThread Is Nothing Then WorkerThread.Abort()
    End Sub

    Private Function WaitForThread(ByVal timeout As Integer) As Boolean
        Dim result As Boolean = EmbeddedData.ReadInt32(17232) <> 0
        ' With no thread ever started, returns an embedded value without waiting.
        If WorkerThread Is Nothing Then Return EmbeddedData.ReadInt32(17236) <> 0
        If WorkerThread.Join(timeout) Then
            result = EmbeddedData.ReadInt32(17240) <> 0
        Else
            ' On timeout the result keeps its initial value and the thread name is logged.
            LogDispatcher.WriteAll(CType(EmbeddedData.ReadInt32(17244), LogLevel2), StringResources.ReadString(37408), New Object() {WorkerThread.Name})
        End If
        Return result
    End Function

    Private Sub ThreadProc()
        Try
            Run()
        Catch exception As System.Exception
            ' Exceptions from Run are logged with the thread name and not rethrown, so they end
            ' only this thread.
            LogDispatcher.WriteAll(CType(EmbeddedData.ReadInt32(17256), LogLevel2), StringResources.ReadString(37505), New Object() {WorkerThread.Name, exception})
        Finally
            ' Runs on every exit from Run, re-enabling Start; StopSignal returns Nothing from then
            ' on.
            _stopSignal = Nothing
        End Try
    End Sub

End Class
