''' <summary> Handles the receipt of all RFID Rx Frames. </summary>
Friend NotInheritable Class FrameReceiver
    Public Delegate Sub FrameHandler(ByVal RxFrame As ProtocolMessage)

    Public Event FrameReceived As FrameHandler
    Private RFIDPort As ConnectionBase
    Private RxData() As Byte

    Public Sub New()
        ReDim RxData(EmbeddedData.ReadInt32(8524) - 1)
    End Sub 'New

    REM Tests whether the connection is open [Or Not].
    Public ReadOnly Property IsOpen() As Boolean
        Get
            If RFIDPort Is Nothing Then
                Return False
            Else
                Return RFIDPort.IsConnected
            End If
        End Get
    End Property 'IsOpen

    Public Sub Attach(ByVal connection As ConnectionBase)
        ' A new buffer is allocated, so partial bytes from a previous connection are never carried
        ' over.
        ReDim RxData(EmbeddedData.ReadInt32(8500) - 1)
        RFIDPort = connection
        ' The handler is subscribed before connecting, so data that arrives at once is not missed.
        AddHandler RFIDPort.DataReceived, AddressOf RxEvtDelegate
        If Not connection.IsConnected Then
            Dim connected As Boolean = connection.Connect()
        End If
    End Sub 'Attach

    Public Sub Open(ByVal host As String, Optional ByVal port As Integer = 5048)
        REM	Clean up any previous connection
        Me.Detach()
        REM	Create it
        Dim client As New SocketClient(host, port)
        Call Attach(client)
    End Sub 'Open

    Public Sub Open(ByVal cPort As String, Optional ByVal baud As Integer = 57600, _
     Optional ByVal parity As IO.Ports.Parity = IO.Ports.Parity.None, _
     Optional ByVal databits As Integer = 8, _
     Optional ByVal stopbits As IO.Ports.StopBits = IO.Ports.StopBits.One)
        REM	Clean up any previous connection
        Me.Detach()
        REM	Create it
        Dim channel As New SerialPortChannel(cPort, baud, parity, databits, stopbits)
        Call Attach(channel)
    End Sub 'Open

    REM Stops listening and cleans up.
    Public Sub Detach()
        If RFIDPort IsNot Nothing Then
            RemoveHandler RFIDPort.DataReceived, AddressOf RxEvtDelegate
            If RFIDPort.IsConnected Then
                RFIDPort.Disconnect()
            End If
        End If
    End Sub 'Detach

    Public Function Send(ByVal message As ProtocolMessage) As Boolean
        Dim result As Boolean
        Try
            TraceFrame(StringResources.ReadString(22161), message)
            Dim bytes() As Byte = message.ToBytes()
            ' Attach or Open must run first. Any exception here, including a missing connection,
            ' returns the fixed fallback value instead of propagating.
            result = RFIDPort.SendBytes(bytes, bytes.Length)
        Catch ex As Exception
            Return EmbeddedData.ReadInt32(8504) <> 0
        End Try
        Return result
    End Function 'Send

    Private Sub RxEvtDelegate(ByVal sender As ConnectionBase, _
      ByVal data() As Byte, ByVal count As Integer)
        Dim pointer As Long
        Dim cbArray As BigEndianReader = Nothing
        Dim RxFrame As ProtocolMessage
        Dim version, command As Byte
        Dim typeCode As UShort
        Dim frameLength, frameId As UInteger

        Try
            ' Leftover bytes from the previous call go in front of the new chunk, so a frame split
            ' across two DataReceived events is parsed whole.
            cbArray = New BigEndianReader(ArrayOps.ConcatRange(Of Byte)(RxData, RxData.Length, data, count))
            pointer = EmbeddedData.ReadInt32(8508)
            Do While Not cbArray.EndOfStream
                ' Remember where this frame starts so a failed parse can rewind to it.
                pointer = cbArray.Position
                RxFrame = Nothing
                Try
                    RxFrame = ObjectReader.ReadObject(cbArray)
                Catch parseEx As Exception
                    REM Incomplete frame: rewind and wait for more data
                    cbArray.Position = pointer
                    ' A frame whose declared length is all here cannot grow: it is malformed, so
                    ' it is passed over and the frames after it are still read.
                    If cbArray.RemainingBytes >= 10 Then
                        ProtocolMessage.ReadHeaderFields(cbArray, version, command, typeCode, frameLength, frameId)
                        frameLength = Math.Max(frameLength, 10UI)
                        If cbArray.RemainingBytes >= frameLength Then
                            cbArray.Position = pointer + frameLength
                            Continue Do
                        End If
                    End If
                End Try
                ' A missing frame means the rest is incomplete. Stop here and keep those bytes.
                If RxFrame Is Nothing Then
                    Exit Do
                End If
                TraceFrame(StringResources.ReadString(22166), RxFrame)
                REM Fire the frame here
                RaiseEvent FrameReceived(RxFrame)
            Loop
            REM Keep the unparsed bytes for the next call
            RxData = cbArray.ReadBytes(CUInt(cbArray.RemainingBytes))
        Catch ex As Exception
            ' After an unexpected failure the unread bytes are kept once the chunk was combined;
            ' otherwise the buffer holds only a copy of this chunk.
            If cbArray IsNot Nothing Then
                RxData = cbArray.ReadBytes(CUInt(cbArray.RemainingBytes))
            Else
                RxData = ArrayOps.DuplicateArray(Of Byte)(data)
            End If
            Dim level As Integer = EmbeddedData.ReadInt32(8512)
            Dim text As String = StringResources.ReadString(22171)
            Dim args() As Object = New Object(EmbeddedData.ReadInt32(8516) - 1) {}
            args(EmbeddedData.ReadInt32(8520)) = ex
            LogDispatcher.WriteAll(CType(level, LogLevel2), text, args)
        End Try
    End Sub 'RxEvtDelegate

    Private Shared Sub TraceFrame(ByVal caption As String, ByVal RxFrame As ProtocolMessage)
    End Sub 'TraceFrame
End Class 'FrameReceiver
