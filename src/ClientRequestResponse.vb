''' <summary>
''' Pairs a 32-bit AccessSpecId and OpSpecId with a trailing list of nested ProtocolElement
''' sub-parameters. ReadValue records the reader position before the two IDs and reads them. It then
''' subtracts the bytes consumed from the value length to get the byte budget it passes to
''' CollectionReader.ReadElements. For example, with a length of 20, the two UInt32 reads use 8
''' bytes and 12 remain for the list. ValueLength adds a stored fixed-part size to the list's
''' serialized size, and WriteValue writes the IDs and then the list, in the order ReadValue
''' expects. The XML form writes each ID and the list as separate named elements.
''' </summary>
Friend NotInheritable Class ClientRequestResponse
    Inherits WideElement
    Protected Friend Const ElementName As String = "ClientRequestResponse"
    Protected Friend Const TypeNumber As UInt16 = 211

    Public AccessSpecId As UInt32
    Public OpSpecId As UInt32
    Public SubParameters As List(Of ProtocolElement)

    Public Sub New()
        SubParameters = New List(Of ProtocolElement)()
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(11187)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7016))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7020) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(SubParameters))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UInt16)
        Dim startPos As Int64 = reader.Position
        AccessSpecId = reader.ReadUInt32()
        OpSpecId = reader.ReadUInt32()
        Dim remaining As UInt16 = CUShort(length - CUShort(reader.Position - startPos))
        SubParameters = CollectionReader.ReadElements(reader, remaining)
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(AccessSpecId)
        writer.Write(OpSpecId)
        writer.Write(Of ProtocolElement)(SubParameters)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(11135), CObj(AccessSpecId))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(19314), CObj(OpSpecId))
        SerializationHelper.WriteElement(Of ProtocolElement)(writer, StringResources.ReadString(11057), SubParameters)
    End Sub

End Class
