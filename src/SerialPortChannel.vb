' Wraps a System.IO.Ports.SerialPort as a ConnectionBase. Connection settings live in fields until
' Connect builds a fresh port from them, opens it and attaches DataReceivedHandler, which passes
' the bytes it reads to the base class through OnDataReceived. The Open overloads store new
' settings and then call Connect. Disconnect reports the change before it closes the port, and
' ReleaseResources disposes the port. Changing a setting while a port is open has no effect until
' the next Connect.
Imports System.IO.Ports

''' <summary>
''' Serial port connection
''' </summary>
Friend NotInheritable Class SerialPortChannel
    Inherits ConnectionBase

#Region " Member Variables "
    ''' <summary>
    ''' Applied in milliseconds to each new port in Connect, so a blocking Read or Write gives up
    ''' with a TimeoutException after this long.
    ''' </summary>
    Private Const _ReadTimeout As Integer = 1000
    Private Const _WriteTimeout As Integer = 1500

    ''' <summary>
    ''' These defaults come from EmbeddedData when the object is built. The six-argument constructor
    ''' and Open overwrite all of them except the threshold, which can be changed only through its
    ''' property.
    ''' </summary>
    Private _ReceivedBytesThreshold As Integer = EmbeddedData.ReadInt32(3832)
    Private _PortName As String = Nothing
    Private _BaudRate As Integer = EmbeddedData.ReadInt32(3836)
    Private _DataBits As Integer = EmbeddedData.ReadInt32(3840)
    Private _Parity As Parity = CType(EmbeddedData.ReadInt32(3844), Parity)
    Private _StopBits As StopBits = CType(EmbeddedData.ReadInt32(3848), StopBits)
    Private _Handshake As Handshake = CType(EmbeddedData.ReadInt32(3852), Handshake)

    ''' <summary>
    ''' Nothing until the first Connect. Each later Connect disposes it and replaces it with a new
    ''' instance.
    ''' </summary>
    Private _serialPort As System.IO.Ports.SerialPort

#End Region

#Region " Properties "

    ''' <summary>
    ''' Like the other setting properties, this changes only the stored field, which is read the
    ''' next time Connect builds a port.
    ''' </summary>
    Public Property ReceivedBytesThreshold() As Integer
        Get
            Return _ReceivedBytesThreshold
        End Get
        Set(ByVal value As Integer)
            _ReceivedBytesThreshold = value
        End Set
    End Property

    Public Property PortName() As String
        Get
            Return _PortName
        End Get
        Set(ByVal value As String)
            _PortName = value
        End Set
    End Property

    Public Property DataBits() As Integer
        Get
            Return _DataBits
        End Get
        Set(ByVal value As Integer)
            _DataBits = value
        End Set
    End Property
    Public Property Parity() As Parity
        Get
            Return _Parity
        End Get
        Set(ByVal value As Parity)
            _Parity = value
        End Set
    End Property
    Public Property BaudRate() As Integer
        Get
            Return _BaudRate
        End Get
        Set(ByVal value As Integer)
            _BaudRate = value
        End Set
    End Property
    Public Property StopBits() As StopBits
        Get
            Return _StopBits
        End Get
        Set(ByVal value As StopBits)
            _StopBits = value
        End Set
    End Property
    Public Property Handshake() As Handshake
        Get
            Return _Handshake
        End Get
        Set(ByVal value As Handshake)
            _Handshake = value
        End Set
    End Property

    ''' <summary>
    ''' False before any Connect. After that it follows the port's own IsOpen, so it turns False
    ''' once Disconnect closes the port, even though the object is kept.
    ''' </summary>
    Public Overrides ReadOnly Property IsConnected() As Boolean
        Get
            If _serialPort Is Nothing Then
                Return False
            End If
            Return _serialPort.IsOpen
        End Get
    End Property

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New()



    End Sub
    Public Sub New(ByVal PortName As String, ByVal BaudRate As Integer, ByVal Parity As Parity, ByVal DataBits As Integer, ByVal StopBits As StopBits)
        ' Chains to the full constructor with no handshaking.
        Me.New(PortName, BaudRate, Parity, DataBits, StopBits, System.IO.Ports.Handshake.None)

    End Sub

    Public Sub New(ByVal PortName As String, ByVal BaudRate As Integer, ByVal Parity As Parity, ByVal DataBits As Integer, ByVal StopBits As StopBits, ByVal Handshake As Handshake)
        ' ReceivedBytesThreshold is not a parameter here, so it keeps its EmbeddedData default.
        MyBase.New()

        _PortName = PortName
        _BaudRate = BaudRate
        _Parity = Parity
        _DataBits = DataBits
        _StopBits = StopBits
        _Handshake = Handshake

    End Sub
#End Region

#Region " Methods "

    Public Overrides Function Connect() As Boolean

        ' Timeouts and event handlers
        If String.IsNullOrEmpty(_PortName) Then
            Throw New InvalidOperationException("Invalid PortName")
        End If

        If _BaudRate = EmbeddedData.ReadInt32(3724) Then
            Throw New InvalidOperationException("Invalid baud rate")
        End If

        Try
            ' The handler is detached from the previous port before it is disposed, so a stale
            ' port cannot call back into this object.
            If _serialPort IsNot Nothing Then
                RemoveHandler _serialPort.DataReceived, AddressOf DataReceivedHandler
                _serialPort.Dispose()
            End If
            _serialPort = New System.IO.Ports.SerialPort(_PortName, _BaudRate, _Parity, _DataBits, _StopBits)
            _serialPort.Handshake = _Handshake
            _serialPort.ReadTimeout = _ReadTimeout
            _serialPort.WriteTimeout = _WriteTimeout
            _serialPort.ReceivedBytesThreshold = _ReceivedBytesThreshold
            _serialPort.Open()
            ' Create a new SerialDataReceivedEventHandler.
            ' Wrap the DataReceived event with the SerialDataReceivedEventHandler.
            AddHandler _serialPort.DataReceived, New SerialDataReceivedEventHandler(AddressOf DataReceivedHandler)
            ' Listeners are told about the connection only after Open has succeeded and the
            ' handler has been attached.
            OnConnectionChanged(True)
            Return True

        Catch ex As Exception
            'Log
            LogDispatcher.WriteAll(LogLevel2.ErrorOccured, "Error opening serial port %1", New Object() {ex.Message})

            ' Any failure while building, configuring or opening the port is logged and reported
            ' as False. The object created before the failure stays in _serialPort.
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Open the serial port using the default parameters
    ''' </summary>
    ''' <returns>Returns true if the port was opened and false otherwise</returns>
    ''' <remarks></remarks>
    Public Function Open(ByVal PortName As String, ByVal BaudRate As Integer, ByVal Parity As Parity, ByVal DataBits As Integer, ByVal StopBits As StopBits) As Boolean
        Return Open(PortName, BaudRate, Parity, DataBits, StopBits, System.IO.Ports.Handshake.None)
    End Function

    ''' <summary>
    ''' Open the serial port
    ''' </summary>
    ''' <returns>Returns true if the port was opened and false otherwise</returns>
    ''' <remarks></remarks>
    Public Function Open(ByVal PortName As String, ByVal BaudRate As Integer, ByVal Parity As Parity, ByVal DataBits As Integer, ByVal StopBits As System.IO.Ports.StopBits, ByVal Handshake As Handshake) As Boolean
        ' The new settings are stored permanently, so a later plain Connect reuses them.
        _PortName = PortName
        _BaudRate = BaudRate
        _Parity = Parity
        _DataBits = DataBits
        _StopBits = StopBits
        _Handshake = Handshake

        Return Connect()
    End Function

    Public Overrides Sub Disconnect()
        Try
            ' Listeners are notified before Close runs. An exception from closing is logged and
            ' not rethrown.
            OnConnectionChanged(False)
            _serialPort.Close()
        Catch ex As Exception
            LogDispatcher.WriteAll(LogLevel2.ErrorOccured, "Error closing serial port %1", New Object() {ex.Message})
        End Try
    End Sub

    Public Overrides Function SendBytes(ByVal [buffer]() As Byte, ByVal count As Int32) As Boolean
        Try
            ' Pending output and any unread input are both dropped first, so leftovers from an
            ' earlier exchange are not sent and are not mixed into the reply. Then count bytes are
            ' written, starting at offset 0.
            _serialPort.DiscardOutBuffer()
            _serialPort.DiscardInBuffer()
            _serialPort.Write([buffer], 0, count)
            Return True
        Catch ex As Exception
            LogDispatcher.WriteAll(LogLevel2.CriticalErrorOccured, "Error writing to SerialPort. Error: '%1'", New Object() {ex.Message})
            ' A write timeout or any other write error is logged at the critical level and turned
            ' into a False result.
            Return False
        End Try
    End Function


    ''' <summary>
    ''' SerialPort raises DataReceived on its own worker thread. BytesToRead is a snapshot, and the
    ''' buffer is sized from it. The forwarded length is whatever Read actually returned: with 5
    ''' bytes waiting, a 5-byte array is read and OnDataReceived gets that array with the returned
    ''' count, which can be less than 5.
    ''' </summary>
    Private Overloads Sub DataReceivedHandler(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
        Try
            Dim count As Integer = _serialPort.BytesToRead
            ' Every waiting byte, including a single one, is read and delivered here.
            If count > 0 Then
                Dim result(count - 1) As Byte
                Dim read As Integer
                read = _serialPort.Read(result, 0, count)
                MyBase.OnDataReceived(result, read)
            End If
        Catch ex As Exception
            LogDispatcher.WriteAll(LogLevel2.ErrorOccured, "Serial port data receive exception: %1", New Object() {ex.Message})
        End Try

    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' used by destructors
    ''' </summary>
    ''' <param name="disposing">true to dispose managed resources</param>
    ''' <remarks></remarks>
    Protected Overrides Sub ReleaseResources(ByVal disposing As Boolean)
        ' The base class releases its resources first. The port is disposed only on the managed
        ' path, when disposing is True.
        MyBase.ReleaseResources(disposing)
        If disposing Then
            If Not _serialPort Is Nothing Then
                _serialPort.Dispose()
            End If
        End If


    End Sub
#End Region

#End Region

End Class
