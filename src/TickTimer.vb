''' <summary>
''' Wraps System.Threading.Timer so that each tick invokes the given EventHandler on a thread-pool
''' thread, passing itself as sender and empty event args. CreatedAt records when the timer was
''' built. Stop, which Dispose also calls, disposes the timer and clears the field, so later calls
''' do nothing.
''' </summary>
Friend NotInheritable Class TickTimer
	Implements IDisposable

	Private timerCallback As System.Threading.TimerCallback
	Private tickHandler As EventHandler
	Friend CreatedAt As DateTime
	Private callbackTimer As System.Threading.Timer

	Friend Sub New(ByVal dueTime As UInteger, ByVal period As UInteger, ByVal tickHandler As EventHandler)
		Me.tickHandler = tickHandler
		timerCallback = New System.Threading.TimerCallback(AddressOf OnTimerTick)
		callbackTimer = New System.Threading.Timer(timerCallback, Nothing, dueTime, period)
		CreatedAt = DateTime.Now
	End Sub

	Private Sub OnTimerTick(ByVal state As Object)
		If tickHandler IsNot Nothing Then
			tickHandler.Invoke(Me, EventArgs.Empty)
		End If
	End Sub

	Private Sub Dispose() Implements IDisposable.Dispose
		[Stop]()
	End Sub

	Friend Sub [Stop]()
		If callbackTimer IsNot Nothing Then
			callbackTimer.Dispose()
			callbackTimer = Nothing
		End If
	End Sub

End Class
