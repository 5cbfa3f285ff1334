Imports System.Diagnostics
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net
Imports System.Collections.Generic
Imports System

#Region " Socket Extensions "

''' <summary>
''' Common extension class for the common socket functionalities
''' </summary>
Friend Module SocketHelpers

#Region " Manual Connection Timeout Handling "

    ''' <summary>
    ''' Connects to the intended end point and decides if the connection timeout period
    ''' </summary>
    ''' FOR TCP CLIENT CONNECTIONS
    ''' <param name="socket">System.Net.SOCK.Socket</param>
    ''' <param name="endPoint">System.Net.EndPoint</param>
    ''' <param name="timeout">Default 1000 msec ( Time in msec's to Timeout</param>
    ''' <returns>Returns True on Connection Success and false on connection failure</returns>
    Public Function ConnectWithTimeout(ByRef socket As Socket, endPoint As System.Net.EndPoint, Optional timeout As Integer = 1000) As Boolean

        ' Waits at most timeout milliseconds. On timeout or failure the socket is closed and
        ' cannot be reused.
        Dim result As Boolean = False
        Dim asyncResult As IAsyncResult = socket.BeginConnect(endPoint, Nothing, Nothing)

        If asyncResult IsNot Nothing Then
            ' Wait for the connection
            Dim signaled As Boolean = asyncResult.AsyncWaitHandle.WaitOne(timeout, False)

            ' See if we got connected
            If signaled And socket.Connected Then
                ' The connection was successful
                socket.EndConnect(asyncResult)
                result = True

            Else
                ' else timeout occured
                socket.Close()
            End If
        Else
            ' the connection was not made at all
            socket.Close()
        End If

        Return result
    End Function


    ''' <summary>
    ''' Connects to the intended end point and decides if the connection timeout period
    ''' </summary>
    '''
    Public Function ConnectWithTimeout(ByRef socket As Socket, address As IPAddress, port As Integer, Optional timeout As Integer = 1000) As Boolean

        Dim remoteEndPoint As New IPEndPoint(address, port)
        Return ConnectWithTimeout(socket, remoteEndPoint, timeout)

    End Function

    ''' <summary>
    ''' Connects to the intended end point and decides if the connection timeout period
    ''' </summary>
    '''
    Public Function ConnectWithTimeout(ByRef socket As Socket, host As String, port As Integer, Optional timeout As Integer = 1000) As Boolean
        Dim address As System.Net.IPAddress = Nothing

        Try
            ' A literal IP address skips DNS. A parse failure is ignored on purpose so the
            ' host is tried as a name instead.
            address = System.Net.IPAddress.Parse(host)

            ' Safety Code
        Catch exp As Exception
        End Try

        ' if it is not a valid IP address, it may be a valid hostname
        If address Is Nothing Then
            ' resolve hostname
            Dim addresses = System.Net.Dns.GetHostEntry(host).AddressList

            ' Take the first address listed that matches the socket's address family
            If addresses IsNot Nothing AndAlso addresses.Length > 0 Then
                ' Only one resolved address is tried. There is no fallback to the
                ' others. Without a family match, the first address listed is used.
                address = addresses(0)
                For Each candidate As IPAddress In addresses
                    If candidate.AddressFamily = socket.AddressFamily Then
                        address = candidate
                        Exit For
                    End If
                Next
            End If
        End If

        If address IsNot Nothing Then
            Return ConnectWithTimeout(socket, address, port, timeout)
        End If

        ' When no address is found, the socket is returned unclosed, unlike the timeout path.
        Return False
    End Function

#End Region

#Region " Socket Keep ALive Extensions "

    ''' <summary>
    ''' Apply Keep Alive functionality on the socket at socket level
    ''' </summary>
    Public Sub SetKeepAlive(socket As Socket, keepAliveTime As UInteger, keepAliveInterval As UInteger)

        ' http://msdn.microsoft.com/en-us/library/dd877220(v=vs.85).aspx
        Dim ioControlCode As Integer
        Dim enabled As UInteger

        ' Holds three consecutive 4-byte values, 12 bytes in all: the enable flag at offset 0,
        ' the time at offset 4 and the interval at offset 8.
        Dim inValue As Byte() = New Byte(11) {}

        ' net_keep_alive_enabled Enable or disable keep-alive. (boolean, ULONG equivalent)
        ' net_keep_alive_timeout The timeout, in seconds, with no activity until the first keep-alive packet is sent.
        ' net_keep_alive_interval The interval, in seconds, between when successive keep-alive packets are sent if no acknowledgement is received.

        ' The native structure
        '   struct tcp_keepalive {
        '    u_long  onoff;
        '    u_long  keepalivetime;
        '    u_long keepaliveinterval;
        '   };

        ' Set the KeepAlive Time
        If (keepAliveTime = 0 And keepAliveInterval = 0) Then
            ' Keep-alive is turned off only when both values are zero. If just one is
            ' non-zero, it is enabled and the zero value is passed through unchanged.
            enabled = 0

        Else
            enabled = 1
        End If

        ' Copy the enable or disable flags
        Array.Copy(BitConverter.GetBytes(enabled), 0, inValue, 0, 4)

        ' Now copy the KeepAliveTime to the array of bytes
        Array.Copy(BitConverter.GetBytes(keepAliveTime), 0, inValue, 4, 4)

        ' Now copy the keepaliveinterval
        Array.Copy(BitConverter.GetBytes(keepAliveInterval), 0, inValue, 8, 4)

        Dim outValue As Byte() = New Byte((12) - 1) {}

        ' Now call the IOControl using the interop
        ' SIO_KEEPALIVE_VALS equivalent value -1744830460
        ioControlCode = -1744830460
        ' The result is not checked. IOControl reports failure by throwing, and that exception
        ' is not caught here.
        Dim result As Integer = socket.IOControl(ioControlCode, inValue, outValue)
    End Sub

    ''' <summary>
    ''' Tokenize string array similar to that of the ruby implementation and returns a string
    ''' array on success else null
    ''' </summary>
    Public Function SplitByDelimiter(ByVal source As String, delimiter As String) As String()

        Dim tailLength As Integer
        Dim tokens As List(Of String)
        Dim delimiterIndex, position As Integer
        Dim result As String()
        Dim tokenLength, i As Integer

        ' Null validations and check for default string implementation
        If String.IsNullOrEmpty(source) Then
            ' A null or empty source gives Nothing, not an empty array. An empty delimiter
            ' gives the whole source as a single element.
            Return Nothing

        ElseIf String.IsNullOrEmpty(delimiter) Then
            Return New String(0) {source}
        End If

        ' This is where we collect tokens
        tokens = New List(Of String)()

        ' Where we are now, in the source string
        position = 0

        ' The next delimiter following "pos", if any
        delimiterIndex = source.IndexOf(delimiter, position)

        ' Every delimiter yields a token, so adjacent and trailing delimiters produce empty
        ' strings. For example, "a,,b," split on "," gives {"a", "", "b", ""}.
        While delimiterIndex <> -1

            ' Length of one token
            tokenLength = delimiterIndex - position

            ' Take one token
            tokens.Add(source.Substring(position, tokenLength))

            ' Skip the delimiter
            position = delimiterIndex + delimiter.Length

            ' call IndexOf till you find it
            delimiterIndex = source.IndexOf(delimiter, position)
        End While

        ' And the tail after the last delimiter (or all of it)
        ' that belongs to the final substring
        tailLength = source.Length - position
        ' The tail is always added, so the result has one more element than there are
        ' delimiters found.
        tokens.Add(source.Substring(position, tailLength))

        ' Now generated the substring array
        result = New String(tokens.Count - 1) {}

        ' Copy the pieces to the lists
        For i = 0 To tokens.Count - 1
            result(i) = tokens(i).ToString()
        Next

        Return result
    End Function

#End Region

End Module

#End Region
