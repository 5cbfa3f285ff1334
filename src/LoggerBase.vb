''' <summary>
''' Base of the log targets. A message at or above the target's level goes to TryWrite; a lower
''' one is dropped.
''' </summary>
Friend MustInherit Class LoggerBase

    Private ReadOnly _level As LogLevel2

    Public Sub New()
        Me.New(LogLevel2.All)
    End Sub

    Public Sub New(ByVal level As LogLevel2)
        _level = level
    End Sub

    ''' <summary>
    ''' Writes one message; True when it was written.
    ''' </summary>
    Protected Friend MustOverride Function TryWrite(ByVal timestamp As Date, ByVal level As LogLevel2, ByVal message As String, ByVal ParamArray args() As Object) As Boolean

    Public Function Log(ByVal level As LogLevel2, ByVal message As String, ByVal ParamArray args() As Object) As Boolean
        If level < _level Then
            Return False
        End If
        Return TryWrite(Date.Now, level, message, args)
    End Function

    ''' <summary>
    ''' Log, with this target locked for the write.
    ''' </summary>
    Public Function LogGuarded(ByVal level As LogLevel2, ByVal message As String, ByVal ParamArray args() As Object) As Boolean
        SyncLock Me
            Return Log(level, message, args)
        End SyncLock
    End Function

    ''' <summary>
    ''' One log line: time, level, then the message with its arguments filled in.
    ''' </summary>
    Protected Function FormatMessage(ByVal timestamp As Date, ByVal level As LogLevel2, ByVal message As String, ByVal ParamArray args() As Object) As String
        Return timestamp.ToString("HH:mm:ss.fff") & " " & level.ToString() & " " & String.Format(message, args)
    End Function

End Class
