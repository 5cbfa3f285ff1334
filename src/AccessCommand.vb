''' <summary>
''' Represents a protocol element whose value is only a list of nested ProtocolElement
''' sub-parameters, held in SubParameters. The reader constructor fills the object through the
''' inherited Deserialize. ReadValue reads nothing before the list, so the remaining byte count it
''' passes to CollectionReader.ReadElements equals the whole length it receives. ValueLength is the
''' serialized size of that same list, and WriteValue writes the list through PacketWriter, so the
''' two stay in step. WriteXmlValue writes the list as one named XML element.
''' </summary>
Friend NotInheritable Class AccessCommand
    Inherits WideElement
    Protected Friend Const ElementName As String = "AccessCommand"
    Protected Friend Const TypeNumber As UInt16 = 209

    Public SubParameters As List(Of ProtocolElement)

    Public Sub New()
        SubParameters = New List(Of ProtocolElement)()
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13073)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7004))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return SerializationHelper.GetSerializedLength(Of ProtocolElement)(SubParameters)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UInt16)
        Dim startPos As Int64 = reader.Position
        Dim remaining As UInt16 = CUShort(length - CUShort(reader.Position - startPos))
        SubParameters = CollectionReader.ReadElements(reader, remaining)
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(Of ProtocolElement)(SubParameters)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(Of ProtocolElement)(writer, StringResources.ReadString(11057), SubParameters)
    End Sub

End Class
