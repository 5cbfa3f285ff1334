Imports System.IO.Ports
Imports System.Threading

''' <summary>
''' Client for an LLRP RFID reader that sends requests over a frame transport and raises events for reports and notifications.
''' </summary>
''' <remarks>
''' <para>Asynchronous messages are handled in the receiving thread, so be careful about event subscriber execution time.</para>
''' </remarks>
Friend NotInheritable Class RfidReaderClient
    Public Const MaxFrameSize As Int32 = 5084
    Public Const DefaultPort As Int32 = 4000

    ''' <summary>
    ''' The constructor replaces this instance, and FrameReceived is wired only to the replacement.
    ''' </summary>
    Protected _transport As FrameReceiver = New FrameReceiver()   'Transport that handles the LLRP connection and "read" thread
    ''' <summary>
    ''' Holds the connection attempt status that HandleReaderEvent writes. The connect methods
    ''' overwrite it before waiting, so an earlier attempt's result is not read as the new one.
    ''' </summary>
    Protected _lastResultCode As ReaderRegion = CType(EmbeddedData.ReadInt32(5056), ReaderRegion) 'Tracks last LLRP response result (for immediate operations)

    Private _ipAddress As String 'Holds the desired LLRP Reader IP address
    Private Const DefaultTimeout As Integer = 3000

    ''' <summary>
    ''' Filled by OnFrameReceived on the receiving thread and drained by ReceiveMessage on the
    ''' calling thread.
    ''' </summary>
    Private _responseQueue As BoundedQueue(Of ProtocolMessage) = New BoundedQueue(Of ProtocolMessage)(EmbeddedData.ReadInt32(5060))  'Queue of received response messages
    ''' <summary>
    ''' Manual-reset: once set, it stays signaled until Reset. Every successful wait is followed by
    ''' Reset, or the next wait would return at once with a stale result.
    ''' </summary>
    Private _responseSignal As ManualResetEvent  'Sync transaction thread indicator
    Private _transactionId As UInt32  'LLRP transaction ID
    Private ReadOnly _transactionLock As New Object() 'Guards _transactionId
    Private _lastStatus As LlrpStatus 'Tracks the last received LLRP status
    Private _lastError As ErrorMessage 'Tracks the last received LLRP Error object

    Public Sub New()
        ' Must be assigned before AddHandler. Frames from an instance assigned later would not
        ' reach OnFrameReceived.
        _transport = New FrameReceiver()
        AddHandler _transport.FrameReceived, AddressOf OnFrameReceived
        _transactionId = CUInt(EmbeddedData.ReadInt32(5064))
        ' When the initial state is signaled, the first wait returns immediately.
        _responseSignal = New ManualResetEvent(EmbeddedData.ReadInt32(5068) <> 0)
    End Sub
#Region "Public Events and Properties"
    ''' <summary>
    ''' Notifies any event subscribers that a reader connection has been opened or closed.
    ''' </summary>
    Public Event ConnectionChanged As ConnectionChangedHandler
    ''' <summary>
    ''' Carries an LLRP RO_ACCESS_REPORT received from the reader.
    ''' </summary>
    Public Event RoAccessReportReceived As RoAccessReportHandler
    ''' <summary>
    ''' Carries the event data of an LLRP reader event notification.
    ''' </summary>
    Public Event ReaderEventReceived As ReaderEventHandler
    ''' <summary>
    ''' Notifies any event subscribers that a keep-alive message was received from the reader.
    ''' </summary>
    Public Event KeepAliveReceived As KeepAliveHandler

    ''' <summary>
    ''' Gets or Sets the IPAddress of the LLRP Reader to open a connection to.
    ''' </summary>
    ''' <remarks>The IPAddress cannot be set while connected to a reader; invalid addresses are ignored.</remarks>
    Public Property IpAddress() As String
        Get
            Return _ipAddress
        End Get
        Set(ByVal value As String)
            'Cannot change host if connected
            If IsConnected Then Return
            'Validate the IP Address
            Dim HostIP As System.Net.IPAddress = Nothing
            Try
                ' Parse accepts only literal addresses. Host names and Nothing throw, and the
                ' stored address stays unchanged.
                HostIP = System.Net.IPAddress.Parse(value)
            Catch ex As Exception
                Return 'Do nothing if the Parse operation fails
            End Try
            'Store the IP Address
            _ipAddress = value
        End Set
    End Property
    ''' <summary>
    ''' Indicates the current reader connection state.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' AndAlso keeps IsOpen from being read when there is no transport.
            Return (Not _transport Is Nothing AndAlso _transport.IsOpen)
        End Get
    End Property
    ''' <summary>
    ''' Gets the last LLRP status received from the reader.
    ''' </summary>
    Public ReadOnly Property LastResult() As LlrpStatus
        Get
            Return _lastStatus
        End Get
    End Property
#End Region
#Region "Connection"
    ''' <summary>
    ''' Attaches an existing connection to the transport.
    ''' </summary>
    ''' <param name="connection">The connection to use.</param>
    Public Sub Connect(ByVal connection As ConnectionBase)
        'Pass the connection to the transport
        _transport.Attach(connection)
        'To prevent operational calls before the connection is ready, wait once it is open
        If _transport.IsOpen Then
            ' Blocks the calling thread. The pause is skipped when Attach did not open the
            ' connection.
            Thread.Sleep(EmbeddedData.ReadInt32(4600))
        End If
    End Sub
    ''' <summary>
    ''' Attempts a serial connection to the LLRP reader.
    ''' </summary>
    ''' <param name="portName">Serial port name.</param>
    ''' <param name="baudRate">Serial baud rate.</param>
    Public Sub ConnectSerial(ByVal portName As String, ByVal baudRate As Integer)
        'Pass the connection initiation to the transport
        _transport.Open(portName, baudRate, CType(EmbeddedData.ReadInt32(4604), Parity), EmbeddedData.ReadInt32(4608), CType(EmbeddedData.ReadInt32(4612), StopBits))
        'To prevent operational calls before the connection is ready, wait once it is open
        If _transport.IsOpen Then
            ' A failed open returns at once without the pause.
            Thread.Sleep(EmbeddedData.ReadInt32(4616))
        End If
    End Sub
    ''' <summary>
    ''' Attempts a connection to the LLRP reader on the default port.
    ''' </summary>
    ''' <param name="hostAddress">Host name or IP address of the reader.</param>
    Public Sub Connect(ByVal hostAddress As String)
        ' The port comes from embedded data, not from the DefaultPort constant.
        Me.Connect(hostAddress, EmbeddedData.ReadInt32(4620))
    End Sub
    ''' <summary>
    ''' Attempts a connection to the LLRP reader as specified.
    ''' </summary>
    ''' <param name="hostAddress">Host name or IP address of the reader.</param>
    ''' <param name="port">Service port of the reader.</param>
    Public Sub Connect(ByVal hostAddress As String, ByVal port As Integer)
        'Pass the connection initiation to the transport
        _transport.Open(hostAddress, port)
        'To prevent operational calls before the connection is ready, wait once it is open
        If _transport.IsOpen Then
            Thread.Sleep(EmbeddedData.ReadInt32(4624))
        End If
    End Sub
    ''' <summary>
    ''' Opens a serial connection with the LLRP reader and waits for the connection result.
    ''' </summary>
    ''' <returns>True on successful open.</returns>
    Public Function OpenConnection(ByVal portName As String, ByVal baudRate As Integer) As Boolean
        Try
            'Initialize an error state
            _lastResultCode = CType(EmbeddedData.ReadInt32(4628), ReaderRegion)
            'Begin an asynchronous connection
            Me.ConnectSerial(portName, baudRate)
            'Wait for a return result
            Dim result As Boolean = 0
            ' Blocks until HandleReaderEvent sets the signal on the receiving thread or the
            ' timeout elapses. ConnectSerial has already paused before this wait.
            If _responseSignal.WaitOne(EmbeddedData.ReadInt32(4636), EmbeddedData.ReadInt32(4640) <> 0) Then
                ' Reset so the next connection wait blocks again.
                _responseSignal.Reset()
                result = (CUShort(_lastResultCode) = EmbeddedData.ReadInt32(4644))
            End If
            Return result
        Catch ex As Exception
            Trace.WriteLine(ex, "RFIDReaderBase.ConnectSync")
            ' Return 0 converts to False, so any exception from the transport is logged and
            ' reported as a failed open.
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection with the LLRP reader on the default port and waits for the connection result.
    ''' </summary>
    ''' <returns>True on successful open.</returns>
    Public Function ConnectAndWait(ByVal hostAddress As String) As Boolean
        Return ConnectAndWait(hostAddress, EmbeddedData.ReadInt32(4664))
    End Function
    ''' <summary>
    ''' Opens a connection with the LLRP reader and waits for the connection result.
    ''' </summary>
    ''' <param name="hostAddress">Host name or IP address (v4) of a valid LLRP Reader.</param>
    ''' <param name="port">Service port of a valid LLRP Reader.</param>
    ''' <returns>True on successful open.</returns>
    Public Function ConnectAndWait(ByVal hostAddress As String, ByVal port As Integer) As Boolean
        Try
            'Initialize an error state
            _lastResultCode = CType(EmbeddedData.ReadInt32(4668), ReaderRegion)
            'Begin an asynchronous connection
            Me.Connect(hostAddress, port)
            'Wait for a connection result
            Dim result As Boolean
            ' WaitForResponse does not change its argument. The status compared below is whatever
            ' HandleReaderEvent stored before setting the signal.
            If Me.WaitForResponse(_lastResultCode) Then
                result = (CUShort(_lastResultCode) = EmbeddedData.ReadInt32(4672))
            Else
                result = False
            End If
            Return result
        Catch ex As Exception
            Trace.WriteLine(ex, "RFIDReaderBase.ConnectSync")
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Initiates a clean disconnect with the reader and will clean up any active connection.
    ''' </summary>
    Public Sub Disconnect()
        Try
            ' The close request is best effort. Its result and any exception are ignored so that
            ' Detach always runs.
            Try
                'Attempt a clean shutdown of the operation
                Dim closed As Boolean = Me.QueryCapabilities()
            Catch ex As Exception
                'Do nothing
            End Try
            'Initiates a disconnect of any active connection in the transport (clean or otherwise)
            Me._transport.Detach()
        Catch ex As Exception
            'No action
        End Try
    End Sub
    ''' <summary>
    ''' Waits for the response signal and resets it.
    ''' </summary>
    ''' <returns>True if the signal was received before the timeout.</returns>
    Public Function WaitForResponse(ByRef status As ReaderRegion) As Boolean
        ' Reset after a successful wait, so the next caller blocks until a new connection event
        ' arrives.
        If _responseSignal.WaitOne(EmbeddedData.ReadInt32(4696), EmbeddedData.ReadInt32(4700) <> 0) Then
            _responseSignal.Reset()
            Return 1
        End If
        Return 0
    End Function
#End Region
#Region "Reader Queries"
    ''' <summary>
    ''' Sends an LLRP Close Connection request to the LLRP Reader for use prior to shutdown operations.
    ''' </summary>
    Public Function QueryCapabilities() As Boolean
        ' SendRequest overwrites the message's TransactionId with the next one before sending.
        Return Me.SendRequest(New CloseConnectionMessage(CUInt(EmbeddedData.ReadInt32(4712))), Nothing)
    End Function
    ''' <summary>
    ''' Queries the LLRP protocol version supported by the reader.
    ''' </summary>
    ''' <param name="majorVersion">Receives the major version.</param>
    ''' <param name="minorVersion">Receives the minor version.</param>
    ''' <returns>True if a version was obtained.</returns>
    Public Function TryGetVersion(ByRef majorVersion As UShort, ByRef minorVersion As UShort) As Boolean

        'Initialize the output values as defaults
        majorVersion = CUShort(EmbeddedData.ReadInt32(4716))
        ' These defaults are what the caller gets on any failure, including exceptions.
        minorVersion = CUShort(EmbeddedData.ReadInt32(4720))
        'Initialize the boolean used to determine if the call was successful
        Dim result As Boolean = 0

        ' Any exception in this block, including one from reading a missing response, ends in
        ' False with the defaults still in place.
        Try
            'Forms the request
            Dim request As New GetSupportedVersionRequest(CUInt(EmbeddedData.ReadInt32(4724)))
            'Sends the request to the reader for handling
            Dim response As GetSupportedVersionResponse = Nothing
            Dim errorMsg As ErrorMessage = Nothing
            result = False
            If (Me.SendRequest(Of GetSupportedVersionResponse)(request, response, errorMsg) = True) Then
                If CUShort(response.Versions.StatusCode) = EmbeddedData.ReadInt32(4732) Then
                    majorVersion = response.MajorVersion
                    minorVersion = response.MinorVersion
                    result = True
                End If
            Else
                'Handle error response call
                If (Not errorMsg Is Nothing) AndAlso CUShort(errorMsg.Error.StatusCode) = EmbeddedData.ReadInt32(4740) Then
                    majorVersion = CUShort(EmbeddedData.ReadInt32(4744))
                    minorVersion = majorVersion  'Output the same value for both
                    result = True
                End If
            End If

            Return result
        Catch ex As Exception
            'No action
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Queries the reader capabilities for the given category.
    ''' </summary>
    ''' <param name="category">Requested capabilities category.</param>
    ''' <param name="parameters">Receives the returned capability parameters.</param>
    ''' <returns>True if the reader capabilities were returned successfully.</returns>
    Public Function TryGetRoSpecList(ByVal category As TagOperation, ByRef parameters As List(Of ProtocolElement)) As Boolean
        ' parameters stays Nothing unless the reader returns the success status.
        parameters = Nothing
        Dim response As GetReaderCapabilitiesResponse = Nothing
        Dim errorMsg As ErrorMessage = Nothing
        'Prepare the return result as false
        Dim result As Boolean = 0
        ' SendRequest assigns TransactionId from NextTransactionId before sending, whatever the
        ' constructor stored.
        Dim request As New GetReaderCapabilities(Me._transactionId, category)
        If (Me.SendRequest(Of GetReaderCapabilitiesResponse)(request, response, DirectCast(errorMsg, ErrorMessage)) = True) Then
            If CUShort(response.Status.StatusCode) = EmbeddedData.ReadInt32(4760) Then
                ' Copied into a new list so the caller can change it without touching the
                ' response's collection.
                parameters = New List(Of ProtocolElement)(response.Parameters)
                result = True
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Queries the reader configuration for the requested data.
    ''' </summary>
    ''' <param name="requestedData">Requested configuration data.</param>
    ''' <param name="parameters">Receives the returned configuration parameters.</param>
    ''' <returns>True on success.</returns>
    Public Function TryGetReports(ByVal requestedData As ReaderSetting, ByRef parameters As List(Of ProtocolElement), Optional ByVal antennaId As UShort = 0, Optional ByVal gpiPortNum As UShort = 0, Optional ByVal gpoPortNum As UShort = 0) As Boolean
        ' Antenna and port numbers are 0 when not given.
        Dim request As New GetReaderConfigMessage(Me._transactionId, antennaId, requestedData, gpiPortNum, gpoPortNum)
        Dim response As GetReaderConfigResponse = Nothing
        parameters = Nothing
        Dim result As Boolean = 0
        If Me.SendRequest(Of GetReaderConfigResponse)(request, response) Then
            If CUShort(response.Status.StatusCode) = EmbeddedData.ReadInt32(4776) Then
                parameters = New List(Of ProtocolElement)(response.Parameters)
                result = True
            End If
        End If
        Return result
    End Function
#End Region
#Region "Reader Configuration"
    ''' <summary>
    ''' Sends a SET_READER_CONFIG request to the reader.
    ''' </summary>
    ''' <returns>True if the reader accepted the request.</returns>
    Public Function TryStartInventory() As Boolean
        Dim request As New SetReaderConfigMessage(Me._transactionId, EmbeddedData.ReadInt32(4788) <> 0)
        Dim response As SetReaderConfigResponse = Nothing
        Dim result As Boolean = 0
        If Me.SendRequest(Of SetReaderConfigResponse)(request, response) Then
            result = CUShort(response.Status.StatusCode) = EmbeddedData.ReadInt32(4796)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Sends a reader configuration containing a single parameter.
    ''' </summary>
    ''' <param name="resetToFactoryDefaults">Whether the reader resets to factory defaults first.</param>
    ''' <param name="parameter">The configuration parameter.</param>
    ''' <returns>True if the reader accepted the configuration.</returns>
    Public Function TrySetReaderConfig(ByVal resetToFactoryDefaults As Boolean, ByVal parameter As ProtocolElement) As Boolean
        ' A Nothing parameter is sent as a one-element list containing Nothing.
        Return TrySetReaderConfig(resetToFactoryDefaults, New List(Of ProtocolElement)(New ProtocolElement() {parameter}))
    End Function
    ''' <summary>
    ''' Sends a reader configuration containing the given parameters.
    ''' </summary>
    ''' <param name="resetToFactoryDefaults">Whether the reader resets to factory defaults first.</param>
    ''' <param name="parameters">The configuration parameters.</param>
    ''' <returns>True if the reader accepted the configuration.</returns>
    Public Function TrySetReaderConfig(ByVal resetToFactoryDefaults As Boolean, ByVal parameters As List(Of ProtocolElement)) As Boolean
        Dim request As New SetReaderConfigMessage(Me._transactionId, resetToFactoryDefaults)
        Dim response As SetReaderConfigResponse = Nothing
        ' AddRange throws ArgumentNullException when parameters is Nothing, and nothing in this
        ' method catches it.
        request.Parameters.AddRange(parameters)
        Dim result As Boolean = 0
        If Me.SendRequest(Of SetReaderConfigResponse)(request, response) Then
            result = CUShort(response.Status.StatusCode) = EmbeddedData.ReadInt32(4840)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Sends an ENABLE_EVENTS_AND_REPORTS message without waiting for a response.
    ''' </summary>
    ''' <returns>True if the message was sent.</returns>
    Public Function TryRequestKeepAlive() As Boolean
        ' Sent through TransmitMessage directly, so NextTransactionId is not consumed and no reply
        ' is awaited. True only means the transport accepted the frame.
        Return Me.TransmitMessage(New EnableEventsAndReports(CUInt(EmbeddedData.ReadInt32(4844))))
    End Function
#End Region
#Region "ROSpecs"
    ''' <summary>
    ''' Deletes the ROSpec with the given identifier.
    ''' </summary>
    ''' <param name="roSpecId">Identifier of the ROSpec.</param>
    ''' <returns>True on successful deletion.</returns>
    Public Function TryDeleteRoSpec(ByVal roSpecId As UInt32) As Boolean
        Dim request As New DeleteRospec(Me._transactionId, roSpecId)
        Dim response As DeleteRospecResponse = Nothing
        Dim result As Boolean = 0
        If Me.SendRequest(Of DeleteRospecResponse)(request, response) Then
            result = CUShort(response.Status.StatusCode) = EmbeddedData.ReadInt32(4808)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Adds the given ROSpec to the reader.
    ''' </summary>
    ''' <param name="roSpec">The ROSpec to add.</param>
    ''' <returns>True if the reader accepted the ROSpec.</returns>
    Public Function TryExecute(ByVal roSpec As RoSpec) As Boolean
        Dim request As New AddRospec(Me._transactionId, roSpec)
        Dim response As AddRospecResponse = Nothing
        Dim errorMsg As ErrorMessage = Nothing
        Dim result As Boolean = 0
        If Me.SendRequest(Of AddRospecResponse)(request, response, errorMsg) Then
            ' _lastStatus is written only by this method, so LastResult reflects the last ROSpec
            ' add and not other calls.
            Me._lastStatus = response.Status
            result = CUShort(response.Status.StatusCode) = EmbeddedData.ReadInt32(4856)
        Else
            ' On timeout or an unmatched reply there is no error message, and _lastStatus keeps
            ' its previous value.
            If Not errorMsg Is Nothing Then
                'Set last error message
                Me._lastError = errorMsg
                'Set the last status property
                Me._lastStatus = Me._lastError.Error
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Enables the ROSpec with the given identifier.
    ''' </summary>
    ''' <param name="roSpecId">Identifier of the ROSpec.</param>
    ''' <returns>True on successful enable.</returns>
    Public Function TryGetAccessSpec(ByVal roSpecId As UInt32) As Boolean
        Dim request As New EnableRospecMessage(Me._transactionId, roSpecId)
        Dim response As EnableRospecResponseMessage = Nothing
        Dim result As Boolean = 0
        If Me.SendRequest(Of EnableRospecResponseMessage)(request, response) Then
            result = CUShort(response.Status.StatusCode) = EmbeddedData.ReadInt32(4868)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Disables the ROSpec with the given identifier.
    ''' </summary>
    ''' <param name="roSpecId">Identifier of the ROSpec.</param>
    ''' <returns>True on successful disable.</returns>
    Public Function TryDeleteAccessSpec(ByVal roSpecId As UInt32) As Boolean
        Dim request As New DisableRospecMessage(Me._transactionId, roSpecId)
        Dim response As DisableRospecResponseMessage = Nothing
        Dim result As Boolean = 0
        If Me.SendRequest(Of DisableRospecResponseMessage)(request, response) Then
            result = CUShort(response.Status.StatusCode) = EmbeddedData.ReadInt32(4880)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Starts the ROSpec with the given identifier.
    ''' </summary>
    ''' <param name="roSpecId">Identifier of the ROSpec.</param>
    ''' <returns>True on successful start.</returns>
    Public Function TryEnableAccessSpec(ByVal roSpecId As UInt32) As Boolean
        Dim request As New StartRospec(Me._transactionId, roSpecId)
        Dim response As StartRospecResponse = Nothing
        Dim result As Boolean = 0
        If Me.SendRequest(Of StartRospecResponse)(request, response) Then
            result = CUShort(response.Status.StatusCode) = EmbeddedData.ReadInt32(4892)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Stops the ROSpec with the given identifier.
    ''' </summary>
    ''' <param name="roSpecId">Identifier of the ROSpec.</param>
    ''' <returns>True on successful stop.</returns>
    Public Function TryDisableAccessSpec(ByVal roSpecId As UInt32) As Boolean
        Dim request As New StopRospec(Me._transactionId, roSpecId)
        Dim response As StopRospecResponse = Nothing
        Dim result As Boolean = 0
        If Me.SendRequest(Of StopRospecResponse)(request, response) Then
            result = CUShort(response.Status.StatusCode) = EmbeddedData.ReadInt32(4904)
        End If
        Return result
    End Function
#End Region
#Region "AccessSpecs"
    ''' <summary>
    ''' Deletes the AccessSpec with the given identifier.
    ''' </summary>
    ''' <param name="accessSpecId">Identifier of the AccessSpec.</param>
    ''' <returns>True on successful deletion.</returns>
    Public Function TryAddRoSpec(ByVal accessSpecId As UInt32) As Boolean
        Dim request As New DeleteAccessSpecMessage(Me._transactionId, accessSpecId)
        Dim response As DeleteAccessSpecResponse = Nothing
        Dim result As Boolean = 0
        If Me.SendRequest(Of DeleteAccessSpecResponse)(request, response) Then
            result = CUShort(response.Payload.StatusCode) = EmbeddedData.ReadInt32(4820)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Adds the given AccessSpec to the reader.
    ''' </summary>
    ''' <param name="accessSpec">The AccessSpec to add.</param>
    ''' <returns>True if the reader accepted the AccessSpec.</returns>
    Public Function TrySetAccessSpecConfig(ByVal accessSpec As AccessSpec) As Boolean
        Dim request As New AddAccessSpecMessage(Me._transactionId, accessSpec)
        Dim response As AddAccessSpecResponseMessage = Nothing
        Dim result As Boolean = 0
        If Me.SendRequest(Of AddAccessSpecResponseMessage)(request, response) Then
            result = CUShort(response.Status.StatusCode) = EmbeddedData.ReadInt32(4916)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Enables the AccessSpec with the given identifier.
    ''' </summary>
    ''' <param name="accessSpecId">Identifier of the AccessSpec.</param>
    ''' <returns>True on successful enable.</returns>
    Public Function TryGetRoSpecStatus(ByVal accessSpecId As UInt32) As Boolean
        Dim request As New EnableAccessSpec(Me._transactionId, accessSpecId)
        Dim response As EnableAccessSpecResponse = Nothing
        Dim result As Boolean = 0
        If Me.SendRequest(Of EnableAccessSpecResponse)(request, response) Then
            result = CUShort(response.Payload.StatusCode) = EmbeddedData.ReadInt32(4928)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Disables the AccessSpec with the given identifier.
    ''' </summary>
    ''' <param name="accessSpecId">Identifier of the AccessSpec.</param>
    ''' <returns>True on successful disable.</returns>
    Public Function TryGetReaderConfig(ByVal accessSpecId As UInt32) As Boolean
        Dim request As New DisableAccessSpec(Me._transactionId, accessSpecId)
        Dim response As DisableAccessSpecResponse = Nothing
        Dim result As Boolean = 0
        If Me.SendRequest(Of DisableAccessSpecResponse)(request, response) Then
            result = CUShort(response.Payload.StatusCode) = EmbeddedData.ReadInt32(4940)
        End If
        Return result
    End Function
#End Region
#Region "Send and Receive Transactions"
    ''' <summary>
    ''' Sends a request to the LLRP reader and returns the typed response.
    ''' </summary>
    ''' <typeparam name="TResponse">Expected response type.</typeparam>
    ''' <param name="request">An LLRP reader request message.</param>
    ''' <param name="response">Receives the response message.</param>
    ''' <param name="errorResponse">Receives an ErrorMessage if the reader returned one.</param>
    ''' <returns>True when the operation is successful.</returns>
    Public Function SendRequest(Of TResponse As ProtocolMessage)(ByVal request As ProtocolMessage, ByRef response As TResponse, Optional ByRef errorResponse As ErrorMessage = Nothing) As Boolean
        'Reset the response buffers
        response = Nothing
        errorResponse = Nothing
        'Sends the message to the LLRP reader and returns the response
        Dim received As ProtocolMessage = Nothing
        ' On a send failure, a timeout or a reply with another transaction ID, both outputs stay
        ' Nothing.
        If Not Me.SendRequest(request, received) Then
            Return 0
        End If
        'Reads the type of the returned message
        If received.ProtocolCode = EmbeddedData.ReadInt32(4948) Then
            'Populate the error response buffer
            errorResponse = TryCast(received, ErrorMessage)
            Return (EmbeddedData.ReadInt32(4952) <> 0)
        End If
        'Populate the input response buffer
        response = TryCast(received, TResponse)
        ' TryCast yields Nothing instead of throwing when the reply is not a TResponse.
        Return (If(response Is Nothing, 1, 0) = EmbeddedData.ReadInt32(4956))
    End Function
    ''' <summary>
    ''' Sends a request to the LLRP reader and returns a response.
    ''' </summary>
    ''' <param name="request">A transaction message.</param>
    ''' <param name="response">Receives the response data.</param>
    ''' <returns>True if successful.</returns>
    ''' <remarks>Under error conditions the response will be an ErrorMessage object.</remarks>
    Public Function SendRequest(ByVal request As ProtocolMessage, ByRef response As ProtocolMessage) As Boolean
        'Load the LLRP message with the next available transaction ID
        request.TransactionId = Me.NextTransactionId
        'Initializes the return buffer
        response = Nothing
        'Sends the message to the LLRP Reader and awaits a response
        Return Me.SendAndReceive(request, response)
    End Function
    ''' <summary>
    ''' Sends the request to the reader without waiting for a response.
    ''' </summary>
    ''' <param name="request">A transaction message.</param>
    ''' <returns>True when the message was sent.</returns>
    Public Function SendRequestNoResponse(ByVal request As ProtocolMessage) As Boolean
        'Populates the transaction ID of the message
        request.TransactionId = Me.NextTransactionId
        ' TransactionId is assigned here too, so fire-and-forget messages also advance
        ' the counter.
        Return Me.TransmitMessage(request)
    End Function
    ''' <summary>
    ''' Retrieves the next available transaction ID for the reader command.
    ''' </summary>
    Private Function NextTransactionId() As UInt32
        SyncLock _transactionLock
            ' Post-increment: the caller gets the value before the step.
            Dim current As UInt32 = Me._transactionId
            ' The mask widens the Int32 to a Long that holds its unsigned bits, so -1 becomes
            ' 4294967295 instead of overflowing CUInt. The bound is checked before adding, and at or
            ' above it the counter restarts instead of growing.
            If (Me._transactionId < CUInt(EmbeddedData.ReadInt32(4960) And &HFFFFFFFFL)) Then
                Me._transactionId += CUInt(EmbeddedData.ReadInt32(4964))
            Else
                Me._transactionId = CUInt(EmbeddedData.ReadInt32(4968))
            End If
            Return current
        End SyncLock
    End Function
    ''' <summary>
    ''' Sends a request and receives the matching response from the LLRP reader.
    ''' </summary>
    ''' <param name="request">The request message.</param>
    ''' <param name="response">Receives the response message.</param>
    ''' <returns>True when a response with the same transaction ID was received.</returns>
    ''' <remarks>Because communication is performed synchronously, only one read or write can be done at a time.</remarks>
    Private Function SendAndReceive(ByVal request As ProtocolMessage, ByRef response As ProtocolMessage) As Boolean
        Dim wasConnected As Boolean = Me.IsConnected
        Dim result As Boolean = 0
        response = Nothing
        Try
            If Me.TransmitMessage(request) Then
                'Use the next available response to check for success condition.
                Select Case Me.TryReceiveMessage(response, EmbeddedData.ReadInt32(4976))
                    Case True
                        'Skip replies left over from earlier requests
                        While response.TransactionId <> request.TransactionId AndAlso Me.TryReceiveMessage(response, EmbeddedData.ReadInt32(4976))
                        End While
                        'Verify that the result returned is for the same transaction ID as the request
                        If Not response Is Nothing AndAlso response.TransactionId = request.TransactionId Then
                            result = 1
                        End If
                    Case Else
                        'Do nothing; we've already applied default return values.
                End Select
            Else
                ' Reached only when the transport failed to send. Receive timeouts are logged in
                ' TryReceiveMessage.
                Trace.WriteLine("No response found for transaction ID " & request.TransactionId & " after timeout.")
            End If
        Catch ex As Exception
            Trace.WriteLine(ex, "StandardDAL.ReadSingle")
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Transmits the message to the reader.
    ''' </summary>
    ''' <param name="message">The message to send.</param>
    ''' <returns>True when the message was sent.</returns>
    Private Function TransmitMessage(ByVal message As ProtocolMessage) As Boolean
        Dim result As Boolean = 0
        Try
            'Sends the message to the LLRP reader
            If Me._transport.Send(message) Then
                ' Every protocol code is treated alike: True whenever the transport reports the
                ' send succeeded.
                Select Case message.ProtocolCode
                    Case Else
                        result = 1
                        Exit Select
                End Select
            End If
        Catch ex As Exception
            'No action
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Retrieves the next available LLRP response, or waits for one to arrive before the timeout has expired.
    ''' </summary>
    ''' <param name="response">Receives the response message.</param>
    ''' <param name="timeoutMs">Timeout in milliseconds.</param>
    Protected Function TryReceiveMessage(ByRef response As ProtocolMessage, Optional ByVal timeoutMs As Integer = -1) As Boolean
        Dim result As Boolean = 0
        'Reset the return buffer
        response = Nothing
        Try
            response = Me.ReceiveMessage(timeoutMs)
            ' A missing message is logged below. Exceptions from the queue are logged and give
            ' False.
            result = (If(response Is Nothing, 1, 0) = EmbeddedData.ReadInt32(5020))
            If response Is Nothing Then
                Trace.WriteLine("No response found after timeout.")
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.Message, "StandardDAL.ReadSingle")
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Retrieves the LLRP message from the current queue, waiting for up to a timeout.
    ''' </summary>
    ''' <param name="timeoutMs">Timeout in milliseconds.</param>
    ''' <returns>Nothing on timeout.</returns>
    Public Function ReceiveMessage(Optional ByVal timeoutMs As Integer = -1) As ProtocolMessage
        Dim message As ProtocolMessage = Nothing
        'Attempt to read the next response available from the input queue
        If _responseQueue.TryDequeue(message, timeoutMs) Then
            Return message
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Handler for frames received by the transport.
    ''' </summary>
    ''' <param name="message">LLRP message data.</param>
    Private Sub OnFrameReceived(ByVal message As ProtocolMessage)
        'Queue responses; dispatch all other messages
        If Not message.RequiresExtendedHeader Then
            _responseQueue.Enqueue(message)
            Return
        End If
        'Process asynchronous messages and commands
        Me.DispatchMessage(message)
    End Sub
    ''' <summary>
    ''' Processes each asynchronous message initiated by the reader.
    ''' </summary>
    ''' <param name="message">The LLRP message for processing.</param>
    Protected Sub DispatchMessage(ByVal message As ProtocolMessage)
        Try
            ' Codes are taken relative to a base, so the cases below are offsets 0 to 2 and any
            ' other code is ignored.
            Select Case message.ProtocolCode - EmbeddedData.ReadInt32(5044)
                Case 0   'RO_ACCESS_REPORT
                    'Raise subscriptions to the events.
                    RaiseEvent RoAccessReportReceived(Me, DirectCast(message, RoAccessReport))
                ' ReaderEventReceived is raised before HandleReaderEvent. If a subscriber throws,
                ' the Catch below skips local handling, so no connection result is stored and a
                ' waiting ConnectAndWait or OpenConnection runs into its timeout.
                Case 2   'READER_EVENT_NOTIFICATION
                    'Pass reader event notifications to each consumer
                    RaiseEvent ReaderEventReceived(Me, CType(message, ReaderEventNotification).EventData)
                    'Handle each event locally
                    Me.HandleReaderEvent(CType(message, ReaderEventNotification))
                Case 1   'KEEPALIVE
                    ' KeepAliveReceived is raised before the ack is sent, so a slow or throwing
                    ' subscriber delays or prevents the ack.
                    RaiseEvent KeepAliveReceived(Me)
                    'Acknowledge the keep-alive
                    Me.TransmitMessage(New KeepAliveAck(message.TransactionId))
            End Select
        Catch ex As Exception
            'No action
        End Try
    End Sub
    ''' <summary>
    ''' Handles all reader event notifications.
    ''' </summary>
    ''' <param name="notification">An LLRP reader event object with specific event parameters.</param>
    Private Sub HandleReaderEvent(ByVal notification As ReaderEventNotification)
        For Each entry As ProtocolElement In notification.EventData.Entries
            Select Case entry.TypeCode - EmbeddedData.ReadInt32(5048)
                Case 7
                    'Store the connection attempt status and signal any waiting caller
                    Me._lastResultCode = DirectCast(entry, ConnectionAttemptEvent).Status
                    ' This is the only place the response signal is set, so OpenConnection and
                    ' WaitForResponse can only succeed when this entry arrives.
                    Me._responseSignal.Set()
                Case 8
                    ' Stores a fixed code without setting the signal, so a waiting caller keeps
                    ' waiting until its timeout or a connection attempt entry.
                    Me._lastResultCode = CType(EmbeddedData.ReadInt32(5052), ReaderRegion)
                ' The remaining event kinds are accepted and ignored.
                Case 6
                Case 3
                Case 0
                Case 1
                Case 2
            End Select
        Next
    End Sub
#End Region

    Public Delegate Sub ConnectionChangedHandler(ByVal sender As RfidReaderClient, ByVal IsConnected As Boolean)
    Public Delegate Sub ReaderEventHandler(ByVal sender As RfidReaderClient, ByVal ReaderEventNtfData As ReaderEventNotificationData)
    Public Delegate Sub KeepAliveHandler(ByVal sender As RfidReaderClient)
    Public Delegate Sub RoAccessReportHandler(ByVal sender As RfidReaderClient, ByVal accessReport As RoAccessReport)
End Class
