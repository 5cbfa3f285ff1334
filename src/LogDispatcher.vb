''' <summary>
''' Holds the appenders currently configured for logging.
''' </summary>
''' 
Friend NotInheritable Class LogDispatcher

#Region " Fields "

    ''' <summary>
    ''' This discarding target is present before any configuration. AddTarget leaves it in place;
    ''' only ClearTargets or RemoveTarget drop it.
    ''' </summary>
    Private Shared _targets As List(Of LoggerBase) = New List(Of LoggerBase)({New NullLogTarget(LogLevel2.All)})

#End Region

#Region " Methods "

    ''' <summary>
    ''' Clears the logging methods.
    ''' </summary>
    ''' 
    Shared Sub ClearTargets()
        ' Every member locks the list itself, so the list cannot change while WriteAll or FlushAll
        ' is enumerating it.
        SyncLock _targets
            _targets.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds a logging method to the list of logging methods.
    ''' </summary>
    ''' 
    ''' <param name="appndr">A logging method instance.</param>
    ''' 
    Shared Sub AddTarget(ByVal appndr As LoggerBase)
        SyncLock _targets
            ' Duplicates, as judged by Equals, are ignored, so a target receives each message
            ' once.
            If Not _targets.Contains(appndr) Then
                _targets.Add(appndr)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes a logging method from the collection of logging methods.
    ''' </summary>
    ''' 
    ''' <param name="appndr">A logging method instance.</param>
    ''' 
    Shared Sub RemoveTarget(ByVal appndr As LoggerBase)
        SyncLock _targets
            If _targets.Contains(appndr) Then
                _targets.Remove(appndr)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Tells each appender instance to log the message.
    ''' </summary>
    ''' 
    ''' <param name="level">That Level at which the message is logged.</param>
    ''' <param name="message">The message to be logged.</param>
    ''' <param name="args">Formats to the message to be logged.</param>
    ''' 
    Shared Sub WriteAll(ByVal level As LogLevel2, ByVal message As String, ByVal ParamArray args() As Object)

        ' The lock is held while every target writes, so slow file I/O delays all logging callers.
        SyncLock _targets
            For Each appndr As LoggerBase In _targets
                ' A target that throws is skipped, so the later targets still receive the message.
                Try
                    appndr.Log(level, message, args)
                Catch ex As Exception

                End Try
            Next

        End SyncLock

    End Sub

    ''' <summary>
    ''' Tells each appender instance to log the message.
    ''' </summary>
    ''' 
    ''' <param name="level">That Level at which the message is logged.</param>
    ''' <param name="message">The message to be logged.</param>
    ''' <param name="args">Formats to the message to be logged.</param>
    ''' 
    Shared Sub FlushAll(ByVal level As LogLevel2, ByVal message As String, ByVal ParamArray args() As Object)

        SyncLock _targets
            For Each appndr As LoggerBase In _targets
                ' Unlike WriteAll, there is no catch around each target here.
                appndr.LogGuarded(level, message, args)
            Next
        End SyncLock

    End Sub

#End Region

End Class
