''' <summary>
''' AccessSpec
''' </summary>
Friend NotInheritable Class AccessSpec
    Inherits WideElement

    ''' <summary>
    ''' Wire-format constants for this parameter; the TypeCode property below does not return TypeId
    ''' but reads its value from embedded data.
    ''' </summary>
    Protected Friend Const ParameterName As String = "AccessSpec"
    Protected Friend Const TypeId As UInt16 = 207

    Public AccessSpecId As UInt32
    Public AntennaId As UInt16
    Public ProtocolId As EnabledFlag
    Public StopTrigger As OnOffState
    ''' <summary>
    ''' Carries no byte of its own on the wire; ReadValue and WriteValue pack it into the same flags
    ''' byte as StopTrigger.
    ''' </summary>
    Public AccessSpecState As Byte
    Public RoSpecId As UInt32
    ''' <summary>
    ''' Holds the nested parameters that follow the fixed fields; its serialized length is added to
    ''' the fixed part in ValueLength.
    ''' </summary>
    Public ChildParameters As List(Of ProtocolElement)

    Public Sub New()
        ChildParameters = New List(Of ProtocolElement)
    End Sub

    Public Sub New(ByVal accessSpecIdValue As UInt32, ByVal antennaIdValue As UInt16, ByVal protocolIdValue As EnabledFlag, ByVal stopTriggerValue As OnOffState, ByVal roSpecIdValue As UInt32)
        ' Running the parameterless constructor first allocates ChildParameters, so a value-built
        ' instance can be measured and written without adding children.
        MyClass.New()
        Me.AccessSpecId = accessSpecIdValue
        Me.AntennaId = antennaIdValue
        Me.ProtocolId = protocolIdValue
        Me.StopTrigger = stopTriggerValue
        Me.RoSpecId = roSpecIdValue
    End Sub

    ''' <summary>
    ''' This constructor skips the parameterless one, so ChildParameters is not pre-allocated here;
    ''' the list is assigned when ReadValue runs.
    ''' </summary>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(11114)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CType(EmbeddedData.ReadInt32(6952), UInt16)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' Adds a fixed part, read from embedded data, to the serialized size of all children;
            ' if the sum does not fit in UInt16, the CType conversion throws an overflow.
            Return CType(EmbeddedData.ReadInt32(6956) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(ChildParameters), UInt16)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UInt16)
        Dim opSpecLocFlags As Byte
        ' Records the start so the bytes used by the fixed fields can be subtracted from length
        ' later.
        Dim startByte As Int64 = reader.Position
        Me.AccessSpecId = reader.ReadUInt32()
        Me.AntennaId = reader.ReadUInt16()
        Me.ProtocolId = CType(reader.ReadByte(), EnabledFlag)
        ' One byte carries two packed values; the shift and mask amounts below come from embedded
        ' data, not from constants in this class.
        opSpecLocFlags = reader.ReadByte()
        Me.StopTrigger = CType(CType(((opSpecLocFlags >> EmbeddedData.ReadInt32(6960)) And EmbeddedData.ReadInt32(6964)), Byte), OnOffState)
        Me.AccessSpecState = CType(((opSpecLocFlags >> EmbeddedData.ReadInt32(6968)) And EmbeddedData.ReadInt32(6972)), Byte)
        Me.RoSpecId = reader.ReadUInt32()
        ' Child bytes are length minus the fixed bytes just read: 4 + 2 + 1 + 1 + 4 = 12, so a
        ' length of 20 leaves 8 bytes for CollectionReader.
        Dim parameterLength As UInt16 = CType((length - CType((reader.Position - startByte), UInt16)), UInt16)
        Me.ChildParameters = CollectionReader.ReadElements(reader, parameterLength)
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(Me.AccessSpecId)
        writer.Write(Me.AntennaId)
        writer.Write(CType(Me.ProtocolId, Byte))
        ' The flags byte starts from an embedded base value, and each field is masked before
        ' shifting so it cannot spill into the other field's bits.
        Dim opSpecLocFlags As Byte = CType(EmbeddedData.ReadInt32(6976), Byte)
        opSpecLocFlags = CType((opSpecLocFlags Or CType(((CType(Me.StopTrigger, Byte) And EmbeddedData.ReadInt32(6980)) << EmbeddedData.ReadInt32(6984)), Byte)), Byte)
        opSpecLocFlags = CType((opSpecLocFlags Or CType(((Me.AccessSpecState And EmbeddedData.ReadInt32(6988)) << EmbeddedData.ReadInt32(6992)), Byte)), Byte)
        writer.Write(opSpecLocFlags)
        writer.Write(Me.RoSpecId)
        ' Children go out after the fixed fields in list order, the same layout ReadValue expects.
        writer.Write(Of ProtocolElement)(Me.ChildParameters)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(11135), CObj(Me.AccessSpecId))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(11230), CObj(Me.AntennaId))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19113), CType(Me.ProtocolId, System.Enum))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(18739), CType(Me.StopTrigger, System.Enum))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(11097), CObj(Me.RoSpecId))
        SerializationHelper.WriteElement(Of ProtocolElement)(xmlWriter, StringResources.ReadString(11057), Me.ChildParameters)
    End Sub

End Class
