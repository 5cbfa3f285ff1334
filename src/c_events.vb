' Declares serializable parameters for configuring and reporting reader events, each deriving from
' WideElement and handling three forms: binary input through ReadValue, binary output through
' WriteValue and XML output through WriteXmlValue. Every class pairs a parameterless constructor
' for building values in code with a constructor that takes a BigEndianReader and calls the
' inherited Deserialize. Type codes, fixed lengths, bit positions and masks are read from
' EmbeddedData at run time, and display names come from StringResources. Nested parameters are
' parsed through CollectionReader and written back through PacketWriter, and ValueLength adds up
' nested lengths through SerializationHelper.
Option Strict On

#Region "Reader Events Structures"

''' <summary>
''' Defines frequency and RSSI level entries.
''' </summary>
Friend NotInheritable Class FrequencyRssiLevelEntry
    Inherits WideElement

#Region "Custom Members And Methods"
    ''' <summary>
    ''' The TypeCode and Name overrides below do not read ElementName or TypeId, so editing these
    ''' constants changes neither the emitted type code nor the XML name.
    ''' </summary>
    Protected Friend Const ElementName As String = "FrequencyRSSILevelEntry"
    Protected Friend Const TypeId As System.UInt16 = 243

    ''' <summary>
    ''' The four scalar fields travel in declaration order, MinFrequency first, and LevelEntry
    ''' follows them as one nested element.
    ''' </summary>
    Public MinFrequency As System.UInt32
    Public MaxFrequency As System.UInt32
    Public MinRssi As System.Byte
    Public MaxRssi As System.Byte
    ''' <summary>
    ''' LevelEntry holds whatever element CollectionReader.ReadElement returned, so its concrete
    ''' type is decided by the incoming data rather than by this class.
    ''' </summary>
    Public LevelEntry As ProtocolElement

    ''' <summary>
    ''' Creates a <see cref="FrequencyRssiLevelEntry" /> object.
    ''' </summary>
    Public Sub New()
        ' Nothing to do here.
    End Sub
    ''' <summary>
    ''' Creates a <see cref="FrequencyRssiLevelEntry" /> object from the given serialized LLRP data.
    ''' </summary>
    ''' <param name="messageReader">Contains the serialized LLRP data.</param>
    Protected Friend Sub New(ByVal messageReader As BigEndianReader)
        ' The instance is filled only through the inherited Deserialize, which receives the reader
        ' positioned at this parameter.
        Deserialize(messageReader)
    End Sub

#End Region

#Region "Property Overrides"

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13955)
        End Get
    End Property
    Public Overrides ReadOnly Property TypeCode() As System.UInt16
        Get
            Return CType(EmbeddedData.ReadInt32(7548), UInt16)
        End Get
    End Property
    Public Overrides ReadOnly Property ValueLength() As System.UInt16
        Get
            ' The length is a fixed EmbeddedData amount plus the serialized length of LevelEntry,
            ' so if the nested element serializes to 8 bytes the result is that fixed amount plus
            ' 8.
            Return CType(EmbeddedData.ReadInt32(7552) + _
                SerializationHelper.GetSerializedLength(LevelEntry), UInt16)
        End Get
    End Property

#End Region

#Region "Overrides"

    ''' <summary>
    ''' llrpEncodedLength is not consulted here: the method always reads two UInt32 values, two
    ''' bytes and exactly one nested element, which is 10 bytes of scalars before LevelEntry.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal messageReader As BigEndianReader, ByVal llrpEncodedLength As UInt16)

        MinFrequency = messageReader.ReadUInt32()
        MaxFrequency = messageReader.ReadUInt32()
        MinRssi = messageReader.ReadByte()
        MaxRssi = messageReader.ReadByte()
        LevelEntry = CollectionReader.ReadElement(messageReader)

    End Sub
    ''' <summary>
    ''' The write order must match the order in ReadValue exactly, so reordering fields means
    ''' changing both methods together.
    ''' </summary>
    Protected Overrides Sub WriteValue(ByVal messageWriter As PacketWriter)

        messageWriter.Write(MinFrequency)
        messageWriter.Write(MaxFrequency)
        messageWriter.Write(MinRssi)
        messageWriter.Write(MaxRssi)
        messageWriter.Write(LevelEntry)

    End Sub
    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)

        ' Each field becomes its own child element, named from StringResources, and LevelEntry
        ' goes through the generic ProtocolElement overload so that its nested content is written
        ' as well.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20263), _
            MinFrequency)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20282), _
            MaxFrequency)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20301), _
            MinRssi)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(13657), _
            MaxRssi)
        SerializationHelper.WriteElement(Of ProtocolElement)(xmlWriter, StringResources.ReadString(7905), _
            LevelEntry)

    End Sub

#End Region

End Class

''' <summary>
''' Defines the events the reader is capable of reporting.
''' </summary>
Friend NotInheritable Class ReaderEventNotificationSpec
    Inherits WideElement

#Region "Custom Members And Methods"
    Protected Friend Const ElementName As String = "ReaderEventNotificationSpec"
    Protected Friend Const TypeId As System.UInt16 = 244

    ''' <summary>
    ''' The parameterless constructor starts this as an empty list, while the reader constructor
    ''' leaves it to ReadValue, which replaces it with the ExtractRange result.
    ''' </summary>
    Public EventStates As List(Of EventNotificationState)

    ''' <summary>
    ''' Creates a <see cref="ReaderEventNotificationSpec" /> object.
    ''' </summary>
    Public Sub New()
        EventStates = New List(Of EventNotificationState)
    End Sub
    ''' <summary>
    ''' Creates a <see cref="ReaderEventNotificationSpec" /> object from the given serialized LLRP data.
    ''' </summary>
    ''' <param name="messageReader">Contains the serialized LLRP data.</param>
    Protected Friend Sub New(ByVal messageReader As BigEndianReader)
        Deserialize(messageReader)
    End Sub

#End Region

#Region "Property Overrides"

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14002)
        End Get
    End Property
    Public Overrides ReadOnly Property TypeCode() As System.UInt16
        Get
            Return CType(EmbeddedData.ReadInt32(7556), UInt16)
        End Get
    End Property
    Public Overrides ReadOnly Property ValueLength() As System.UInt16
        Get
            ' No fixed part is added, so the value length depends only on the combined serialized
            ' length of the entries in EventStates.
            Return SerializationHelper.GetSerializedLength(Of EventNotificationState)(EventStates)
        End Get
    End Property

#End Region

#Region "Overrides"

    Protected Overrides Sub ReadValue(ByVal messageReader As BigEndianReader, ByVal llrpEncodedLength As UInt16)

        ' Nothing is read between capturing endingPosition and the subtraction, so the difference
        ' is zero and ReadElements receives the whole llrpEncodedLength; with a length of 14 it is
        ' asked to read 14 bytes of elements.
        Dim endingPosition As Int64 = messageReader.Position
        Dim elements As List(Of ProtocolElement) = CollectionReader.ReadElements(messageReader, _
            CType((llrpEncodedLength - CType(messageReader.Position - endingPosition, UInt16)), UInt16))
        ' Only elements of type EventNotificationState are kept from the parsed list, subject to
        ' three arguments supplied by EmbeddedData.
        EventStates = SerializationHelper.ExtractRange(Of EventNotificationState)(elements, _
            EmbeddedData.ReadInt32(7560), EmbeddedData.ReadInt32(7564), EmbeddedData.ReadInt32(7568))

    End Sub
    Protected Overrides Sub WriteValue(ByVal messageWriter As PacketWriter)

        ' Each state is written in list order, so a round trip preserves the order in which events
        ' were added.
        messageWriter.Write(Of EventNotificationState)(EventStates)

    End Sub
    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)

        ' The list is written under the same resource string that EventNotificationState.Name
        ' returns.
        SerializationHelper.WriteElement(Of EventNotificationState)(xmlWriter, StringResources.ReadString(14057), _
            EventStates)

    End Sub

#End Region

End Class

''' <summary>
''' This parameter specifies whether a given event type is enabled and should be sent by the reader.
''' </summary>
Friend NotInheritable Class EventNotificationState
    Inherits WideElement

#Region "Custom Members And Methods"
    Protected Friend Const ElementName As String = "EventNotificationState"
    Protected Friend Const TypeId As System.UInt16 = 245

    ''' <summary>
    ''' EventType is cast straight from the wire UInt16, so values that ProfileId does not define
    ''' are still stored unchanged.
    ''' </summary>
    Public EventType As ProfileId
    Public IsEnabled As Boolean
    ''' <summary>
    ''' Mode shares one byte with IsEnabled on the wire, and it does not appear in the XML output.
    ''' </summary>
    Public Mode As System.Byte

#Region "Constructors"

    ''' <summary>
    ''' Creates a <see cref="EventNotificationState" /> object.
    ''' </summary>
    Public Sub New()
        ' Nothing to do here.
    End Sub
    ''' <summary>
    ''' Creates a <see cref="EventNotificationState" /> object from the given serialized LLRP data.
    ''' </summary>
    ''' <param name="messageReader">Contains the serialized LLRP data.</param>
    Protected Friend Sub New(ByVal messageReader As BigEndianReader)
        Deserialize(messageReader)
    End Sub
    ''' <summary>
    ''' Creates a <see cref="EventNotificationState" /> object from the given parameters.
    ''' </summary>
    ''' <param name="eventType">The type of event.</param>
    ''' <param name="isEnabled">Indicates whether an event of the given type should be reported.</param>
    Public Sub New(ByVal eventType As ProfileId, _
        ByVal isEnabled As Boolean)
        ' Chaining to the parameterless constructor first leaves Mode at zero unless the caller
        ' sets it afterwards.
        Me.New()
        Me.EventType = eventType
        Me.IsEnabled = isEnabled
    End Sub

#End Region

#End Region

#Region "Property Overrides"

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14057)
        End Get
    End Property
    Public Overrides ReadOnly Property TypeCode() As System.UInt16
        Get
            Return CType(EmbeddedData.ReadInt32(7572), UInt16)
        End Get
    End Property
    Public Overrides ReadOnly Property ValueLength() As System.UInt16
        Get
            ' The length is fixed because the value holds only a UInt16 and one packed byte, with
            ' no nested elements.
            Return CType(EmbeddedData.ReadInt32(7576), UInt16)
        End Get
    End Property

#End Region

#Region "Overrides"

    Protected Overrides Sub ReadValue(ByVal messageReader As BigEndianReader, ByVal llrpEncodedLength As UInt16)

        ' No range check is made on the cast, so validating EventType is left to consumers.
        EventType = CType(messageReader.ReadUInt16(), ProfileId)
        Dim recByte As System.Byte = messageReader.ReadByte()
        ' Mode is taken from the received byte by a right shift and a mask, and IsEnabled is read
        ' from a single bit of the same byte, so the two fields are decoded independently.
        Mode = CType((recByte >> EmbeddedData.ReadInt32(7580)) And EmbeddedData.ReadInt32(7584), Byte)
        IsEnabled = SerializationHelper.IsBitSet(recByte, EmbeddedData.ReadInt32(7588))

    End Sub
    Protected Overrides Sub WriteValue(ByVal messageWriter As PacketWriter)

        messageWriter.Write(CType(EventType, UInt16))
        ' sendByte starts from an EmbeddedData value, then receives the IsEnabled bit, and finally
        ' the masked Mode bits are ORed in at their shift.
        Dim sendByte As System.Byte = CType(EmbeddedData.ReadInt32(7592), Byte)
        SerializationHelper.SetBit(sendByte, EmbeddedData.ReadInt32(7596), IsEnabled)
        ' Masking Mode before shifting keeps oversized Mode values from spilling into the flag bit
        ' or the other bits of the byte.
        sendByte = sendByte Or CType((Mode And EmbeddedData.ReadInt32(7600)) << EmbeddedData.ReadInt32(7604), Byte)
        messageWriter.Write(sendByte)

    End Sub
    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)

        ' Only EventType and IsEnabled reach the XML, so Mode is visible only in the binary form.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20324), _
            EventType)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20343), _
            IsEnabled)

    End Sub

#End Region

End Class

''' <summary>
''' Encapsulates event data reported by the reader.
''' </summary>
Friend NotInheritable Class ReaderEventNotificationData
    Inherits WideElement

#Region "Custom Members And Methods"
    Protected Friend Const ElementName As String = "ReaderEventNotificationData"
    Protected Friend Const TypeId As System.UInt16 = 246

    ''' <summary>
    ''' FirstEntry is the one element read before the list, and Entries receives every element that
    ''' follows it within the encoded length.
    ''' </summary>
    Public FirstEntry As ProtocolElement
    Public Entries As List(Of ProtocolElement)

    ''' <summary>
    ''' Creates a <see cref="ReaderEventNotificationData" /> object.
    ''' </summary>
    Public Sub New()
        ' Only Entries is initialised, so FirstEntry stays Nothing until a caller or ReadValue
        ' assigns it.
        Entries = New List(Of ProtocolElement)
    End Sub
    ''' <summary>
    ''' Creates a <see cref="ReaderEventNotificationData" /> object from the given serialized LLRP data.
    ''' </summary>
    ''' <param name="messageReader">Contains the serialized LLRP data.</param>
    Protected Friend Sub New(ByVal messageReader As BigEndianReader)
        Deserialize(messageReader)
    End Sub

#End Region

#Region "Property Overrides"

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(11404)
        End Get
    End Property
    Public Overrides ReadOnly Property TypeCode() As System.UInt16
        Get
            Return CType(EmbeddedData.ReadInt32(7608), UInt16)
        End Get
    End Property
    Public Overrides ReadOnly Property ValueLength() As System.UInt16
        Get
            ' The result is the length of FirstEntry plus the combined length of all Entries, with
            ' no fixed part added.
            Return SerializationHelper.GetSerializedLength(FirstEntry) + _
                SerializationHelper.GetSerializedLength(Of ProtocolElement)(Entries)
        End Get
    End Property

#End Region

#Region "Overrides"

    Protected Overrides Sub ReadValue(ByVal messageReader As BigEndianReader, ByVal llrpEncodedLength As UInt16)

        ' endingPosition is captured before FirstEntry is read, so the bytes it consumes are
        ' subtracted; with llrpEncodedLength 20 and a 12-byte FirstEntry, ReadElements is given 8
        ' bytes.
        Dim endingPosition As Int64 = messageReader.Position
        FirstEntry = CollectionReader.ReadElement(messageReader)
        Entries = CollectionReader.ReadElements(messageReader, _
            CType((llrpEncodedLength - CType(messageReader.Position - endingPosition, UInt16)), UInt16))

    End Sub
    Protected Overrides Sub WriteValue(ByVal messageWriter As PacketWriter)

        ' FirstEntry must be written ahead of Entries, because ReadValue takes the first element
        ' it finds as FirstEntry.
        messageWriter.Write(FirstEntry)
        messageWriter.Write(Of ProtocolElement)(Entries)

    End Sub
    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)

        SerializationHelper.WriteElement(Of ProtocolElement)(xmlWriter, StringResources.ReadString(7905), _
            FirstEntry)
        SerializationHelper.WriteElement(Of ProtocolElement)(xmlWriter, StringResources.ReadString(11057), _
            Entries)

    End Sub

#End Region

End Class

''' <summary>
''' The reader changes the hopping frequency and sends this event.
''' </summary>
Friend NotInheritable Class HoppingEvent
    Inherits WideElement

#Region "Custom Members And Methods"
    Protected Friend Const ElementName As String = "HoppingEvent"
    Protected Friend Const TypeId As System.UInt16 = 247

    ''' <summary>
    ''' Both fields are single UInt16 values with no packing, and they are read and written in
    ''' declaration order.
    ''' </summary>
    Public HopTableId As System.UInt16
    Public NextChannelIndex As System.UInt16

    ''' <summary>
    ''' Creates a <see cref="HoppingEvent" /> object.
    ''' </summary>
    Public Sub New()
        ' Nothing to do here.
    End Sub
    ''' <summary>
    ''' Creates a <see cref="HoppingEvent" /> object from the given serialized LLRP data.
    ''' </summary>
    ''' <param name="messageReader">Contains the serialized LLRP data.</param>
    Protected Friend Sub New(ByVal messageReader As BigEndianReader)
        Deserialize(messageReader)
    End Sub

#End Region

#Region "Property Overrides"

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14102)
        End Get
    End Property
    Public Overrides ReadOnly Property TypeCode() As System.UInt16
        Get
            Return CType(EmbeddedData.ReadInt32(7612), UInt16)
        End Get
    End Property
    Public Overrides ReadOnly Property ValueLength() As System.UInt16
        Get
            ' The fixed EmbeddedData length is used regardless of the field values, since the
            ' value holds only two UInt16 values.
            Return CType(EmbeddedData.ReadInt32(7616), UInt16)
        End Get
    End Property

#End Region

#Region "Overrides"

    Protected Overrides Sub ReadValue(ByVal messageReader As BigEndianReader, ByVal llrpEncodedLength As UInt16)

        ' llrpEncodedLength is ignored, and exactly two UInt16 values are read in the same order
        ' that WriteValue writes them.
        HopTableId = messageReader.ReadUInt16()
        NextChannelIndex = messageReader.ReadUInt16()

    End Sub
    Protected Overrides Sub WriteValue(ByVal messageWriter As PacketWriter)

        messageWriter.Write(HopTableId)
        messageWriter.Write(NextChannelIndex)

    End Sub
    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)

        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(18678), _
            HopTableId)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20378), _
            NextChannelIndex)

    End Sub

#End Region

End Class

''' <summary>
''' The reader sends this event when a GPI event occurs.
''' </summary>
Friend NotInheritable Class GpiEvent
    Inherits WideElement

#Region "Custom Members And Methods"
    Protected Friend Const ElementName As String = "GPIEvent"
    Protected Friend Const TypeId As System.UInt16 = 248

    ''' <summary>
    ''' AntennaId is the leading UInt16 of the value and is followed by one packed byte.
    ''' </summary>
    Public AntennaId As System.UInt16
    Public GpiState As Boolean
    ''' <summary>
    ''' Flags shares a byte with GpiState on the wire and is left out of the XML output.
    ''' </summary>
    Public Flags As System.Byte

    ''' <summary>
    ''' Creates a <see cref="GpiEvent" /> object.
    ''' </summary>
    Public Sub New()
        ' Nothing to do here.
    End Sub
    ''' <summary>
    ''' Creates a <see cref="GpiEvent" /> object from the given serialized LLRP data.
    ''' </summary>
    ''' <param name="messageReader">Contains the serialized LLRP data.</param>
    Protected Friend Sub New(ByVal messageReader As BigEndianReader)
        Deserialize(messageReader)
    End Sub

#End Region

#Region "Property Overrides"

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14127)
        End Get
    End Property
    Public Overrides ReadOnly Property TypeCode() As System.UInt16
        Get
            Return CType(EmbeddedData.ReadInt32(7620), UInt16)
        End Get
    End Property
    Public Overrides ReadOnly Property ValueLength() As System.UInt16
        Get
            Return CType(EmbeddedData.ReadInt32(7624), UInt16)
        End Get
    End Property

#End Region

#Region "Overrides"

    Protected Overrides Sub ReadValue(ByVal messageReader As BigEndianReader, ByVal llrpEncodedLength As UInt16)

        AntennaId = messageReader.ReadUInt16()
        Dim recByte As System.Byte = messageReader.ReadByte()
        ' GpiState is a single tested bit, while Flags is taken by a right shift and a mask of the
        ' same received byte.
        GpiState = SerializationHelper.IsBitSet(recByte, EmbeddedData.ReadInt32(7628))
        Flags = CType((recByte >> EmbeddedData.ReadInt32(7632)) And EmbeddedData.ReadInt32(7636), Byte)

    End Sub
    Protected Overrides Sub WriteValue(ByVal messageWriter As PacketWriter)

        messageWriter.Write(AntennaId)
        ' The packing mirrors EventNotificationState: a starting value, then the GpiState bit,
        ' then the masked Flags bits ORed in at their shift.
        Dim sendByte As System.Byte = CType(EmbeddedData.ReadInt32(7640), Byte)
        SerializationHelper.SetBit(sendByte, EmbeddedData.ReadInt32(7644), GpiState)
        sendByte = sendByte Or CType((Flags And EmbeddedData.ReadInt32(7648)) << EmbeddedData.ReadInt32(7652), Byte)
        messageWriter.Write(sendByte)

    End Sub
    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)

        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20411), _
            AntennaId)
        ' GpiState is written under the same resource string that Name returns, and Flags is not
        ' written.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(14127), _
            GpiState)

    End Sub

#End Region

End Class

#End Region
