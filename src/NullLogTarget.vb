''' <summary>
''' Accepts logging messages and discards them.
''' </summary>
''' 
Friend NotInheritable Class NullLogTarget
    Inherits LoggerBase

#Region " Construction "

    ''' <summary>
    ''' Creates an instance of this type.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates an instance of this type.
    ''' </summary>
    ''' 
    ''' <param name="level">The verbosity level of this appender.</param>
    ''' 
    Public Sub New(ByVal level As LogLevel2)
        ' The level is only stored by the base class; this type never writes anything.
        MyBase.New(level)
    End Sub

#End Region

#Region " Logging to Output "

    ''' <summary>
    ''' Discards the logging message.
    ''' </summary>
    ''' 
    ''' <param name="timestamp">The time the logging message occurred.</param>
    ''' <param name="level">The verbosity level of the logging message.</param>
    ''' <param name="message">The logging message.</param>
    ''' <param name="args">Args to the message to be formatted.</param>
    ''' 
    Protected Friend Overrides Function TryWrite(ByVal timestamp As Date, ByVal level As LogLevel2, ByVal message As String, ByVal ParamArray args() As Object) As Boolean

        Try
            ' Success is always reported, so a discarded message counts as written.
            Return True
        Catch ex As Exception

        End Try
        Return False

    End Function

#End Region

End Class
