''' <summary>
''' Logs messages to a file.
''' </summary>
''' 
Friend NotInheritable Class FileLogTarget
    Inherits LoggerBase

#Region " Fields "

    ''' <summary>
    ''' The directory where the log files are written.
    ''' </summary>
    ''' 
    Protected _directoryPath As String = Nothing

    ''' <summary>
    ''' The prefix of the names of the files where logging messages are written.
    ''' </summary>
    ''' 
    Protected _filePrefix As String = Nothing

#End Region

#Region " Construction "

    ''' <summary>
    ''' The lock object used to synchronize multi-threaded access logging.
    ''' </summary>
    ''' 
    Protected _syncRoot As Object = New Object

    ''' <summary>
    ''' Creates an instance of this type.
    ''' </summary>
    ''' 
    ''' <param name="level">The verbosity level of this appender.</param>
    ''' <param name="logDirectory">The name of the log directory.</param>
    ''' <param name="prefix">The prefix of the files into which logs are written.</param>
    ''' 
    Public Sub New(ByVal level As LogLevel2, ByVal logDirectory As String, ByVal prefix As String)

        MyBase.New(level)

        SetDirectoryPath(logDirectory)
        _filePrefix = prefix

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns the fully qualified, expanded name of the directory into which information
    ''' will be logged.
    ''' </summary>
    ''' 
    Public Property DirectoryPath() As String
        Get
            Return _directoryPath
        End Get
        Set(ByVal value As String)
            SetDirectoryPath(value)
        End Set
    End Property

    ''' <summary>
    ''' Returns the prefix of the files to which logs are written.
    ''' </summary>
    Public ReadOnly Property FilePrefix() As String
        Get
            Return _filePrefix
        End Get
    End Property

    ''' <summary>
    ''' Returns the path to the log file for the current date.
    ''' </summary>
    ''' 
    Public ReadOnly Property CurrentFilePath() As String
        Get
            ' The result follows Date.Now, so it names a new file after local midnight.
            Return BuildFilePath(Date.Now())
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Expands the directory path, creates the directory if needed and stores it.
    ''' </summary>
    ''' 
    ''' <param name="path">The log directory.</param>
    ''' 
    Public Sub SetDirectoryPath(ByVal path As String)
        ' Any failure, such as an invalid path or denied access, is swallowed. _directoryPath then
        ' keeps its previous value, which is Nothing if this is the first call.
        Try

            ' A relative path is resolved against the process's current directory.
            path = IO.Path.GetFullPath(path)
            If (Not IO.Directory.Exists(path)) Then
                Dim di As IO.DirectoryInfo = IO.Directory.CreateDirectory(path)
            End If
            _directoryPath = path

        Catch ce As Exception

        End Try
    End Sub

#End Region

#Region " Logging to Output "

    ''' <summary>
    ''' Format the logging message and delegates writing to the file to the AppendLine method.
    ''' </summary>
    ''' 
    ''' <param name="timestamp">The time the logging message occurred.</param>
    ''' <param name="level">The verbosity level of the logging message.</param>
    ''' <param name="message">The logging message.</param>
    ''' <param name="args">Args to the message to be formatted.</param>
    ''' 
    Protected Friend Overrides Function TryWrite(ByVal timestamp As Date, ByVal level As LogLevel2, ByVal message As String, ByVal ParamArray args() As Object) As Boolean

        Try
            ' The result is not used, but a message whose placeholders do not match args throws
            ' here. In that case nothing is written and False is returned.
            Dim msg As String = String.Format(message, args)
            Return Me.AppendLine(timestamp, FormatMessage(timestamp, level, message, args))
        Catch ex As Exception

        End Try
        Return False

    End Function

    ''' <summary>
    ''' Builds the path of the log file for the given date.
    ''' </summary>
    ''' 
    ''' <param name="day">The date of the log file.</param>
    ''' <returns>The path of the log file.</returns>
    ''' 
    Protected Function BuildFilePath(ByVal day As Date) As String
        ' With prefix "reader" the name is "reader.yyyy-MM-dd.txt". The day comes from the message
        ' timestamp, not the clock, so each message lands in the file for the day it occurred.
        Return IO.Path.Combine(_directoryPath, _filePrefix & "." & day.ToString("yyyy-MM-dd") & ".txt")
    End Function

    ''' <summary>
    ''' Opens the file for writing and logs the message to file.
    ''' </summary>
    ''' 
    ''' <param name="timestamp">The time the logging message occurred.</param>
    ''' <param name="message">The formatted logging message.</param>
    ''' 
    Protected Function AppendLine(ByVal timestamp As Date, ByVal message As String) As Boolean

        Try
            ' The directory is checked on every write, so it is recreated if it has been removed
            ' since construction.
            If Not IO.Directory.Exists(_directoryPath) Then
                Dim di As IO.DirectoryInfo = IO.Directory.CreateDirectory(_directoryPath)
            End If

            ' The lock belongs to this instance, so two instances sharing a directory and prefix
            ' do not serialise against each other.
            SyncLock _syncRoot
                Dim s As String = BuildFilePath(timestamp)
                ' The file is opened in append mode and closed after each line, so no handle stays
                ' open between writes.
                Using wr As New IO.StreamWriter(s, True, System.Text.Encoding.UTF8)
                    wr.WriteLine(message)
                End Using
            End SyncLock
            Return True
        Catch ex As Exception

        End Try
        Return False

    End Function

#End Region

End Class
