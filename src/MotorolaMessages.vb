''' <summary>
''' Creates the vendor specific messages from the reader stream.
''' </summary>
Friend NotInheritable Class MessageFactory2

    ''' <summary>
    ''' Registers ParseMessage as the fallback resolver on ObjectReader. Streams read before this
    ''' call reach no resolver for these vendor messages, so it must run before any such parsing.
    ''' </summary>
    Public Shared Sub RegisterMessageTypes()
        ObjectReader.SetFallbackResolver(AddressOf ParseMessage)
    End Sub

    ''' <summary>
    ''' Reads the shared parameter header, then picks the concrete message class from the subtype.
    ''' Each class's reader constructor consumes the rest of the message from the same reader.
    ''' </summary>
    Public Shared Function ParseMessage(ByVal reader As BigEndianReader) As ParameterBase
        Dim subtype As Byte
        Dim vendorId As UInt32 = CUInt(EmbeddedData.ReadInt32(15856))
        subtype = CByte(EmbeddedData.ReadInt32(15860))
        ParameterBase.ReadHeader(reader, vendorId, subtype)
        ' Dispatch goes on only when vendorId, after the header read, equals the embedded expected
        ' value. Otherwise Nothing is returned, so the resolver declines the message and builds
        ' nothing.
        If vendorId <> EmbeddedData.ReadInt32(15864) Then
            Return Nothing
        End If
        ' The subtype Byte minus an Int32 base is computed as Integer, so a subtype below the base
        ' gives a negative value and falls to Case Else instead of wrapping. For example, a
        ' subtype equal to base+3 yields an EventNotifyMessage.
        Select Case subtype - EmbeddedData.ReadInt32(15868)
            Case 0
                Return New TagEventReportMessage(reader)
            Case 1
                Return New PurgeTagsMessage(reader)
            Case 2
                Return New PurgeTagsResponseMessage(reader)
            Case 3
                Return New EventNotifyMessage(reader)
            Case 4
                Return New FirmwareUpdateMessage(reader)
            Case 5
                Return New FirmwareUpdateResponse(reader)
            Case 6
                Return New ConfigUpdateMessage(reader)
            Case 7
                Return New ConfigUpdateResponse(reader)
            Case 8
                Return New UpdateStatusMessage(reader)
            Case 9
                Return New UpdateStatusResponse(reader)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The case order matches ParseMessage. Case 0 returns the same resource as
    ''' TagEventReportMessage.Name, case 1 as PurgeTagsMessage.Name, and case 2 as
    ''' PurgeTagsResponseMessage.Name.
    ''' </summary>
    Public Shared Function GetMessageName(ByVal subtype As UInt32) As String
        ' Widening to Long before subtracting keeps a large UInt32 subtype from overflowing, and a
        ' value below the base goes to Case Else.
        Select Case CLng(subtype) - EmbeddedData.ReadInt32(15872)
            Case 0
                Return StringResources.ReadString(32493)
            Case 1
                Return StringResources.ReadString(32544)
            Case 2
                Return StringResources.ReadString(32575)
            Case 3
                Return StringResources.ReadString(32624)
            Case 4
                Return StringResources.ReadString(32667)
            Case 5
                Return StringResources.ReadString(32720)
            Case 6
                Return StringResources.ReadString(32791)
            Case 7
                Return StringResources.ReadString(32840)
            Case 8
                Return StringResources.ReadString(32907)
            Case 9
                Return StringResources.ReadString(32964)
            Case Else
                Return Nothing
        End Select
    End Function

End Class

''' <summary>
''' Base of the vendor messages. ReadBody checks the vendor id and subtype in the stream, then hands
''' the remaining byte count to the subclass's ReadParameterBody.
''' </summary>
Friend MustInherit Class MotorolaMessage
    Inherits ParameterBase

    Protected Friend Const VendorId As UInt32 = &HA1UI

    Protected Friend Const VendorName As String = "Motorola"
    Protected Friend Const ManufacturerName As String = VendorName

    Public Sub New(ByVal messageLength As UInt32)
        MyBase.New(messageLength)
    End Sub

    Protected Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' ReadBody compares this value against the vendor id read from the stream.
    ''' </summary>
    Public Overrides ReadOnly Property Identifier() As UInt32
        Get
            Return CUInt(EmbeddedData.ReadInt32(15876))
        End Get
    End Property

    Public Overrides ReadOnly Property Title() As String
        Get
            Return StringResources.ReadString(1175)
        End Get
    End Property

    Public Overrides ReadOnly Property Summary() As String
        Get
            Return StringResources.ReadString(1175)
        End Get
    End Property

    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal totalSize As UInt32)
        Dim readSubtype As Byte
        Dim readVendorId As UInt32
        Dim bodyLength As UInt32
        ' The start position is kept so the bytes consumed by the vendor id and subtype can be
        ' subtracted from totalSize.
        Dim startPosition As Long = reader.Position
        readVendorId = reader.ReadUInt32()
        If readVendorId <> Identifier Then
            Dim vendorMessage As String = String.Format(StringResources.ReadString(33039), readVendorId, Identifier)
            Throw New System.Exception(vendorMessage)
        End If
        readSubtype = reader.ReadByte()
        ' Each subclass overrides Flags with its own expected subtype, so a stream holding a
        ' different subtype throws here instead of being parsed as the wrong message.
        If readSubtype <> Flags Then
            Dim subtypeMessage As String = String.Format(StringResources.ReadString(33203), readSubtype, Flags)
            Throw New System.Exception(subtypeMessage)
        End If
        ' The vendor id takes 4 bytes and the subtype 1 byte, so totalSize 20 leaves a bodyLength
        ' of 15 for ReadParameterBody.
        bodyLength = totalSize - CUShort(reader.Position - startPosition)
        ReadParameterBody(reader, bodyLength)
    End Sub

End Class

Friend NotInheritable Class TagEventReportMessage
    Inherits MotorolaMessage

    Protected Friend Const TypeName As String = "MOTO_GET_TAG_EVENT_REPORT"
    Protected Friend Const TypeCode As Byte = &H2UI

    Public Sub New(ByVal messageLength As UInt32)
        MyBase.New(messageLength)
    End Sub

    ''' <summary>
    ''' Used by ParseMessage. With no explicit MyBase.New call, the base parameterless constructor
    ''' runs before ReadFrom.
    ''' </summary>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        ReadFrom(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(32493)
        End Get
    End Property

    Public Overrides ReadOnly Property Flags() As Byte
        Get
            Return CByte(EmbeddedData.ReadInt32(15880))
        End Get
    End Property

    Public Overrides ReadOnly Property BodyLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(15884))
        End Get
    End Property

    ''' <summary>
    ''' Ignores bodySize and reads nothing, so nothing past the vendor id and subtype is consumed
    ''' for this message.
    ''' </summary>
    Protected Overrides Sub ReadParameterBody(ByVal reader As BigEndianReader, ByVal bodySize As UInt32)
    End Sub

    Protected Overrides Sub WriteParameterBody(ByVal writer As PacketWriter)
    End Sub

    Protected Overrides Sub WriteParameterXml(ByVal xmlWriter As System.Xml.XmlWriter)
    End Sub

End Class

Friend NotInheritable Class PurgeTagsMessage
    Inherits MotorolaMessage

    Protected Friend Const TypeName As String = "MOTO_PURGE_TAGS"
    Protected Friend Const TypeCode As Byte = &H3UI

    ''' <summary>
    ''' IsPurgeAll and Options share a single byte on the wire, and Tags follows that byte.
    ''' </summary>
    Public IsPurgeAll As Boolean
    Public Options As Byte
    Public Tags As System.Collections.Generic.List(Of ProtocolElement)

    Public Sub New(ByVal messageLength As UInt32)
        MyBase.New(messageLength)
        Options = CByte(EmbeddedData.ReadInt32(15924))
        IsPurgeAll = EmbeddedData.ReadInt32(15928) <> 0
        Tags = New System.Collections.Generic.List(Of ProtocolElement)
    End Sub

    ''' <summary>
    ''' Unlike the reader constructor, both length constructors create an empty Tags list, which
    ''' BodyLength and WriteParameterBody then use.
    ''' </summary>
    Public Sub New(ByVal messageLength As UInt32, ByVal purgeAll As Boolean)
        MyBase.New(messageLength)
        Options = CByte(EmbeddedData.ReadInt32(15932))
        IsPurgeAll = purgeAll
        Tags = New System.Collections.Generic.List(Of ProtocolElement)
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        ' Options gets a default first, but ReadParameterBody overwrites it during ReadFrom. Tags
        ' is assigned only there.
        Options = CByte(EmbeddedData.ReadInt32(15936))
        ReadFrom(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(32544)
        End Get
    End Property

    Public Overrides ReadOnly Property Flags() As Byte
        Get
            Return CByte(EmbeddedData.ReadInt32(15888))
        End Get
    End Property

    Public Overrides ReadOnly Property BodyLength() As UInt16
        Get
            ' The fixed part plus the serialized size of Tags, so the length grows as tags are
            ' added.
            Return CUShort(EmbeddedData.ReadInt32(15892) + SerializationHelper.GetSerializedLength(Tags))
        End Get
    End Property

    Protected Overrides Sub ReadParameterBody(ByVal reader As BigEndianReader, ByVal bodySize As UInt32)
        Dim value As Byte
        Dim startPosition As Long = reader.Position
        value = reader.ReadByte()
        ' One byte carries both fields: a single bit gives IsPurgeAll, and the value shifted right
        ' and masked gives Options.
        IsPurgeAll = SerializationHelper.IsBitSet(value, EmbeddedData.ReadInt32(15896))
        Options = CByte(CByte(value >> EmbeddedData.ReadInt32(15900)) And EmbeddedData.ReadInt32(15904))
        ' Subtracts the flag byte just consumed, so with bodySize 13 the tag list gets the
        ' remaining 12 bytes.
        Dim remaining As UInt32 = bodySize - CUInt(reader.Position - startPosition)
        Tags = ProtocolMessage.ReadList(reader, remaining)
    End Sub

    Protected Overrides Sub WriteParameterBody(ByVal writer As PacketWriter)
        Dim value As Byte = CByte(EmbeddedData.ReadInt32(15908))
        SerializationHelper.SetBit(value, EmbeddedData.ReadInt32(15912), IsPurgeAll)
        ' Options is masked before it is shifted left, so only its masked bits are ORed into the
        ' byte next to the purge bit.
        value = CByte(value Or CByte((Options And EmbeddedData.ReadInt32(15916)) << EmbeddedData.ReadInt32(15920)))
        writer.Write(value)
        ' Tags is written right after the flag byte, matching the read order in ReadParameterBody.
        writer.Write(Tags)
    End Sub

    Protected Overrides Sub WriteParameterXml(ByVal xmlWriter As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(33363), IsPurgeAll)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(5316), CObj(Options))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(11057), Tags)
    End Sub

End Class

Friend NotInheritable Class PurgeTagsResponseMessage
    Inherits MotorolaMessage

    Protected Friend Const TypeName As String = "MOTO_PURGE_TAGS_RESPONSE"
    Protected Friend Const TypeCode As Byte = &H4UI

    ''' <summary>
    ''' Must be assigned before BodyLength or WriteParameterBody is used, since both read it
    ''' directly.
    ''' </summary>
    Public Data As LlrpStatus

    Public Sub New(ByVal messageLength As UInt32)
        MyBase.New(messageLength)
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        ReadFrom(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(32575)
        End Get
    End Property

    Public Overrides ReadOnly Property Flags() As Byte
        Get
            Return CByte(EmbeddedData.ReadInt32(15940))
        End Get
    End Property

    Public Overrides ReadOnly Property BodyLength() As UInt16
        Get
            Return SerializationHelper.GetSerializedLength(CType(Data, ProtocolElement))
        End Get
    End Property

    Protected Overrides Sub ReadParameterBody(ByVal reader As BigEndianReader, ByVal bodySize As UInt32)
        ' bodySize is not used here; LlrpStatus.Deserialize consumes its own encoded length from
        ' the reader.
        Data = New LlrpStatus
        Data.Deserialize(reader)
    End Sub

    Protected Overrides Sub WriteParameterBody(ByVal writer As PacketWriter)
        Data.WriteTo(writer)
    End Sub

    Protected Overrides Sub WriteParameterXml(ByVal xmlWriter As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(Of LlrpStatus)(xmlWriter, StringResources.ReadString(11009), Data)
    End Sub

End Class
