''' <summary>
''' Carries a single 16-bit OpSpecId as a fixed-size protocol element. ReadValue reads exactly one
''' UInt16 and ignores its length argument, and WriteValue writes the same field back. ValueLength
''' is taken from a stored value rather than computed from the field. The one-argument constructor
''' chains to the empty one before setting OpSpecId, and the reader constructor fills the field
''' through the inherited Deserialize.
''' </summary>
Friend NotInheritable Class ClientRequestOpSpec
    Inherits WideElement
    Protected Friend Const ElementName As String = "ClientRequestOpSpec"
    Protected Friend Const TypeNumber As UInt16 = 210

    Public OpSpecId As UInt16

    Public Sub New()
    End Sub

    Public Sub New(ByVal OpSpecId As UInt16)
        Me.New()
        Me.OpSpecId = OpSpecId
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13100)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7008))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7012))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UInt16)
        OpSpecId = reader.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(OpSpecId)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(14328), CObj(OpSpecId))
    End Sub

End Class
