Imports System.Net
Imports System.Net.Sockets

#Region " TCPClient Impl "
''' <summary>
''' TCP client over an IPv4 socket. After a successful connect it keeps one receive pending at a
''' time and passes each received chunk to OnDataReceived.
''' </summary>
Friend NotInheritable Class SocketClient
    Inherits ConnectionBase

#Region " Constants "

    Private Const ConnectTimeout As Integer = 1000 ' One second

#End Region

#Region " Constructors "
    ''' <summary>
    ''' Default Constructor
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Accepts Host name and port to connect to
    ''' </summary>
    ''' <param name="host">string</param>
    ''' <param name="port">int</param>
    Public Sub New(host As String, port As Integer)
        MyBase.New()
        Me.Host = host
        Me.Port = port
    End Sub

#End Region

#Region " Private Members "

    ' Real Socket object
    Private clientSocket As Socket

    ' Stores the host name to connect to
    Private hostName As String = Nothing

    ' Store the Port to be Opened on
    Private portNumber As Integer = -1

#End Region

#Region " Methods and Properities "

    Public Overrides ReadOnly Property IsConnected() As Boolean
        Get
            ' Socket.Connected reflects the last send or receive, so a peer that dropped
            ' silently can still read as connected here.
            If (Me.clientSocket Is Nothing) Then
                Return False

            Else
                ' Return teh soket Connections status
                Return Me.clientSocket.Connected
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets or Sets the host name to connect to
    ''' </summary>
    ''' 
    Public Property Host() As String
        Get
            Return Me.hostName
        End Get
        Set(value As String)
            Me.hostName = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or Sets the port to connect to
    ''' </summary>
    Public Property Port() As Integer
        Get
            Return Me.portNumber
        End Get
        Set(value As Integer)
            Me.portNumber = value
        End Set
    End Property

    Public ReadOnly Property RemoteEndPoint() As System.Net.IPEndPoint
        Get
            If Not (Me.clientSocket Is Nothing) Then
                ' This is Nothing before Connect and whenever the socket's endpoint is not an
                ' IPEndPoint.
                Return TryCast(Me.clientSocket.RemoteEndPoint, IPEndPoint)
            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Opens the connection
    ''' </summary>
    ''' <returns>bool</returns>
    Public Overrides Function Connect() As Boolean
        ' A missing host or unset port throws instead of returning False. Only failures during
        ' the connect itself become False.
        If (String.IsNullOrEmpty(Me.hostName)) Then
            Throw New InvalidOperationException(StringResources.ReadString(7312))
        ElseIf (Me.portNumber = -1) Then
            Throw New InvalidOperationException(StringResources.ReadString(7367))
        End If

        Try
            ' Initialize the Socket
            If Me.clientSocket IsNot Nothing Then
                Me.clientSocket.Close()
            End If
            Me.clientSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

            ' Now connect the socket
            If (SocketHelpers.ConnectWithTimeout(Me.clientSocket, Me.hostName, Me.portNumber)) Then
                ' Listen for the data
                Dim state As New ReceiveState()
                ' The state object carries the buffer into ReceiveCallback, which posts the
                ' next receive. This is the only place the receive loop starts.
                Me.clientSocket.BeginReceive(state.Buffer, 0, state.Buffer.Length, SocketFlags.None, AddressOf Me.ReceiveCallback, state)

                ' True only means the receive is posted. Data arrives later on a callback
                ' thread, not on the caller's thread.
                Return True

            Else
                ' Else the connection was a failed and the socket is closed
                Return False
            End If

        Catch exp As SocketException
            ' Connection failed
            LogDispatcher.WriteAll(LogLevel2.Error, StringResources.ReadString(7410), exp.Message)
            ' The connection to the TCP client failed
            Return False

        Catch exp As Exception
            ' The connection to the TCP Client failed
            LogDispatcher.WriteAll(LogLevel2.Error, StringResources.ReadString(7410), exp.Message)
            ' Make sure that the communication channel is closed if it was open
            Me.clientSocket.Close()
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Opens the connection
    ''' </summary>
    ''' <returns>bool</returns>
    Public Overloads Function Connect(host As String, port As Integer) As Boolean
        ' Overwrites the stored host and port, so later calls to Connect() reuse them.
        Me.hostName = host
        Me.portNumber = port
        Return Me.Connect()
    End Function

    ''' <summary>
    ''' Stops the active connection
    ''' Closes all active connections,listening etc
    ''' </summary>
    Public Overrides Sub Disconnect()
        ' Check to see if there is a socket to close
        Try
            ' Errors are logged and not rethrown, so the caller gets no signal that the
            ' disconnect failed.
            Me.clientSocket.Shutdown(SocketShutdown.Both)

        Catch exp As Exception
            LogDispatcher.WriteAll(LogLevel2.Error, StringResources.ReadString(7515), exp.Message)
        Finally
            If Me.clientSocket IsNot Nothing Then
                Me.clientSocket.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sends the buffer to the device
    ''' </summary>
    ''' <param name="buffer"></param>
    Public Overrides Function SendBytes(buffer As Byte(), count As Integer) As Boolean
        Try
            Dim sent As Integer = -1
            Dim success As Boolean = False

            ' Success requires Send to report the full count. A partial send returns
            ' False without sending the rest.
            sent = Me.clientSocket.Send(buffer, count, SocketFlags.None)

            If (sent = count) Then
                success = True
            Else
                success = False
            End If

            Return success

        Catch exp As Exception
            ' Failure in sending the buffer
            LogDispatcher.WriteAll(LogLevel2.Error, StringResources.ReadString(7610), exp.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Callback function when the data is received
    ''' </summary>
    ''' <param name="result"></param>
    Private Sub ReceiveCallback(result As IAsyncResult)
        ' This runs on a callback thread, where an escaped exception would end the
        ' application, so everything is caught here.
        Try
            ' No Exceptions, the connection is okay
            If Me.clientSocket.Connected Then
                ' Extract the data structure
                Dim state = TryCast(result.AsyncState, ReceiveState)
                ' A read of zero bytes means the peer closed its side. No new receive is
                ' posted then, and the loop ends.
                If (state IsNot Nothing) Then
                    ' Read the stream and copy the contents into the user buffer
                    ' Get the number of bytes received
                    Dim bytesRead As Integer = Me.clientSocket.EndReceive(result)
                    ' Process received Bytes only if > 0
                    If (bytesRead > 0) Then
                        ' Raise back the OnreceivedEvent
                        Me.OnDataReceived(state.Buffer, bytesRead)
                        ' Now as the buffer is constant, they Null the buffer before reusing it
                        state.Buffer = New Byte(8191) {}
                        ' Now you wait for the next data
                        Dim nextResult As IAsyncResult = Me.clientSocket.BeginReceive(state.Buffer, 0, state.Buffer.Length, SocketFlags.None, AddressOf Me.ReceiveCallback, state)
                    End If
                End If
            End If

        Catch exp As Exception
            ' After any exception no further receive is posted, so no more data arrives until
            ' the next Connect.
            LogDispatcher.WriteAll(LogLevel2.Error, StringResources.ReadString(7693), exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the connection
    ''' </summary>
    Protected Overrides Sub ReleaseResources(disposing As Boolean)
        ' Shutdown is attempted only on a connected socket, since shutting down an unconnected
        ' socket raises an error.
        MyBase.ReleaseResources(disposing)

        If (disposing) Then
            ' Clear the managed resources
            If Me.clientSocket IsNot Nothing Then
                ' Clode the socket connections
                If Me.clientSocket.Connected Then
                    Me.clientSocket.Shutdown(SocketShutdown.Both)
                End If

                Me.clientSocket.Close()
            End If
        End If
    End Sub

#End Region

#Region "Private classes"

    ''' <summary>
    ''' Data structure that stores a communication socket and the data buffer
    ''' Buffer Size is 8KB
    ''' </summary>
    Private NotInheritable Class ReceiveState
        ' Buffer Size is 8KB
        Public Const BufferSize As Integer = 1024 * 8
        ' Data Buffer
        Public Buffer As Byte()
        ' Real Socket object
        Public WorkSocket As Socket = Nothing

        Public Sub New()
            ' Initialize
            Me.Buffer = New Byte(BufferSize - 1) {}
        End Sub
    End Class

#End Region

End Class

#End Region
