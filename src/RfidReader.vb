' Drives an RFID reader through RfidReaderClient from a worker thread. Callers post ReaderMessage
' commands to a bounded queue, and Run connects when needed and drains that queue into
' ProcessMessage. Connect opens a client and runs InitializeReader, which calls StopReader, reads
' identification and capabilities into the channel and frequency tables, and sends the reader
' configuration. Inventory commands build an RoSpec from the per-antenna settings in _samples,
' snapping each requested value to the nearest table entry. Reports from the client are re-queued,
' turned into TagInfo lists by ProcessTagReports, posted again and raised as TagsRead. _status
' decides which reports are kept, and _readCompleted lets WaitForRead and WaitForInventory block
' until a stop or cancel message has been handled.
Partial Friend NotInheritable Class RfidReader
    Inherits ThreadedWorker

    Protected Const VendorId As UInteger = 14220
    ''' <summary>
    ''' Untyped constants take Integer from their products: 10000, 60000 and 60000.
    ''' </summary>
    Const IdleWaitTime = 1000 * 10
    Const ConnectTimeout = 1000 * 60
    Const RequestTimeout = 1000 * 60

    ''' <summary>
    ''' Milliseconds added to Now after each queue drain in Run; if that deadline passes during the
    ''' polling loop, the reader version is probed.
    ''' </summary>
    Private _readTimeout As Integer = EmbeddedData.ReadInt32(1628)
    ''' <summary>
    ''' Non-zero test on a value from EmbeddedData; Connect overwrites it from another EmbeddedData
    ''' slot after each successful initialization.
    ''' </summary>
    Private _detailedReports As Boolean = EmbeddedData.ReadInt32(1632) <> 0

    Const MaxAntennas = 4

    ''' <summary>
    ''' The shared constructor runs once, before the first RfidReader is created or a shared member
    ''' is used, so every factory is registered before OpenClient can create a client.
    ''' </summary>
    Shared Sub New()
        MessageFactory2.RegisterMessageTypes()
        MessageFactory.Register()
        DefaultRecordFactory.Register()
        EmployeeRecordFactory.Register()
        ParameterFactory.Register()
    End Sub

    Friend Delegate Sub ConnectionChangedHandler(ByVal IsConnected As Boolean)
    Friend Delegate Sub TagReportHandler(ByVal sender As RfidReader, ByVal TagList As List(Of TagInfo))
    Friend Delegate Sub ReaderEventHandler(ByVal sender As RfidReader, ByVal Status As ReaderEventArgs)

    ''' <summary>
    ''' Raised with True by Connect after InitializeReader succeeds, and with False by every
    ''' Disconnect call, even when no client exists.
    ''' </summary>
    Friend Event ConnectionChanged As ConnectionChangedHandler
    Friend Event TagRead2(ByVal sender As RfidReader, ByVal Tag As RfidReader.TagInfo)
    ''' <summary>
    ''' Raised only from ProcessMessage while it handles a TagsRead message, so handlers run on the
    ''' worker thread that executes Run.
    ''' </summary>
    Friend Event TagsRead As TagReportHandler

    ''' <summary>
    ''' Raised by SetStatus only when the status actually changes; the argument is the new status.
    ''' </summary>
    Friend Event StatusChanged As ReaderEventHandler
    Friend Event Idle(ByVal sender As RfidReader)

    ''' <summary>
    ''' ProcessMessage acts on ReadTag, CancelReadTag, TagRead, ReadTagStart, TagsRead and
    ''' InventoryStop; a message with any other command is dequeued and dropped without effect.
    ''' </summary>
    Friend Enum ReaderCommand
        ReadTag
        CancelReadTag
        TagRead

        FinishRecodeStart
        FinishRecodeStop

        RecodeTagStart
        RecodeTagStop
        TagRecoded

        KillTag
        CancelKillTag
        TagKilled
        TagKillFailed

        ReadTagStart
        ReadTagStop
        TagsRead
        InventoryStart
        InventoryStop

        WriteTagStart
        WriteTagStop

        ReWriteTagStart
        ReWriteTagStop

        TagWritten
        TagWriteFailed

        ProcessTimeout

        GetReaderStatus
    End Enum

    ''' <summary>
    ''' One queued unit of work. The payload type depends on Command: PendingRequest for ReadTag,
    ''' List(Of TagReportData) for TagRead, List(Of TagInfo) for TagsRead. ProcessMessage reads it
    ''' with TryCast, so a payload of the wrong type arrives as Nothing.
    ''' </summary>
    Friend NotInheritable Class ReaderMessage
        Public Command As RfidReader.ReaderCommand
        Public Payload As Object

        Public Sub New(ByVal commandValue As RfidReader.ReaderCommand)
            Me.New(commandValue, Nothing)
        End Sub

        Public Sub New(ByVal commandValue As RfidReader.ReaderCommand, ByVal payloadValue As Object)
            Me.Command = commandValue
            Me.Payload = payloadValue
        End Sub

        ''' <summary>
        ''' Used for logging: a ReadTag message without payload gives "ReadTag", and a payload adds
        ''' ": " followed by the payload's own ToString.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sResult = Me.Command.ToString
            If Me.Payload IsNot Nothing Then
                sResult &= ": " & Me.Payload.ToString
            End If
            Return sResult
        End Function
    End Class

    ''' <summary>
    ''' Result record for one observed tag, built by ProcessTagReports and delivered in the TagsRead
    ''' list; Epc and Error stay Nothing unless a constructor fills them.
    ''' </summary>
    Public NotInheritable Class TagInfo

        Public TagId As EpcTag2
        Public Rssi As Int32

        Public Antenna As SByte
        Public Epc As List(Of UShort)

        Public IsFlagged As Boolean = False
        Public [Error] As WriteOpSpecResult

        ''' <summary>
        ''' The tag goes through AddressParser.Resolve even on this overload, so TagId holds what
        ''' Resolve returns rather than the argument itself.
        ''' </summary>
        Public Sub New(ByVal tag As EpcTag2, ByVal rssiValue As Int32, ByVal antennaValue As SByte)
            Me.TagId = AddressParser.Resolve(tag)
            Me.Rssi = rssiValue
            Me.Antenna = antennaValue
        End Sub

        ''' <summary>
        ''' Resolves the bit vector first and chains to another constructor with the result.
        ''' </summary>
        Public Sub New(ByVal tag As BitVector3, ByVal rssiValue As Int32, ByVal antennaValue As SByte)
            Me.New(AddressParser.Resolve(tag), rssiValue, antennaValue)
        End Sub

        Public Sub New(ByVal tag As BitVector3, ByVal rssiValue As Int32, ByVal antennaValue As SByte, ByVal epcWords As List(Of UShort))
            Me.New(tag, rssiValue, antennaValue)
            ' AddRange copies the words into a list owned by this TagInfo, so later changes to the
            ' caller's list do not show here; a Nothing list leaves Epc as Nothing.
            If epcWords IsNot Nothing Then
                Me.Epc = New List(Of UShort)
                Me.Epc.AddRange(epcWords)
            End If
        End Sub

        ''' <summary>
        ''' Adds the write result that ToString reports as "&lt;Result&gt; passed".
        ''' </summary>
        Public Sub New(ByVal tag As BitVector3, ByVal rssiValue As Int32, ByVal antennaValue As SByte, ByVal epcWords As List(Of UShort), ByVal writeResult As WriteOpSpecResult)
            Me.New(tag, rssiValue, antennaValue, epcWords)
            Me.[Error] = writeResult
        End Sub

        Public ReadOnly Property EpcHex As String
            Get
                ' A missing list and an empty one both give Nothing, so callers test for Nothing
                ' rather than an empty string; otherwise the words are joined with the same
                ' ArrayOps call that ToString uses.
                If Me.Epc Is Nothing OrElse Me.Epc.Count = 0 Then
                    Return Nothing
                Else
                    Return ArrayOps.JoinFormatted(Of UShort)(Me.Epc.ToArray, "PC", "")
                End If
            End Get
        End Property

        ''' <summary>
        ''' Example: TagId set, Antenna 2, RSSI -61, Epc and Error present gives "Tag EPC hash
        ''' &lt;id&gt;; Antenna 2; RSSI -61 (&lt;words&gt;); &lt;Result&gt; passed". Unlike EpcHex,
        ''' an empty Epc list still adds the bracketed part. Any exception while formatting yields
        ''' "Empty tag", the same text as a missing TagId.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sResult = ""

            Try
                If Me.TagId IsNot Nothing Then
                    sResult = String.Format("Tag EPC hash {0}; Antenna {1}; RSSI {2}", Me.TagId.ToString, Me.Antenna, Me.Rssi)
                    If Me.Epc IsNot Nothing Then
                        sResult &= " (" & ArrayOps.JoinFormatted(Of UShort)(Me.Epc.ToArray, "PC", "") & ")"
                    End If
                    If Me.[Error] IsNot Nothing Then
                        sResult &= "; " & Me.[Error].Result.ToString & " passed"
                    End If
                Else
                    sResult = "Empty tag"
                End If
            Catch ex As Exception
                sResult = "Empty tag"
            End Try

            Return sResult
        End Function
    End Class

    ''' <summary>
    ''' Requested settings for one antenna, kept in _samples by antenna id; BuildRoSpec turns each
    ''' into an antenna configuration, snapping both values to the nearest supported table entries.
    ''' </summary>
    Public NotInheritable Class Sample
        Public Frequency As Double
        Public Channel As Integer

        Sub New(ByVal frequencyValue As Double, ByVal channelValue As Integer)
            Me.Frequency = frequencyValue
            Me.Channel = channelValue
        End Sub
    End Class

    Partial Private NotInheritable Class FrequencyTable
        ''' <summary>
        ''' Sorted by key, mapping each key to the reader's index for it; Add stores its second
        ''' argument as the key. ReadCapabilities fills it with receive sensitivity values as keys
        ''' and their indexes as values.
        ''' </summary>
        Protected _entries As SortedList(Of UShort, UShort)
        Protected Const NoiseFloor As Integer = -80

        Public Sub New()
            Me._entries = New SortedList(Of UShort, UShort)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return Me._entries.Count
            End Get
        End Property

        ''' <summary>
        ''' Reverse lookup: finds the first entry, in key order, whose stored index equals the
        ''' argument and returns its key. ContainsValue and IndexOfValue both scan linearly. An
        ''' index not present returns a value read from EmbeddedData.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As UShort) As UShort
            Get
                If Me._entries.ContainsValue(index) Then
                    Return Me._entries.Keys(Me._entries.IndexOfValue(index))
                End If
                Return CUShort(EmbeddedData.ReadInt32(1668))
            End Get
        End Property

        ''' <summary>
        ''' Shifts the requested value into key space by an EmbeddedData offset, snaps it with
        ''' Nearest(UShort), then shifts back by another EmbeddedData offset. CUShort throws
        ''' OverflowException if the shifted value falls outside 0 to 65535.
        ''' </summary>
        Public Function Nearest(ByVal sensitivity As Integer) As Integer
            Dim key As UShort = CUShort(sensitivity - EmbeddedData.ReadInt32(1676))
            Dim nearestKey As UShort = Me.Nearest(key)
            Dim result As Integer = EmbeddedData.ReadInt32(1680) + nearestKey
            Return result
        End Function

        ''' <summary>
        ''' Snaps a key to the closest stored key. With keys 10, 20 and 30: key 24 returns 20
        ''' because 24-20=4 is less than 30-24=6; key 25 returns 30 because a tie goes to the larger
        ''' key; key 35 passes every key and returns the last one, 30. A table whose Count does not
        ''' exceed an EmbeddedData threshold returns an EmbeddedData default without searching.
        ''' </summary>
        Public Function Nearest(ByVal key As UShort) As UShort
            If Me.Count <= EmbeddedData.ReadInt32(1684) Then
                Return CUShort(EmbeddedData.ReadInt32(1688))
            End If
            Dim previousKey As UShort = CUShort(EmbeddedData.ReadInt32(1692))
            For Each currentKey As UShort In Me._entries.Keys
                If currentKey > key Then
                    If key - previousKey < currentKey - key Then
                        Return previousKey
                    End If
                    Return currentKey
                End If
                previousKey = currentKey
            Next
            Return previousKey
        End Function

        ''' <summary>
        ''' Same shift as Nearest(Integer), but also reports the stored index of the chosen entry;
        ''' channelValue is that entry's key mapped back through Channel.
        ''' </summary>
        Public Sub Nearest(ByVal sensitivity As Integer, ByRef index As Integer, ByRef channelValue As Integer)
            Dim key As UShort = CUShort(sensitivity - EmbeddedData.ReadInt32(1696))
            Dim nearestKey As UShort = CUShort(EmbeddedData.ReadInt32(1700))
            Me.Nearest(key, index, nearestKey)
            channelValue = Me.Channel(nearestKey)
        End Sub

        ''' <summary>
        ''' Both outputs are set to EmbeddedData defaults first and stay there when the table is too
        ''' small. Unlike Nearest(UShort), a key above every entry also leaves the defaults, because
        ''' the loop ends without assigning. With keys 10 and 20 stored against indexes 1 and 2, key
        ''' 14 yields index 1 and key 10.
        ''' </summary>
        Public Sub Nearest(ByVal key As UShort, ByRef index As Integer, ByRef nearestKey As UShort)
            index = EmbeddedData.ReadInt32(1704)
            nearestKey = CUShort(EmbeddedData.ReadInt32(1708))
            If Me.Count <= EmbeddedData.ReadInt32(1712) Then
                Return
            End If
            Dim previousIndex As UShort = CUShort(EmbeddedData.ReadInt32(1716))
            Dim previousKey As UShort = CUShort(EmbeddedData.ReadInt32(1720))
            For Each pair As KeyValuePair(Of UShort, UShort) In Me._entries
                If pair.Key > key Then
                    If key - previousKey < pair.Key - key Then
                        index = previousIndex
                        nearestKey = previousKey
                        Return
                    End If
                    index = pair.Value
                    nearestKey = pair.Key
                    Return
                End If
                previousIndex = pair.Value
                previousKey = pair.Key
            Next
        End Sub

        ''' <summary>
        ''' The value for a table key: the inverse of the key mapping in Nearest(Integer).
        ''' </summary>
        Public Function Channel(ByVal key As UShort) As Integer
            Return EmbeddedData.ReadInt32(1680) + key
        End Function

        ''' <summary>
        ''' Converts a requested value to the reader's index: shift by an EmbeddedData offset, snap
        ''' to the nearest key, then look that key up. A shifted value outside 0 to 65535 makes
        ''' CUShort throw.
        ''' </summary>
        Public Function GetIndex(ByVal channelValue As Integer) As UShort
            Return Me.GetIndex(Me.Nearest(CUShort(channelValue - EmbeddedData.ReadInt32(1724))))
        End Function

        ''' <summary>
        ''' Exact key lookup; a key not in the table returns an EmbeddedData default instead of
        ''' throwing.
        ''' </summary>
        Public Function GetIndex(ByVal key As UShort) As UShort
            If Me._entries.ContainsKey(key) Then
                Return Me._entries(key)
            End If
            Return CUShort(EmbeddedData.ReadInt32(1728))
        End Function

        ''' <summary>
        ''' The argument order is index first, key second. SortedList.Add throws ArgumentException
        ''' when the key is already present, so a repeated value from the reader fails here.
        ''' </summary>
        Public Sub Add(ByVal index As UShort, ByVal key As UShort)
            Me._entries.Add(key, index)
        End Sub

        Public Sub Clear()
            Me._entries.Clear()
        End Sub

        Public Sub Validate()
            For Each key As UShort In Me._entries.Keys
                Dim index As Integer = Me._entries(key)
                Dim value As Integer = Me.Channel(key)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Uses the same snapping layout as FrequencyTable, but its public conversions work in Double:
    ''' a value is scaled by an EmbeddedData factor and rounded before it becomes a UShort key.
    ''' ReadCapabilities fills it with transmit power values as keys and their indexes as values.
    ''' </summary>
    Private NotInheritable Class ChannelTable
        Protected _entries As SortedList(Of UShort, UShort)

        Public Sub New()
            Me._entries = New SortedList(Of UShort, UShort)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return Me._entries.Count
            End Get
        End Property

        ''' <summary>
        ''' Reverse lookup by stored index, returning the first match in key order; an index not
        ''' present gives an EmbeddedData default.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As UShort) As UShort
            Get
                If Me._entries.ContainsValue(index) Then
                    Return Me._entries.Keys(Me._entries.IndexOfValue(index))
                End If
                Return CUShort(EmbeddedData.ReadInt32(1732))
            End Get
        End Property

        ''' <summary>
        ''' Scales and rounds to a key, snaps it, then divides by an EmbeddedData divisor to return
        ''' to Double units. Math.Round rounds half to even by default and throws for a digit count
        ''' outside 0 to 15; CUShort throws OverflowException for a scaled value outside 0 to 65535.
        ''' </summary>
        Public Function Nearest(ByVal power As Double) As Double
            Dim key As UShort = CUShort(Math.Round(power * EmbeddedData.ReadDouble(1744), EmbeddedData.ReadInt32(1752)))
            Dim nearestKey As UShort = Me.Nearest(key)
            Dim result As Double = nearestKey / EmbeddedData.ReadDouble(1756)
            Return result
        End Function

        ''' <summary>
        ''' Same snapping as FrequencyTable.Nearest(UShort): the nearest stored key wins, ties go to
        ''' the larger key, keys past the end give the last key, and a table at or below the
        ''' EmbeddedData size threshold gives an EmbeddedData default.
        ''' </summary>
        Public Function Nearest(ByVal key As UShort) As UShort
            If Me.Count <= EmbeddedData.ReadInt32(1764) Then
                Return CUShort(EmbeddedData.ReadInt32(1768))
            End If
            Dim previousKey As UShort = CUShort(EmbeddedData.ReadInt32(1772))
            For Each currentKey As UShort In Me._entries.Keys
                If currentKey > key Then
                    If key - previousKey < currentKey - key Then
                        Return previousKey
                    End If
                    Return currentKey
                End If
                previousKey = currentKey
            Next
            Return previousKey
        End Function

        ''' <summary>
        ''' Double counterpart of the index-reporting overload: scale and round, snap while
        ''' capturing the index, then convert the chosen key back to Double.
        ''' </summary>
        Public Sub Nearest(ByVal power As Double, ByRef index As Integer, ByRef frequency As Double)
            Dim key As UShort = CUShort(Math.Round(power * EmbeddedData.ReadDouble(1776), EmbeddedData.ReadInt32(1784)))
            Dim nearestKey As UShort = CUShort(EmbeddedData.ReadInt32(1788))
            Me.Nearest(key, index, nearestKey)
            frequency = nearestKey / EmbeddedData.ReadDouble(1792)
        End Sub

        ''' <summary>
        ''' Outputs start at EmbeddedData defaults and stay there for a small table or for a key
        ''' above every entry; otherwise the closer neighbour wins, with ties going to the higher
        ''' key.
        ''' </summary>
        Public Sub Nearest(ByVal key As UShort, ByRef index As Integer, ByRef nearestKey As UShort)
            index = EmbeddedData.ReadInt32(1800)
            nearestKey = CUShort(EmbeddedData.ReadInt32(1804))
            If Me.Count <= EmbeddedData.ReadInt32(1808) Then
                Return
            End If
            Dim previousIndex As UShort = CUShort(EmbeddedData.ReadInt32(1812))
            Dim previousKey As UShort = CUShort(EmbeddedData.ReadInt32(1816))
            For Each pair As KeyValuePair(Of UShort, UShort) In Me._entries
                If pair.Key > key Then
                    If key - previousKey < pair.Key - key Then
                        index = previousIndex
                        nearestKey = previousKey
                        Return
                    End If
                    index = pair.Value
                    nearestKey = pair.Key
                    Return
                End If
                previousIndex = pair.Value
                previousKey = pair.Key
            Next
        End Sub

        ''' <summary>
        ''' Used by ConfigureReader and BuildAntennaConfiguration to turn a power value into the
        ''' reader's index: scale, round, snap, then exact lookup.
        ''' </summary>
        Public Function GetIndex(ByVal frequency As Double) As UShort
            Return Me.GetIndex(Me.Nearest(CUShort(Math.Round(frequency * EmbeddedData.ReadDouble(1820), EmbeddedData.ReadInt32(1828)))))
        End Function

        ''' <summary>
        ''' A key not in the table returns an EmbeddedData default instead of throwing.
        ''' </summary>
        Public Function GetIndex(ByVal key As UShort) As UShort
            If Me._entries.ContainsKey(key) Then
                Return Me._entries(key)
            End If
            Return CUShort(EmbeddedData.ReadInt32(1832))
        End Function

        ''' <summary>
        ''' Index first, key second; a duplicate key throws ArgumentException from SortedList.Add.
        ''' </summary>
        Public Sub Add(ByVal index As UShort, ByVal key As UShort)
            Me._entries.Add(key, index)
        End Sub

        Public Sub Clear()
            Me._entries.Clear()
        End Sub

        Public Sub Validate()
            For Each key As UShort In Me._entries.Keys
                Dim index As Integer = Me._entries(key)
                Dim value As Double = key / EmbeddedData.ReadDouble(1836)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Carries a timed read request through the queue; StartTimedRead reads Timestamp as the
    ''' duration of the read's stop trigger.
    ''' </summary>
    Private NotInheritable Class PendingRequest
        Public Id As Int32
        Public Records As List(Of BitVector3)
        ''' <summary>
        ''' The constructor overwrites this initializer, so each instance holds the timeout it was
        ''' built with.
        ''' </summary>
        Public Timestamp As UInteger = 1000 * 60

        ''' <summary>
        ''' Manual-reset: once Complete sets it, it stays signaled for every later wait.
        ''' </summary>
        Protected _completed As System.Threading.ManualResetEvent

        Public Sub New(ByVal timeout As UInteger)
            Me.Timestamp = timeout

            Me.Records = New List(Of BitVector3)

            Me._completed = New System.Threading.ManualResetEvent(False)
        End Sub

        ''' <summary>
        ''' Each read blocks the caller for up to 500 ms while the request is not yet complete.
        ''' </summary>
        Public ReadOnly Property IsCompleted() As Boolean
            Get
                Return Me._completed.WaitOne(500, False)
            End Get
        End Property

        Public ReadOnly Property WaitHandle() As System.Threading.WaitHandle
            Get
                Return Me._completed
            End Get
        End Property

        ''' <summary>
        ''' True if Complete was called before the call or within timeout milliseconds.
        ''' </summary>
        Public Function WaitFor(ByVal timeout As Integer) As Boolean
            Return Me._completed.WaitOne(timeout, False)
        End Function

        Public Sub Complete()
            Dim bResult As Boolean = Me._completed.Set()
        End Sub
    End Class

    ''' <summary>
    ''' A plain enum of reader states, not an EventArgs type. ProcessTagReports keeps tags only in
    ''' Reading or Inventorying and abandons the batch in Stopped.
    ''' </summary>
    Friend Enum ReaderEventArgs
        Stopped
        Starting
        Reading
        Inventorying
        Paused
        [Error]
        Connecting
    End Enum


#Region "Tags Stock cache"
    ''' <summary>
    ''' Created by OpenClient and set back to Nothing by Disconnect. IsConnected treats Nothing as
    ''' disconnected, and Run uses that test to decide when to call Connect.
    ''' </summary>
    Private _client As RfidReaderClient
#End Region

    ''' <summary>
    ''' Connect tries _address first and uses _host with _port only when _address is empty.
    ''' </summary>
    Private _address As String
    Private _host As String
    Private _port As Integer

    ''' <summary>
    ''' Queue capacity and the initial state of _readCompleted come from EmbeddedData; a signaled
    ''' start would let the first WaitForRead or WaitForInventory return at once.
    ''' </summary>
    Sub New(ByVal readerAddress As String)
        Me._address = readerAddress
        Me._queue = New BoundedQueue(Of ReaderMessage)(EmbeddedData.ReadInt32(1652))
        Me._readCompleted = New Threading.AutoResetEvent(EmbeddedData.ReadInt32(1656) <> 0)
    End Sub

    ''' <summary>
    ''' Changing the address does not reconnect. The new value is used by the next Connect, which
    ''' Run calls only while IsConnected is False.
    ''' </summary>
    Public Property Address As String
        Get
            Return Me._address
        End Get
        Set(ByVal value As String)
            Me._address = value
        End Set
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            If Me._client Is Nothing OrElse Not Me._client.IsConnected Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Holds the reader identification text built in ReadIdentification; Nothing until an
    ''' identification element has been read.
    ''' </summary>
    Private _tagData As String = Nothing
    Public ReadOnly Property TagData() As String
        Get
            Return Me._tagData
        End Get
    End Property

    Private _maxRoSpecs As UInteger
    ''' <summary>
    ''' Maps _maxRoSpecs, taken from the general capabilities in ReadCapabilities, to one of three
    ''' resource strings; any other count is shown as its number. With Select Case, the first
    ''' matching case wins.
    ''' </summary>
    Public ReadOnly Property ReadStatusText() As String
        Get
            Select Case Me._maxRoSpecs
                Case EmbeddedData.ReadInt32(436)
                    Return StringResources.ReadString(1147)
                Case EmbeddedData.ReadInt32(440)
                    Return StringResources.ReadString(1162)
                Case EmbeddedData.ReadInt32(444)
                    Return StringResources.ReadString(1175)
                Case Else
                    Return Me._maxRoSpecs.ToString
            End Select
        End Get
    End Property

    Private _maxAccessSpecs As UInteger
    ''' <summary>
    ''' Same pattern for _maxAccessSpecs with seven mapped values, falling back to the number as
    ''' text.
    ''' </summary>
    Public ReadOnly Property WriteStatusText() As String
        Get
            Select Case Me._maxAccessSpecs
                Case EmbeddedData.ReadInt32(448)
                    Return StringResources.ReadString(1147)
                Case EmbeddedData.ReadInt32(452)
                    Return StringResources.ReadString(1192)
                Case EmbeddedData.ReadInt32(456)
                    Return StringResources.ReadString(1219)
                Case EmbeddedData.ReadInt32(460)
                    Return StringResources.ReadString(1248)
                Case EmbeddedData.ReadInt32(464)
                    Return StringResources.ReadString(1277)
                Case EmbeddedData.ReadInt32(468)
                    Return StringResources.ReadString(1304)
                Case EmbeddedData.ReadInt32(472)
                    Return StringResources.ReadString(1331)
                Case Else
                    Return _maxAccessSpecs.ToString
            End Select
        End Get
    End Property

    Private _firmware As String
    ''' <summary>
    ''' Falls back to a resource string until ReadCapabilities has stored a non-empty firmware
    ''' version.
    ''' </summary>
    Public ReadOnly Property Firmware() As String
        Get
            If String.IsNullOrEmpty(Me._firmware) Then
                Return StringResources.ReadString(1147)
            Else
                Return Me._firmware
            End If
        End Get
    End Property

    ''' <summary>
    ''' Preset to 3 by InitializeReader and then replaced by ReadCapabilities; InitializeReader
    ''' rejects a reader whose count ends up at 1 or less.
    ''' </summary>
    Private _antennaCount As Integer
    Public ReadOnly Property AntennaCount() As Integer
        Get
            Return Me._antennaCount
        End Get
    End Property

    Public Overrides ReadOnly Property ThreadName() As String
        Get
            Return StringResources.ReadString(1358)
        End Get
    End Property

    ''' <summary>
    ''' Written only through SetStatus after construction. IsStopped2 is True for Paused, which
    ''' Connect sets at the start of every connection attempt.
    ''' </summary>
    Private _status As ReaderEventArgs = CType(EmbeddedData.ReadInt32(1636), ReaderEventArgs)
    Public ReadOnly Property IsStopped2() As Boolean
        Get
            Return (Me._status = ReaderEventArgs.Paused)
        End Get
    End Property

    ''' <summary>
    ''' With no samples, the next BuildRoSpec adds no antenna configurations and no antenna ids.
    ''' </summary>
    Public Sub ClearSamples()
        Me._samples.Clear()
    End Sub

    ''' <summary>
    ''' Bounds are inclusive: with _antennaCount 3, ids 0 through 3 pass and -1 or 4 fail.
    ''' </summary>
    Public Function IsChannelValid(ByVal antennaId As Int32) As Boolean
        If 0 > antennaId OrElse antennaId > Me._antennaCount Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Updates an existing Sample in place or adds a new one; _samples is a SortedList, so
    ''' BuildRoSpec visits antennas in ascending id order.
    ''' </summary>
    Public Sub SetSample(ByVal antennaId As Int32, ByVal frequency As Double, ByVal channel As Integer)
        If Me._samples.ContainsKey(antennaId) Then
            Me._samples(antennaId).Frequency = frequency
            Me._samples(antennaId).Channel = channel
        Else
            Me._samples.Add(antennaId, New Sample(frequency, channel))
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 for an antenna with no sample, the same as a stored frequency of 0.
    ''' </summary>
    Public Function GetFrequency(ByVal antennaId As Int32) As Double
        If Me._samples.ContainsKey(antennaId) Then
            Return Me._samples(antennaId).Frequency
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Nothing converts to 0 for Integer, so a missing antenna cannot be told apart from a stored
    ''' channel of 0.
    ''' </summary>
    Public Function GetPhase(ByVal antennaId As Int32) As Integer
        If Me._samples.ContainsKey(antennaId) Then
            Return Me._samples(antennaId).Channel
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The default duration of 3000 goes through the UShort overload and is stored as the request's
    ''' Timestamp.
    ''' </summary>
    Public Sub QueueTimedInventory()
        Me.QueueTimedInventory(1000 * 3)
    End Sub

    ''' <summary>
    ''' Only enqueues; the ReadTag handler on the worker thread builds and starts the timed read.
    ''' The PendingRequest is not returned, so its wait handle is reachable only through the queued
    ''' message.
    ''' </summary>
    Public Sub QueueTimedInventory(ByVal timeout As UShort)
        Dim request As PendingRequest = New PendingRequest(timeout)
        Me._queue.Enqueue(New ReaderMessage(ReaderCommand.ReadTag, request))
    End Sub

    ''' <summary>
    ''' Posts InventoryStop, whose handler disables the reader and sets _readCompleted, then waits
    ''' for that signal. AutoResetEvent releases one waiter per Set and resets itself, and a Set
    ''' with no waiter stays pending, so a stale Set lets the next wait return True at once. On
    ''' timeout it logs through FlushAll and returns False.
    ''' </summary>
    Public Function WaitForRead(Optional ByVal timeout As Integer = 1500) As Boolean
        Dim bResult As Boolean = False

        Me._queue.Enqueue(New ReaderMessage(ReaderCommand.InventoryStop))

        If Me._readCompleted.WaitOne(timeout, False) Then ' Find Rfid tags and wait for finnish
            bResult = True
        Else
            LogDispatcher.FlushAll(CType(EmbeddedData.ReadInt32(524), LogLevel2), StringResources.ReadString(1385), New Object() {})
        End If

        Return bResult
    End Function

    Public Sub QueueReadTagStart()
        Me._queue.Enqueue(New ReaderMessage(ReaderCommand.ReadTagStart))
    End Sub

    ''' <summary>
    ''' The id is not put into the message, so CancelRead receives Nothing as its request and the
    ''' cancel applies to whatever read is active.
    ''' </summary>
    Public Sub QueueAbort(ByVal id As Int32)
        Me._queue.Enqueue(New ReaderMessage(ReaderCommand.CancelReadTag))
    End Sub

    ''' <summary>
    ''' Posts ReadTagStart and waits on _readCompleted, which StartInventory does not set. It
    ''' returns True only if a CancelReadTag or InventoryStop is handled within timeout, or if a Set
    ''' was left pending.
    ''' </summary>
    Public Function WaitForInventory(ByVal timeout As Integer) As Boolean
        ' Find Rfid tags and wait for finnish
        Dim bResult As Boolean = False
        Me.QueueInventoryStart()
        If Me._readCompleted.WaitOne(timeout, False) Then
            bResult = True
        Else
            LogDispatcher.WriteAll(CType(EmbeddedData.ReadInt32(552), LogLevel2), StringResources.ReadString(1430), New Object() {})
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Posts the same ReadTagStart command as QueueReadTagStart.
    ''' </summary>
    Public Sub QueueInventoryStart()
        Me._queue.Enqueue(New ReaderMessage(ReaderCommand.ReadTagStart))
    End Sub

    ''' <summary>
    ''' Worker loop. stopRequested is set only by the outer wait on StopSignal; after the loop the
    ''' reader is disconnected and the status set to Stopped. Any exception inside a pass sets
    ''' Error, is logged, and the loop continues with the next pass.
    ''' </summary>
    Protected Overrides Sub Run()
        Dim waitHandles As Threading.WaitHandle() = {Me.StopSignal, Me._queue.NotEmptyHandle}
        Dim stopRequested As Boolean = False
        Dim deadline As DateTime = Now
        Dim done As Boolean = False

        Do
            Try
                ' Blocks up to 10 s per pass and returns early only when stop is signaled; queued
                ' commands are drained once per pass, so a command can wait about 10 s before it
                ' runs.
                If Me.StopSignal.WaitOne(10000, False) Then
                    stopRequested = True
                Else
                    ' A failed attempt leaves IsConnected False, so the next pass tries again
                    ' after its own 10 s wait.
                    If Not Me.IsConnected Then
                        Me.Connect()
                    Else
                        ' IsEmpty is rechecked on each turn, so messages that handlers enqueue
                        ' during the drain, such as TagsRead, are processed in the same drain.
                        Do While Not Me._queue.IsEmpty
                            Me.ProcessMessage(Me._queue.Dequeue())
                        Loop
                        done = False
                        ' The liveness deadline starts after the drain.
                        deadline = Now.AddMilliseconds(Me._readTimeout)
                        Do
                            done = Me.StopSignal.WaitOne(0, False)
                            ' The loop ends at once when no stop is signaled and the queue is
                            ' empty. If the queue has items or stop is signaled, done becomes
                            ' False and the loop spins without sleeping until the deadline,
                            ' without draining the queue.
                            If Not (done) AndAlso Not (Me._queue.NotEmptyHandle.WaitOne(0, False)) Then
                                done = True
                            Else
                                done = False
                            End If
                            ' Once the deadline passes, a version request serves as a liveness
                            ' probe.
                            If Now.CompareTo(deadline) > 0 Then
                                done = True

                                Dim client As RfidReaderClient = Me._client
                                ' Sentinel starting values; only whether TryGetVersion succeeded
                                ' is used.
                                Dim majorVersion As UInt16 = &HFF
                                Dim minorVersion As UInt16 = &HFFFF
                                Dim versionRead As Boolean = client.TryGetVersion(
                                     majorVersion,
                                     minorVersion)

                                ' A failed probe marks Error and disconnects, so the next pass
                                ' reconnects from scratch.
                                If Not (versionRead) Then
                                    Me.SetStatus(RfidReader.ReaderEventArgs.[Error])
                                    Me.Disconnect()
                                End If
                            End If
                        Loop While Not (done)
                    End If
                End If
            Catch ex As Exception
                Me.SetStatus(RfidReader.ReaderEventArgs.[Error])
                LogDispatcher.WriteAll(CType(EmbeddedData.ReadInt32(656), LogLevel2), StringResources.ReadString(1477), New Object() {ex.Message})
            End Try
        Loop While Not (stopRequested)
        ' Disconnect raises ConnectionChanged(False) even when the reader was never connected.
        Me.Disconnect()
        Me.SetStatus(RfidReader.ReaderEventArgs.Stopped)
    End Sub

    ''' <summary>
    ''' Runs on the worker thread for each dequeued message. Status changes come before the action,
    ''' so StatusChanged handlers see the new state before the reader is touched.
    ''' </summary>
    Private Sub ProcessMessage(ByVal message As RfidReader.ReaderMessage)
        Select Case message.Command
            ' A missing or wrongly typed payload becomes Nothing, and StartTimedRead then throws
            ' on request.Timestamp; Run catches the exception and sets Error.
            Case RfidReader.ReaderCommand.ReadTag
                Me.SetStatus(RfidReader.ReaderEventArgs.Starting)
                ' Look for a single tag
                Dim bResult As Boolean = Me.StartTimedRead(TryCast(message.Payload, PendingRequest))

            Case RfidReader.ReaderCommand.CancelReadTag
                ' Stopped is set first, so any report batch handled after this point is abandoned
                ' by ProcessTagReports.
                Me.SetStatus(RfidReader.ReaderEventArgs.Stopped)
                ' Cancel search for a single tag
                Dim bResult As Boolean = Me.CancelRead(TryCast(message.Payload, PendingRequest))

            ' The payload is expected to be a List(Of TagReportData); ProcessTagReports logs and
            ' returns when it is Nothing.
            Case RfidReader.ReaderCommand.TagRead
                ' A tag was found
                Me.ProcessTagReports(TryCast(message.Payload, List(Of TagReportData)))

            ' Inventorying is one of the two states in which ProcessTagReports keeps tags.
            Case RfidReader.ReaderCommand.ReadTagStart
                Me.SetStatus(RfidReader.ReaderEventArgs.Inventorying)
                Me.StartInventory()

            ' This runs on the thread executing Run, so TagsRead handlers must marshal to the
            ' Windows Forms UI thread before they touch controls.
            Case RfidReader.ReaderCommand.TagsRead
                ' A tag was found
                RaiseEvent TagsRead(Me, TryCast(message.Payload, List(Of TagInfo)))

            ' StopInventory sets _readCompleted, which releases a WaitForRead caller; the status
            ' that follows comes from EmbeddedData.
            Case RfidReader.ReaderCommand.InventoryStop
                ' Cancel search for a single tag
                Dim bResult As Boolean = Me.StopInventory()
                Me.SetStatus(CType(EmbeddedData.ReadInt32(684), RfidReader.ReaderEventArgs))
        End Select
    End Sub

    ''' <summary>
    ''' The event is raised before the field is updated, so a handler that reads IsStopped2 still
    ''' sees the previous status. Handlers run on the calling thread, which in this class is the
    ''' worker thread.
    ''' </summary>
    Private Sub SetStatus(ByVal newStatus As RfidReader.ReaderEventArgs)
        If Me._status <> newStatus Then
            RaiseEvent StatusChanged(Me, newStatus)
        End If
        Me._status = newStatus
    End Sub

    ''' <summary>
    ''' Each attempt first sets Paused. When no address or host is set, or opening fails, the status
    ''' becomes Connecting and the worker sleeps 3 s, during which StopSignal is not observed. A
    ''' successful open still needs InitializeReader; if that fails, Disconnect drops the client so
    ''' the next pass starts over.
    ''' </summary>
    Private Sub Connect()
        Me.SetStatus(RfidReader.ReaderEventArgs.Paused)

        Dim bResult As Boolean = False

        If Not String.IsNullOrEmpty(Me._address) Then
            bResult = Me.OpenClient(Me._address)
        ElseIf Not String.IsNullOrEmpty(Me._host) Then
            bResult = Me.OpenClient(Me._host, Me._port)
        End If

        If Not (bResult) Then
            Me.SetStatus(RfidReader.ReaderEventArgs.Connecting)
            Threading.Thread.Sleep(1000 * 3)
            Return
        Else
            If Me.InitializeReader() Then
                Me._detailedReports = EmbeddedData.ReadInt32(704) <> 0
                RaiseEvent ConnectionChanged(True)
                Me.SetStatus(RfidReader.ReaderEventArgs.Reading)
            Else
                Me.Disconnect()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handlers are attached only when a client is created. Disconnect detaches them and sets the
    ''' client to Nothing, so each attach is matched by one detach. An existing client is
    ''' disconnected before it reopens.
    ''' </summary>
    Private Function OpenClient(ByVal host As String, ByVal port As Integer) As Boolean
        If Me._client Is Nothing Then
            Me._client = New RfidReaderClient
            ' hook up the event handlers
            AddHandler Me._client.RoAccessReportReceived, AddressOf Me.OnRoAccessReport
            AddHandler Me._client.ReaderEventReceived, AddressOf Me.OnReaderEvent
            AddHandler Me._client.KeepAliveReceived, AddressOf Me.OnKeepAlive
        Else
            Me._client.Disconnect()
        End If
        Return Me._client.OpenConnection(host, port)
    End Function

    ''' <summary>
    ''' Address form of OpenClient: the same handler rules apply, but it connects through
    ''' ConnectAndWait instead of OpenConnection.
    ''' </summary>
    Private Function OpenClient(ByVal readerAddress As String) As Boolean
        If Me._client Is Nothing Then
            Me._client = New RfidReaderClient
            ' hook up the event handlers
            AddHandler Me._client.RoAccessReportReceived, AddressOf Me.OnRoAccessReport
            AddHandler Me._client.ReaderEventReceived, AddressOf Me.OnReaderEvent
            AddHandler Me._client.KeepAliveReceived, AddressOf Me.OnKeepAlive
        Else
            Me._client.Disconnect()
        End If

        Return Me._client.ConnectAndWait(readerAddress)
    End Function

    ''' <summary>
    ''' Handlers are removed before StopReader, so reports arriving while the reader is being
    ''' stopped are not queued. StopReader and the client disconnect run only if the client still
    ''' reports a connection, but the client reference is dropped either way.
    ''' </summary>
    Private Sub Disconnect()
        RaiseEvent ConnectionChanged(False)

        If Not (Me._client Is Nothing) Then
            RemoveHandler Me._client.RoAccessReportReceived, AddressOf Me.OnRoAccessReport
            RemoveHandler Me._client.ReaderEventReceived, AddressOf Me.OnReaderEvent
            RemoveHandler Me._client.KeepAliveReceived, AddressOf Me.OnKeepAlive

            If Me._client.IsConnected Then
                Me.StopReader()
                Me._client.Disconnect()
            End If
            Me._client = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Both tables are cleared and refilled by ReadCapabilities on every connection, and read by
    ''' ConfigureReader and BuildAntennaConfiguration.
    ''' </summary>
    Private _channelTable As ChannelTable = New ChannelTable
    Private _frequencyTable As FrequencyTable = New FrequencyTable
    ''' <summary>
    ''' The most recent spec built by StartInventory or StartTimedRead; its RoSpecId is used for the
    ''' follow-up access calls.
    ''' </summary>
    Private _roSpec As RoSpec
    ''' <summary>
    ''' Filled by public callers and by the client report handler, and drained only by Run on the
    ''' worker thread.
    ''' </summary>
    Private _queue As BoundedQueue(Of ReaderMessage)

#Region "Reader start"
    ''' <summary>
    ''' Each step runs only if the previous one succeeded, so the first failure returns False and
    ''' Connect disconnects. The preset of 3 stays if no general capabilities element arrives.
    ''' Example: a reader reporting 1 supported antenna gives _antennaCount 1 and fails the count
    ''' check before any configuration is sent.
    ''' </summary>
    Private Function InitializeReader() As Boolean
        Me._antennaCount = 3

        Dim bResult As Boolean = Me.StopReader()

        If bResult Then
            bResult = Me.ReadIdentification()
        End If

        If bResult Then
            bResult = Me.ReadCapabilities()
        End If

        If bResult Then
            ' Requires more than one antenna and more than one power table entry.
            bResult = Not (Me._antennaCount <= 1 OrElse Me._channelTable.Count <= 1)
        End If

        If bResult Then
            bResult = Me.ConfigureReader()
        End If

        If bResult Then
            bResult = Me._client.TryRequestKeepAlive()
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Calls TryStartInventory and then DisableReader; if the first call fails, DisableReader is
    ''' skipped and False is returned.
    ''' </summary>
    Private Function StopReader() As Boolean
        Dim bResult As Boolean = Me._client.TryStartInventory()
        If bResult Then
            bResult = Me.DisableReader()
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Returns True whenever the reports request succeeds, even if no identification element is
    ''' among the reports; _tagData then keeps its earlier value.
    ''' </summary>
    Private Function ReadIdentification() As Boolean
        Dim reports As List(Of ProtocolElement) = Nothing
        If Me._client.TryGetReports(CType(CByte(EmbeddedData.ReadInt32(740)), ReaderSetting), reports, CUShort(EmbeddedData.ReadInt32(744)), CUShort(EmbeddedData.ReadInt32(748)), CUShort(EmbeddedData.ReadInt32(752))) Then
            For Each element As ProtocolElement In reports
                Select Case element.TypeCode
                    ' Only elements with this EmbeddedData type code are cast; CType throws
                    ' InvalidCastException if such an element has a different runtime type.
                    Case EmbeddedData.ReadInt32(756)
                        Dim readerIdentification As Identification = CType(element, Identification)

                        Select Case readerIdentification.IdType
                            Case IdentificationType.MacAddress
                                ' The bytes are joined with a resource format and a resource
                                ' separator; the other id types use the same format with a
                                ' different separator or none.
                                Me._tagData = ArrayOps.JoinFormatted(Of Byte)(readerIdentification.ReaderId.ToArray(), StringResources.ReadString(461), StringResources.ReadString(487))

                            Case IdentificationType.Epc
                                ' Bit length is ReaderId.Count * 8, so 12 entries give 96.
                                Me._tagData = String.Format(StringResources.ReadString(1562), readerIdentification.ReaderId.Count * 8, ArrayOps.JoinFormatted(Of Byte)(readerIdentification.ReaderId.ToArray(), StringResources.ReadString(461), ""))

                            Case Else
                                Me._tagData = ArrayOps.JoinFormatted(Of Byte)(readerIdentification.ReaderId.ToArray(), StringResources.ReadString(461), StringResources.ReadString(1587))
                        End Select
                End Select
            Next
            Return True
        Else
            LogDispatcher.WriteAll(CType(EmbeddedData.ReadInt32(768), LogLevel2), StringResources.ReadString(1590), New Object() {})
            Return False
        End If
    End Function

    Private Function ReadCapabilities() As Boolean
        ' Both tables are emptied first so that entries from a previous connection do not mix with
        ' this reader's; if the request then fails, they stay empty.
        Me._channelTable.Clear()
        Me._frequencyTable.Clear()

        Dim parameters As List(Of ProtocolElement) = Nothing
        If Me._client.TryGetRoSpecList(CType(CByte(EmbeddedData.ReadInt32(780)), TagOperation), parameters) Then
            For Each parameter As ProtocolElement In parameters
                Select Case parameter.TypeCode
                    Case EmbeddedData.ReadInt32(784)
                        Dim capabilities As GeneralDeviceCapabilitiesParameter = CType(parameter, GeneralDeviceCapabilitiesParameter)
                        _maxRoSpecs = capabilities.MaxRoSpecs
                        _maxAccessSpecs = capabilities.MaxAccessSpecs
                        _firmware = capabilities.FirmwareVersion
                        ' For example, a reader reporting 2 antennas keeps 2 whenever the
                        ' EmbeddedData cap is at least 2.
                        Me._antennaCount = Math.Min(CInt(capabilities.MaxSupportedAntennas), EmbeddedData.ReadInt32(788)) 'The smaller count

                        For Each child As ProtocolElement In capabilities.ReceiveSensitivityEntries
                            If child.TypeCode = EmbeddedData.ReadInt32(792) Then
                                Dim sensitivityEntry As ReceiveSensitivityTableEntryParameter = CType(child, ReceiveSensitivityTableEntryParameter)

                                ' The sensitivity value becomes the table key and its index the
                                ' stored value. A repeated value throws ArgumentException from
                                ' SortedList.Add, which propagates out of Connect to Run's
                                ' handler.
                                Me._frequencyTable.Add(sensitivityEntry.ReceiveSensitivityIndex, sensitivityEntry.ReceiveSensitivityValue)
                            End If
                        Next

                    Case EmbeddedData.ReadInt32(800)
                        Dim regulatory As RegulatoryCapabilities = CType(parameter, RegulatoryCapabilities)

                        For Each regulatoryEntry As ProtocolElement In regulatory.Entries
                            If regulatoryEntry.TypeCode = EmbeddedData.ReadInt32(804) Then
                                Dim bandCapabilities As UhfBandCapabilities = CType(regulatoryEntry, UhfBandCapabilities)

                                For Each bandEntry As ProtocolElement In bandCapabilities.Entries
                                    If bandEntry.TypeCode = EmbeddedData.ReadInt32(808) Then
                                        Dim powerEntry As TransmitPowerLevelTableEntry = CType(bandEntry, TransmitPowerLevelTableEntry)

                                        ' The transmit power value becomes the key and its index
                                        ' the value; the nested loops keep only power table
                                        ' entries found inside UHF band capabilities.
                                        Me._channelTable.Add(powerEntry.TransmitPowerIndex, powerEntry.TransmitPowerValue)
                                    End If
                                Next
                            End If
                        Next
                End Select
            Next

            Return True
        Else
            LogDispatcher.WriteAll(CType(EmbeddedData.ReadInt32(820), LogLevel2), StringResources.ReadString(1657), New Object() {})
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends one configuration message with event notification states and a single antenna
    ''' configuration. Success requires a SetReaderConfigResponse whose status code equals an
    ''' EmbeddedData value; a response of any other type returns False without logging.
    ''' </summary>
    Private Function ConfigureReader() As Boolean
        Dim antennaConfig As AntennaConfiguration
        Dim inventoryCommand As C1G2InventoryCommand
        Dim errorMessage As ErrorMessage
        Dim configMessage As SetReaderConfigMessage
        Dim notificationSpec As New ReaderEventNotificationSpec

        With notificationSpec
            ' Five notification states, each enabled; their ids come from EmbeddedData.
            .EventStates.Add(New EventNotificationState(CType(CUShort(EmbeddedData.ReadInt32(832)), ProfileId), True))
            .EventStates.Add(New EventNotificationState(CType(CUShort(EmbeddedData.ReadInt32(840)), ProfileId), True))
            .EventStates.Add(New EventNotificationState(CType(CUShort(EmbeddedData.ReadInt32(848)), ProfileId), True))
            .EventStates.Add(New EventNotificationState(CType(CUShort(EmbeddedData.ReadInt32(856)), ProfileId), True))
            .EventStates.Add(New EventNotificationState(CType(CUShort(EmbeddedData.ReadInt32(864)), ProfileId), True))
        End With

        ' _transmitPower and _receiveSensitivity both start at 0. Each is scaled or shifted,
        ' snapped to the nearest table entry and turned into the reader's index; a value that maps
        ' outside 0 to 65535 makes CUShort throw.
        Dim transmitPowerIndex As UShort = Me._channelTable.GetIndex(Me._transmitPower)
        Dim sensitivityIndex As UShort = Me._frequencyTable.GetIndex(Me._receiveSensitivity)

        antennaConfig = New AntennaConfiguration(CUShort(EmbeddedData.ReadInt32(872)))
        antennaConfig.Receivers.Add(New RfReceiver(CUShort(EmbeddedData.ReadInt32(876))))
        antennaConfig.Transmitters.Add(New RfTransmitter(CUShort(EmbeddedData.ReadInt32(880)), CUShort(EmbeddedData.ReadInt32(884)), transmitPowerIndex))

        ' Inventory settings attached to this antenna's tuning entries; the values come from
        ' EmbeddedData.
        inventoryCommand = New C1G2InventoryCommand(True)
        inventoryCommand.Entries.Add(New C1G2RFControl(CUShort(EmbeddedData.ReadInt32(892)), CUShort(EmbeddedData.ReadInt32(896))))
        inventoryCommand.Entries.Add(New SingulationControl(CByte(EmbeddedData.ReadInt32(900)), CUShort(EmbeddedData.ReadInt32(904)), CUInt(EmbeddedData.ReadInt32(908))))
        antennaConfig.TuningEntries.Add(inventoryCommand)

        configMessage = New SetReaderConfigMessage(CUInt(EmbeddedData.ReadInt32(912)), True)
        configMessage.Parameters.Add(CType(notificationSpec, ProtocolElement))
        configMessage.Parameters.Add(CType(antennaConfig, ProtocolElement)) 'Add Rf configuration

        Dim response As ProtocolMessage = Nothing
        errorMessage = Nothing

        ' SendRequest fills either response or errorMessage. The branches below test response
        ' first, then the error, and otherwise log a generic failure.
        Dim sent As Boolean = Me._client.SendRequest(Of ProtocolMessage)(CType(configMessage, ProtocolMessage), response, errorMessage)
        Dim bResult As Boolean = False
        If Not (response Is Nothing) Then
            Dim configResponse = TryCast(response, SetReaderConfigResponse)
            If Not (configResponse Is Nothing) Then
                If CUShort(configResponse.Status.StatusCode) = EmbeddedData.ReadInt32(924) Then
                    bResult = True
                Else
                    LogDispatcher.WriteAll(CType(EmbeddedData.ReadInt32(932), LogLevel2), StringResources.ReadString(1736), New Object() {configResponse.Status.ToString})
                End If
            End If
        ElseIf Not (errorMessage Is Nothing) Then
            ' Logs the numeric code, its name and the reader's description.
            LogDispatcher.WriteAll(CType(EmbeddedData.ReadInt32(944), LogLevel2), StringResources.ReadString(1831), New Object() {CUShort(errorMessage.[Error].StatusCode), errorMessage.[Error].StatusCode.ToString, errorMessage.[Error].ErrorDescription})
        Else
            LogDispatcher.WriteAll(CType(EmbeddedData.ReadInt32(964), LogLevel2), StringResources.ReadString(1958), New Object() {})
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Both calls run whatever the first one returns; only TryDeleteRoSpec decides the return
    ''' value.
    ''' </summary>
    Private Function DisableReader() As Boolean
        Dim bResult As Boolean = False
        bResult = Me._client.TryAddRoSpec(CUInt(EmbeddedData.ReadInt32(976)))
        bResult = Me._client.TryDeleteRoSpec(CUInt(EmbeddedData.ReadInt32(980)))
        Return bResult
    End Function

#End Region

#Region "Reader start helper function"
    ''' <summary>
    ''' Runs on whatever thread the client raises the event on. It only posts the report list to the
    ''' queue, under a command value from EmbeddedData, so parsing happens on the worker thread. A
    ''' Nothing report is ignored.
    ''' </summary>
    Private Sub OnRoAccessReport(ByVal sender As RfidReaderClient, ByVal report As RoAccessReport)
        If Not (report Is Nothing) Then
            Me._queue.Enqueue(New ReaderMessage(CType(EmbeddedData.ReadInt32(984), RfidReader.ReaderCommand), report.TagReports))
        End If
    End Sub

    Private Sub OnReaderEvent(ByVal sender As RfidReaderClient, ByVal notification As ReaderEventNotificationData)
    End Sub

    Private Sub OnKeepAlive(ByVal sender As RfidReaderClient)
    End Sub

    ''' <summary>
    ''' Snaps the requested frequency through _channelTable and the channel through _frequencyTable,
    ''' then converts each to the reader's index. The same inventoryCommand instance is added to
    ''' every antenna configuration built for one spec.
    ''' </summary>
    Private Function BuildAntennaConfiguration(ByVal antennaId As UInt16, ByVal frequency As Double, ByVal channel As Integer, ByVal inventoryCommand As C1G2InventoryCommand) As AntennaConfiguration
        frequency = Me._channelTable.Nearest(frequency)
        channel = Me._frequencyTable.Nearest(channel)

        Dim antennaConfig As New AntennaConfiguration(antennaId)
        antennaConfig.Receivers.Add(New RfReceiver(Me._frequencyTable.GetIndex(channel)))

        antennaConfig.Transmitters.Add(New RfTransmitter(CUShort(EmbeddedData.ReadInt32(988)), CUShort(EmbeddedData.ReadInt32(992)), Me._channelTable.GetIndex(frequency)))
        antennaConfig.TuningEntries.Add(inventoryCommand)
        Return antennaConfig
    End Function

    ''' <summary>
    ''' Builds the spec used by StartInventory. It holds boundary triggers, an AI spec that lists
    ''' every antenna in _samples with its stop trigger and per-antenna settings, and a report spec
    ''' that chooses which fields come back in tag reports. All trigger types, durations and ids
    ''' come from EmbeddedData.
    ''' </summary>
    Private Function BuildRoSpec(Optional ByVal useFilter As Boolean = False) As RoSpec
        Dim boundarySpec As RoBoundarySpec = New RoBoundarySpec
        boundarySpec.StartTrigger = New RoSpecStartTrigger(CType(CByte(EmbeddedData.ReadInt32(996)), RoSpecStartTriggerType))
        boundarySpec.StopTrigger = New RoSpecStopTrigger(CType(CByte(EmbeddedData.ReadInt32(1000)), AccessMode), CUInt(EmbeddedData.ReadInt32(1004)))

        Dim aiStopTrigger As New AiSpecStopTrigger(CType(CByte(EmbeddedData.ReadInt32(1008)), AiSpecStopTriggerType), CUInt(EmbeddedData.ReadInt32(1012)))

        Dim inventoryCommand As C1G2InventoryCommand = New C1G2InventoryCommand(True)

        ' The filter adds a tag mask over a memory bank, using four mask bytes from EmbeddedData,
        ' and is placed ahead of the RF and singulation entries.
        If useFilter Then
            Dim filter As New C1G2Filter

            filter.TruncateAction = CType(CByte(EmbeddedData.ReadInt32(1020)), ConnectionState)
            filter.Parameters.Add(New C1G2TagInventoryMask(CType(CByte(EmbeddedData.ReadInt32(1024)), C1G2MemoryBank), CUShort(EmbeddedData.ReadInt32(1028)), CUShort(EmbeddedData.ReadInt32(1032)), New Byte() {CByte(EmbeddedData.ReadInt32(1044)), CByte(EmbeddedData.ReadInt32(1052)), CByte(EmbeddedData.ReadInt32(1060)), CByte(EmbeddedData.ReadInt32(1068))}))
            filter.Parameters.Add(New C1G2TagInventoryStateUnawareFilterAction(CType(CByte(EmbeddedData.ReadInt32(1072)), TriggerSource)))

            inventoryCommand.Entries.Add(CType(filter, ProtocolElement))
        End If

        inventoryCommand.Entries.Add(New C1G2RFControl(CUShort(EmbeddedData.ReadInt32(1076)), CUShort(EmbeddedData.ReadInt32(1080))))
        inventoryCommand.Entries.Add(New SingulationControl(CByte(EmbeddedData.ReadInt32(1084)), CUShort(EmbeddedData.ReadInt32(1088)), CUInt(EmbeddedData.ReadInt32(1092))))


        Dim inventorySpec As InventoryParameterSpec = Nothing
        inventorySpec = New InventoryParameterSpec(CUShort(EmbeddedData.ReadInt32(1096)), CType(CByte(EmbeddedData.ReadInt32(1100)), EnabledFlag))
        ' Adds one antenna configuration per sample in ascending antenna id, so with no samples
        ' the spec has none. CType to UInt16 throws OverflowException for an id outside 0 to
        ' 65535.
        For Each pair As KeyValuePair(Of Integer, Sample) In Me._samples
            inventorySpec.ChildParameters.Add(Me.BuildAntennaConfiguration(CType(pair.Key, UInt16), pair.Value.Frequency, pair.Value.Channel, inventoryCommand))
        Next

        Dim aiSpecification As AiSpec = New AiSpec
        ' The AI spec's antenna list matches the configurations above, key for key.
        For Each antennaId As Integer In Me._samples.Keys
            aiSpecification.AntennaIds.Add(CType(antennaId, UInt16))
        Next

        aiSpecification.CustomParameters.Add(CType(aiStopTrigger, ProtocolElement))
        aiSpecification.CustomParameters.Add(CType(inventorySpec, ProtocolElement))

        Dim contentSelector As New TagReportContentSelector

        ' Each report field is switched on when its EmbeddedData value is non-zero.
        contentSelector.EnableAccessSpecId = EmbeddedData.ReadInt32(1104) <> 0
        contentSelector.EnableAntennaId = EmbeddedData.ReadInt32(1108) <> 0
        contentSelector.EnableChannelIndex = EmbeddedData.ReadInt32(1112) <> 0
        contentSelector.EnableFirstSeenTimestamp = EmbeddedData.ReadInt32(1116) <> 0
        contentSelector.EnableInventoryParameterSpecId = EmbeddedData.ReadInt32(1120) <> 0
        contentSelector.EnableLastSeenTimestamp = EmbeddedData.ReadInt32(1124) <> 0
        contentSelector.EnablePeakRssi = EmbeddedData.ReadInt32(1128) <> 0
        contentSelector.EnableRoSpecId = EmbeddedData.ReadInt32(1132) <> 0
        contentSelector.EnableSpecIndex = EmbeddedData.ReadInt32(1136) <> 0
        contentSelector.EnableTagSeenCount = EmbeddedData.ReadInt32(1140) <> 0

        Dim memorySelector As New C1G2EPCMemorySelector(EmbeddedData.ReadInt32(1144) <> 0, EmbeddedData.ReadInt32(1148) <> 0)
        contentSelector.Parameters.Add(memorySelector)

        Dim reportSpec As New RoReportSpec(CType(CByte(EmbeddedData.ReadInt32(1152)), RoReportTriggerType), CUShort(EmbeddedData.ReadInt32(1156)))
        reportSpec.Parameters.Add(CType(contentSelector, ProtocolElement))

        ' StartInventory later passes the spec id set here to TryGetAccessSpec.
        Dim roSpecification As New RoSpec(CUInt(EmbeddedData.ReadInt32(1160)), CByte(EmbeddedData.ReadInt32(1164)), CType(CByte(EmbeddedData.ReadInt32(1168)), RoSpecState))
        roSpecification.Parameters.Add(CType(boundarySpec, ProtocolElement))
        roSpecification.Parameters.Add(CType(aiSpecification, ProtocolElement))
        roSpecification.Parameters.Add(CType(reportSpec, ProtocolElement))

        Return roSpecification
    End Function

    ''' <summary>
    ''' Same layout as BuildRoSpec(Boolean), but the AI stop trigger duration is the caller's
    ''' timeout, which StartTimedRead takes from PendingRequest.Timestamp. Each EmbeddedData slot is
    ''' read separately from those of the other overload.
    ''' </summary>
    Private Function BuildRoSpec(ByVal timeout As UInteger, Optional ByVal useFilter As Boolean = False) As RoSpec
        Dim boundarySpec As RoBoundarySpec = New RoBoundarySpec
        boundarySpec.StartTrigger = New RoSpecStartTrigger(CType(CByte(EmbeddedData.ReadInt32(1172)), RoSpecStartTriggerType))
        boundarySpec.StopTrigger = New RoSpecStopTrigger(CType(CByte(EmbeddedData.ReadInt32(1176)), AccessMode), CUInt(EmbeddedData.ReadInt32(1180)))

        ' Only this trigger uses the timeout; the RoSpec stop trigger still takes its value from
        ' EmbeddedData.
        Dim aiStopTrigger As New AiSpecStopTrigger(CType(CByte(EmbeddedData.ReadInt32(1184)), AiSpecStopTriggerType), timeout)

        Dim inventoryCommand As C1G2InventoryCommand = New C1G2InventoryCommand(True)

        If useFilter Then
            Dim filter As New C1G2Filter

            filter.TruncateAction = CType(CByte(EmbeddedData.ReadInt32(1192)), ConnectionState)
            filter.Parameters.Add(New C1G2TagInventoryMask(CType(CByte(EmbeddedData.ReadInt32(1196)), C1G2MemoryBank), CUShort(EmbeddedData.ReadInt32(1200)), CUShort(EmbeddedData.ReadInt32(1204)), New Byte() {CByte(EmbeddedData.ReadInt32(1216)), CByte(EmbeddedData.ReadInt32(1224)), CByte(EmbeddedData.ReadInt32(1232)), CByte(EmbeddedData.ReadInt32(1240))}))
            filter.Parameters.Add(New C1G2TagInventoryStateUnawareFilterAction(CType(CByte(EmbeddedData.ReadInt32(1244)), TriggerSource)))

            inventoryCommand.Entries.Add(CType(filter, ProtocolElement))
        End If

        inventoryCommand.Entries.Add(New C1G2RFControl(CUShort(EmbeddedData.ReadInt32(1248)), CUShort(EmbeddedData.ReadInt32(1252))))
        inventoryCommand.Entries.Add(New SingulationControl(CByte(EmbeddedData.ReadInt32(1256)), CUShort(EmbeddedData.ReadInt32(1260)), CUInt(EmbeddedData.ReadInt32(1264))))


        Dim inventorySpec As InventoryParameterSpec = Nothing
        inventorySpec = New InventoryParameterSpec(CUShort(EmbeddedData.ReadInt32(1268)), CType(CByte(EmbeddedData.ReadInt32(1272)), EnabledFlag))
        For Each pair As KeyValuePair(Of Integer, Sample) In Me._samples
            inventorySpec.ChildParameters.Add(Me.BuildAntennaConfiguration(CType(pair.Key, UInt16), pair.Value.Frequency, pair.Value.Channel, inventoryCommand))
        Next

        Dim aiSpecification As AiSpec = New AiSpec
        For Each antennaId As Integer In Me._samples.Keys
            aiSpecification.AntennaIds.Add(CType(antennaId, UInt16))
        Next

        aiSpecification.CustomParameters.Add(CType(aiStopTrigger, ProtocolElement))
        aiSpecification.CustomParameters.Add(CType(inventorySpec, ProtocolElement))

        Dim contentSelector As New TagReportContentSelector

        contentSelector.EnableAccessSpecId = EmbeddedData.ReadInt32(1276) <> 0
        contentSelector.EnableAntennaId = EmbeddedData.ReadInt32(1280) <> 0
        contentSelector.EnableChannelIndex = EmbeddedData.ReadInt32(1284) <> 0
        contentSelector.EnableFirstSeenTimestamp = EmbeddedData.ReadInt32(1288) <> 0
        contentSelector.EnableInventoryParameterSpecId = EmbeddedData.ReadInt32(1292) <> 0
        contentSelector.EnableLastSeenTimestamp = EmbeddedData.ReadInt32(1296) <> 0
        contentSelector.EnablePeakRssi = EmbeddedData.ReadInt32(1300) <> 0
        contentSelector.EnableRoSpecId = EmbeddedData.ReadInt32(1304) <> 0
        contentSelector.EnableSpecIndex = EmbeddedData.ReadInt32(1308) <> 0
        contentSelector.EnableTagSeenCount = EmbeddedData.ReadInt32(1312) <> 0

        Dim memorySelector As New C1G2EPCMemorySelector(EmbeddedData.ReadInt32(1316) <> 0, EmbeddedData.ReadInt32(1320) <> 0)
        contentSelector.Parameters.Add(memorySelector)

        Dim reportSpec As New RoReportSpec(CType(CByte(EmbeddedData.ReadInt32(1324)), RoReportTriggerType), CUShort(EmbeddedData.ReadInt32(1328)))
        reportSpec.Parameters.Add(CType(contentSelector, ProtocolElement))

        Dim roSpecification As New RoSpec(CUInt(EmbeddedData.ReadInt32(1332)), CByte(EmbeddedData.ReadInt32(1336)), CType(CByte(EmbeddedData.ReadInt32(1340)), RoSpecState))
        roSpecification.Parameters.Add(CType(boundarySpec, ProtocolElement))
        roSpecification.Parameters.Add(CType(aiSpecification, ProtocolElement))
        roSpecification.Parameters.Add(CType(reportSpec, ProtocolElement))

        Return roSpecification
    End Function

    ''' <summary>
    ''' Variant where the caller supplies both durations, with no filter option.
    ''' </summary>
    Private Function BuildRoSpec(ByVal roSpecTimeout As UInteger, ByVal aiSpecTimeout As UInteger) As RoSpec
        Dim boundarySpec As RoBoundarySpec = New RoBoundarySpec
        boundarySpec.StartTrigger = New RoSpecStartTrigger(CType(CByte(EmbeddedData.ReadInt32(1344)), RoSpecStartTriggerType))
        boundarySpec.StopTrigger = New RoSpecStopTrigger(CType(CByte(EmbeddedData.ReadInt32(1348)), AccessMode), roSpecTimeout)

        Dim aiStopTrigger As New AiSpecStopTrigger(CType(CByte(EmbeddedData.ReadInt32(1352)), AiSpecStopTriggerType), aiSpecTimeout)

        Dim inventoryCommand As C1G2InventoryCommand = New C1G2InventoryCommand(True)

        inventoryCommand.Entries.Add(New C1G2RFControl(CUShort(EmbeddedData.ReadInt32(1360)), CUShort(EmbeddedData.ReadInt32(1364))))
        inventoryCommand.Entries.Add(New SingulationControl(CByte(EmbeddedData.ReadInt32(1368)), CUShort(EmbeddedData.ReadInt32(1372)), CUInt(EmbeddedData.ReadInt32(1376))))


        Dim inventorySpec As InventoryParameterSpec = Nothing
        inventorySpec = New InventoryParameterSpec(CUShort(EmbeddedData.ReadInt32(1380)), CType(CByte(EmbeddedData.ReadInt32(1384)), EnabledFlag))
        For Each pair As KeyValuePair(Of Integer, Sample) In Me._samples
            inventorySpec.ChildParameters.Add(Me.BuildAntennaConfiguration(CType(pair.Key, UInt16), pair.Value.Frequency, pair.Value.Channel, inventoryCommand))
        Next

        Dim aiSpecification As AiSpec = New AiSpec
        For Each antennaId As Integer In Me._samples.Keys
            aiSpecification.AntennaIds.Add(CType(antennaId, UInt16))
        Next

        aiSpecification.CustomParameters.Add(CType(aiStopTrigger, ProtocolElement))
        aiSpecification.CustomParameters.Add(CType(inventorySpec, ProtocolElement))

        Dim contentSelector As New TagReportContentSelector

        contentSelector.EnableAccessSpecId = EmbeddedData.ReadInt32(1388) <> 0
        contentSelector.EnableAntennaId = EmbeddedData.ReadInt32(1392) <> 0
        contentSelector.EnableChannelIndex = EmbeddedData.ReadInt32(1396) <> 0
        contentSelector.EnableFirstSeenTimestamp = EmbeddedData.ReadInt32(1400) <> 0
        contentSelector.EnableInventoryParameterSpecId = EmbeddedData.ReadInt32(1404) <> 0
        contentSelector.EnableLastSeenTimestamp = EmbeddedData.ReadInt32(1408) <> 0
        contentSelector.EnablePeakRssi = EmbeddedData.ReadInt32(1412) <> 0
        contentSelector.EnableRoSpecId = EmbeddedData.ReadInt32(1416) <> 0
        contentSelector.EnableSpecIndex = EmbeddedData.ReadInt32(1420) <> 0
        contentSelector.EnableTagSeenCount = EmbeddedData.ReadInt32(1424) <> 0

        Dim memorySelector As New C1G2EPCMemorySelector(EmbeddedData.ReadInt32(1428) <> 0, EmbeddedData.ReadInt32(1432) <> 0)
        contentSelector.Parameters.Add(memorySelector)

        Dim reportSpec As New RoReportSpec(CType(CByte(EmbeddedData.ReadInt32(1436)), RoReportTriggerType), CUShort(EmbeddedData.ReadInt32(1440)))
        reportSpec.Parameters.Add(CType(contentSelector, ProtocolElement))

        Dim roSpecification As New RoSpec(CUInt(EmbeddedData.ReadInt32(1444)), CByte(EmbeddedData.ReadInt32(1448)), CType(CByte(EmbeddedData.ReadInt32(1452)), RoSpecState))
        roSpecification.Parameters.Add(CType(boundarySpec, ProtocolElement))
        roSpecification.Parameters.Add(CType(aiSpecification, ProtocolElement))
        roSpecification.Parameters.Add(CType(reportSpec, ProtocolElement))

        Return roSpecification
    End Function

    ''' <summary>
    ''' Turns a batch of reports into TagInfo entries on the worker thread. Each report restarts
    ''' from default values, then its elements fill in EPC words, antenna, RSSI and protocol
    ''' control, with a later element of the same kind overwriting an earlier one. A Stopped status
    ''' at any report abandons the whole batch, including tags already collected. Any exception,
    ''' such as CSByte overflowing for an antenna number above 127, is logged and the batch is
    ''' dropped.
    ''' </summary>
    Private Sub ProcessTagReports(ByVal reports As List(Of TagReportData))

        If reports Is Nothing Then
            LogDispatcher.WriteAll(CType(EmbeddedData.ReadInt32(1456), LogLevel2), StringResources.ReadString(2039), New Object() {})
            Exit Sub
        End If

        Try
            ' Defaults used when a report lacks the element: antenna 0, RSSI -80, access spec id
            ' 250.
            Dim protocolControl As UInt16 = CType(3584, UInt16)
            Dim epcWords() As UShort = Nothing
            Dim accessSpecId As UInteger = 250
            Dim rssi As SByte = -80
            Dim writeResult As WriteOpSpecResult = Nothing
            Dim killResult As KillOpSpecResult = Nothing
            Dim antenna As UInt16
            Dim tags As List(Of TagInfo) = New List(Of TagInfo)

            For Each report As TagReportData In reports
                antenna = 0
                ' The per-report protocol control default comes from EmbeddedData and replaces the
                ' value given at declaration.
                protocolControl = CUShort(EmbeddedData.ReadInt32(1480))
                epcWords = Nothing
                accessSpecId = 250
                rssi = -80
                writeResult = Nothing
                killResult = Nothing

                For Each element As ProtocolElement In report.Tags
                    Select Case element.TypeCode
                        ' Either EPC element kind supplies the words; whichever appears last wins.
                        Case EmbeddedData.ReadInt32(1492)
                            epcWords = CType(element, EPC96).EpcWords

                        Case EmbeddedData.ReadInt32(1496)
                            epcWords = CType(element, EPCData).EpcWords

                        Case EmbeddedData.ReadInt32(1500), EmbeddedData.ReadInt32(1504), EmbeddedData.ReadInt32(1508)
                            'NOP

                        Case EmbeddedData.ReadInt32(1512)
                            antenna = CType(element, AntennaID).AntennaNumber

                        Case EmbeddedData.ReadInt32(1516)
                            rssi = CType(element, PeakRSSI).Rssi

                        Case EmbeddedData.ReadInt32(1520), EmbeddedData.ReadInt32(1524), EmbeddedData.ReadInt32(1528), EmbeddedData.ReadInt32(1532), EmbeddedData.ReadInt32(1536), EmbeddedData.ReadInt32(1540)
                            'nop

                        Case EmbeddedData.ReadInt32(1544)
                            protocolControl = CType(element, C1G2PC).ProtocolControl

                        Case EmbeddedData.ReadInt32(1548)
                            'NOP

                        Case EmbeddedData.ReadInt32(1552)
                            ' TryCast leaves accessSpecId at 250 if the element is not an
                            ' AccessSpecIdField.
                            Dim specIdField As AccessSpecIdField = TryCast(element, AccessSpecIdField)

                            If Not (specIdField Is Nothing) Then
                                accessSpecId = specIdField.SpecId
                            End If

                        Case EmbeddedData.ReadInt32(1556)
                            'NOP

                        Case EmbeddedData.ReadInt32(1560)
                            writeResult = TryCast(element, WriteOpSpecResult)

                        Case EmbeddedData.ReadInt32(1564)
                            killResult = TryCast(element, KillOpSpecResult)

                        Case Else
                            'NOP
                    End Select
                Next

                ' Without EPC words, epc stays Nothing and is still passed to
                ' AddressParser.Resolve.
                Dim epc As BitVector3 = Nothing
                If epcWords IsNot Nothing Then
                    epc = New BitVector3(protocolControl, epcWords)
                End If

                ' Tags are kept only while Reading or Inventorying; other states skip this report,
                ' and Stopped leaves the method without posting anything.
                Select Case Me._status
                    Case ReaderEventArgs.Stopped
                        Exit Sub
                    Case ReaderEventArgs.Reading, ReaderEventArgs.Inventorying
                        tags.Add(New TagInfo(AddressParser.Resolve(epc), rssi, CSByte(antenna)))
                End Select

            Next

            ' The list is posted back to the queue rather than raised here, and only when the
            ' status matches the embedded value. TagsRead fires for it on a later drain.
            Select Case Me._status
                ' The list is empty when every report was skipped, and it is still posted, so
                ' TagsRead handlers must accept an empty list.
                Case CType(EmbeddedData.ReadInt32(1572), ReaderEventArgs)
                    Me._queue.Enqueue(New ReaderMessage(RfidReader.ReaderCommand.TagsRead, tags))
            End Select

        Catch ex As Exception
            ' The exception object itself, not just its message, is passed to the log.
            LogDispatcher.WriteAll(CType(EmbeddedData.ReadInt32(1580), LogLevel2), StringResources.ReadString(2136), New Object() {ex})
        End Try
    End Sub

    ''' <summary>
    ''' Starting transmit power for ConfigureReader, which snaps it through _channelTable.
    ''' </summary>
    Private _transmitPower As Double = 0
    ''' <summary>
    ''' Assigning Nothing to an Integer gives 0.
    ''' </summary>
    Private _receiveSensitivity As Integer = Nothing
    ''' <summary>
    ''' Maps antenna id to requested settings; the SortedList keeps ids ascending for BuildRoSpec.
    ''' </summary>
    Private _samples As SortedList(Of Int32, Sample) = New SortedList(Of Integer, Sample)
    ''' <summary>
    ''' Set by CancelRead and StopInventory, and waited on by WaitForRead and WaitForInventory.
    ''' </summary>
    Private _readCompleted As Threading.AutoResetEvent
    ''' <summary>
    ''' Same 250 that ProcessTagReports writes as a literal; changing this constant does not change
    ''' those defaults.
    ''' </summary>
    Private Const DefaultAccessSpecId As Integer = 250
#End Region

#Region "StartInventory"
    ''' <summary>
    ''' Removes the previous spec, builds the filtered spec without a timeout, executes it, then
    ''' requests the access spec under the new id. Only the last call decides the result; failures
    ''' of DisableReader or TryExecute do not stop the sequence.
    ''' </summary>
    Private Function StartInventory() As Boolean
        ' Look for one or more tags (Post a ReadTag command)
        Dim bResult As Boolean = Me.DisableReader()
        Me._roSpec = Me.BuildRoSpec(True)
        Dim bAddTags As Boolean = Me._client.TryExecute(Me._roSpec)

        Return Me._client.TryGetAccessSpec(Me._roSpec.RoSpecId)
    End Function

    ''' <summary>
    ''' Same sequence, with the request's Timestamp as the read duration, plus TryEnableAccessSpec,
    ''' whose result is returned. A Nothing request throws at request.Timestamp. The request's
    ''' Complete is not called here.
    ''' </summary>
    Private Function StartTimedRead(ByVal request As RfidReader.PendingRequest) As Boolean
        ' Look for one or more tags (Post a ReadTag command)

        Me.DisableReader()

        Me._roSpec = Me.BuildRoSpec(request.Timestamp, True)
        Me._client.TryExecute(Me._roSpec)
        Dim bResult As Boolean = Me._client.TryGetAccessSpec(Me._roSpec.RoSpecId)

        Return Me._client.TryEnableAccessSpec(Me._roSpec.RoSpecId)
    End Function

    ''' <summary>
    ''' The request is not used. The reader is disabled, _readCompleted released for one waiter, and
    ''' True returned whatever the calls report.
    ''' </summary>
    Private Function CancelRead(ByVal request As RfidReader.PendingRequest) As Boolean
        ' Cancel search for one or more tags (CancelReadTag)

        ' Stop the search if it's still going
        Dim bStopReader As Boolean = Me.DisableReader()

        Dim bSetResult As Boolean = Me._readCompleted.Set()

        Return True
    End Function

    ''' <summary>
    ''' Same as CancelRead without a request: disable the reader, signal _readCompleted and return
    ''' True.
    ''' </summary>
    Private Function StopInventory() As Boolean
        ' Stop search for tags (Post stopReader command)

        Dim bStopReader As Boolean = Me.DisableReader()

        Dim bSetResult As Boolean = Me._readCompleted.Set()

        Return True
    End Function
#End Region


    ''' <summary>
    ''' Walks a capabilities list by EmbeddedData type codes and casts each matching element; CType
    ''' throws InvalidCastException when a type code matches but the element's type does not.
    ''' </summary>
    Private Shared Sub InspectCapabilities(ByVal parameters As List(Of ProtocolElement))
        For Each parameter As ProtocolElement In parameters
            Select Case parameter.TypeCode
                Case EmbeddedData.ReadInt32(1608)
                    Dim capabilities As GeneralDeviceCapabilitiesParameter = CType(parameter, GeneralDeviceCapabilitiesParameter)

                Case EmbeddedData.ReadInt32(1616)
                    Dim regulatory As RegulatoryCapabilities = CType(parameter, RegulatoryCapabilities)

                    For Each regulatoryEntry As ProtocolElement In regulatory.Entries
                        If regulatoryEntry.TypeCode = EmbeddedData.ReadInt32(1620) Then
                            Dim bandCapabilities As UhfBandCapabilities = CType(regulatoryEntry, UhfBandCapabilities)
                        End If
                    Next

                Case EmbeddedData.ReadInt32(1624)
                    Dim llrpCapabilities As C1G2LLRPCapabilities = CType(parameter, C1G2LLRPCapabilities)
            End Select
        Next
    End Sub
End Class
