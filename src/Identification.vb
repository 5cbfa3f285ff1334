''' <summary>
''' Describes an identifier as an IdentificationType code followed by a variable-length list of
''' bytes. ReadValue takes one byte for the type and lets ReadByteList read the byte list, so it
''' does not use its length argument. WriteValue writes the type and the list in the same order.
''' ValueLength adds a stored fixed size to the serialized length of ReaderId, so it grows with the
''' list. The empty constructor starts with an empty ReaderId, and the XML output converts the list
''' to an array.
''' </summary>
Friend NotInheritable Class Identification
    Inherits WideElement
    Protected Friend Const ElementName As String = "Identification"
    Protected Friend Const TypeNumber As UInt16 = 218

    Public IdType As IdentificationType
    Public ReaderId As List(Of Byte)

    Public Sub New()
        ReaderId = New List(Of Byte)()
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13194)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7032))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7036) + SerializationHelper.GetSerializedLength(ReaderId))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UInt16)
        IdType = CType(reader.ReadByte(), IdentificationType)
        ReaderId = reader.ReadByteList()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(CByte(IdType))
        writer.Write(ReaderId)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(19347), CType(IdType, [Enum]))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(19360), ReaderId.ToArray())
    End Sub
End Class
