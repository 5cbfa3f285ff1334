''' <summary>
''' InventoryParameterSpec
''' </summary>
Friend NotInheritable Class InventoryParameterSpec
    Inherits WideElement

    Protected Friend Const ParameterName As String = "InventoryParameterSpec"
    ''' <summary>
    ''' TypeId is a constant, while TypeCode reads its value from embedded data rather than
    ''' returning it.
    ''' </summary>
    Protected Friend Const TypeId As UInt16 = 186

    Public SpecId As UInt16
    Public ProtocolId As EnabledFlag
    ''' <summary>
    ''' Nested parameters that follow the fixed fields; ReadValue replaces the whole list.
    ''' </summary>
    Public ChildParameters As List(Of ProtocolElement)

    Public Sub New()
        ' Allocating the list here lets ValueLength and WriteValue enumerate it before any child
        ' is added.
        ChildParameters = New List(Of ProtocolElement)
    End Sub

    Public Sub New(ByVal specIdValue As UInt16, ByVal protocolIdValue As EnabledFlag)
        MyClass.New()
        Me.SpecId = specIdValue
        Me.ProtocolId = protocolIdValue
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12913)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CType(EmbeddedData.ReadInt32(6916), UInt16)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' The fixed part from embedded data plus the size of every child; a total over 65535
            ' makes the UInt16 conversion throw.
            Return CType(EmbeddedData.ReadInt32(6920) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(ChildParameters), UInt16)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UInt16)
        Dim startByte As Int64 = reader.Position
        Me.SpecId = reader.ReadUInt16()
        Me.ProtocolId = CType(reader.ReadByte(), EnabledFlag)
        ' The fixed fields take 2 + 1 = 3 bytes, so a length of 11 leaves 8 bytes of child
        ' parameters to read.
        Dim parameterLength As UInt16 = CType((length - CType((reader.Position - startByte), UInt16)), UInt16)
        Me.ChildParameters = CollectionReader.ReadElements(reader, parameterLength)
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(Me.SpecId)
        writer.Write(CType(Me.ProtocolId, Byte))
        ' Field order here must match ReadValue: SpecId, then the protocol byte, then the
        ' children.
        writer.Write(Of ProtocolElement)(Me.ChildParameters)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(13608), CObj(Me.SpecId))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19113), CType(Me.ProtocolId, System.Enum))
        SerializationHelper.WriteElement(Of ProtocolElement)(xmlWriter, StringResources.ReadString(11057), Me.ChildParameters)
    End Sub

End Class
