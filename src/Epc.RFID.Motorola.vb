''' <summary>
''' Abstract connection that sends bytes or text and raises events for connection changes and
''' incoming data. Subclasses supply Connect, Disconnect, IsConnected and the counted SendBytes,
''' which the other send overloads call. Subclasses report incoming bytes through OnDataReceived,
''' which raises DataReceived and, when a delimiter is set, splits the text into lines, keeping the
''' unfinished tail in _pendingText between calls. Dispose runs ReleaseResources, which subclasses
''' may override.
''' </summary>
Friend MustInherit Class ConnectionBase : Implements IDisposable

    '  Communication

    Public Delegate Sub LineReceivedHandler(ByVal Sender As ConnectionBase, ByVal Line As String)
    Public Delegate Sub DataReceivedHandler(ByVal Sender As ConnectionBase, ByVal Data() As Byte, ByVal Count As Integer)
    Public Delegate Sub ConnectionChangedHandler(ByVal Sender As ConnectionBase, ByVal IsConnected As Boolean)

    Public Event ConnectionChanged As ConnectionChangedHandler
    Public Event DataReceived As DataReceivedHandler

    Public Event LineReceived As LineReceivedHandler

    ''' <summary>
    ''' Nothing turns line splitting off, leaving only DataReceived.
    ''' </summary>
    Protected _delimiter As String = Nothing
    Public Property Delimiter() As String
        Get
            Return _delimiter
        End Get
        Set(ByVal value As String)
            _delimiter = value
        End Set
    End Property
    Protected _pendingText As String = ""

    Private _disposed As Boolean

    Public MustOverride Function Connect() As Boolean

    Public MustOverride Sub Disconnect()

    Public MustOverride Function SendBytes(ByVal buffer() As Byte, ByVal count As Integer) As Boolean

    Public MustOverride ReadOnly Property IsConnected() As Boolean

    Public Overridable Function SendText(ByVal text As String) As Boolean
        ' Text is sent as UTF-8, while received text is decoded as ASCII.
        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(text)
        Return Me.SendBytes(bytes, bytes.Length)
    End Function

    Public Overridable Function SendBytes(ByVal buffer() As Byte) As Boolean
        Return Me.SendBytes(buffer, buffer.Length)
    End Function

    Protected Overridable Sub OnConnectionChanged(ByVal connected As Boolean)

        RaiseEvent ConnectionChanged(Me, connected)

    End Sub

    Protected Overridable Sub OnDataReceived(ByVal data() As Byte, ByVal count As Integer)

        RaiseEvent DataReceived(Me, data, count)

        If _delimiter IsNot Nothing Then
            Me.ProcessReceivedText(data, count, _delimiter)
        End If

    End Sub

    Protected Overridable Sub OnLineReceived(ByVal line As String)

        RaiseEvent LineReceived(Me, line)

    End Sub

    Private Sub ProcessReceivedText(ByVal data() As Byte, ByVal count As Integer, ByVal separator As String)

        Try
            ' ASCII decoding turns any byte above 127 into a question mark.
            Dim text As String = _pendingText & System.Text.Encoding.ASCII.GetString(data, 0, count)
            If text Is Nothing Then Return
            If text.Length <= 0 Then Return
            Dim lines() As String = SocketHelpers.SplitByDelimiter(text, separator)
            If lines.Length <= 0 Then Return

            ' A single piece means no delimiter has arrived yet, so all text so far is held for
            ' the next call.
            If lines.Length = 1 Then
                _pendingText = lines(0)
                Return
            Else
                ' The last piece is treated as unfinished and kept; if "ABC" then "DE" are
                ' returned for pending "AB" plus "C", delimiter and "DE", line "ABC" is raised and
                ' "DE" waits.
                _pendingText = lines(lines.Length - 1)
                ReDim Preserve lines(lines.Length - 2)
            End If

            ' _pendingText is already updated, so an exception from a LineReceived handler is
            ' swallowed below and drops the remaining lines of this batch.
            For Each line As String In lines
                Me.OnLineReceived(line)
            Next line
        Catch ex As Exception
        End Try

    End Sub

    Protected Overridable Sub ReleaseResources(ByVal disposing As Boolean)
        ' Makes repeated Dispose calls do nothing; overrides should call this base to set the
        ' flag.
        If _disposed Then Return
        _disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.ReleaseResources(True)
        System.GC.SuppressFinalize(Me)
    End Sub

End Class
