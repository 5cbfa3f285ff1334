''' <summary>
''' Encodes a UInt16 port number followed by one packed byte that holds both a Boolean value and a
''' small mask field. ReadValue reads the port and then splits the next byte: one bit, chosen by a
''' stored index, becomes GpoValue, and a right shift and mask by stored amounts give GpoMask.
''' WriteValue reverses this. It starts from a stored base byte, sets the value bit with SetBit, and
''' ORs in the masked, left-shifted GpoMask. The shift and mask amounts on the read and write sides
''' must stay matched or the two fields will overlap. The two-argument constructor leaves GpoMask at
''' zero, and the XML output holds only the port and the value.
''' </summary>
Friend NotInheritable Class GPOWriteData
    Inherits WideElement
    Protected Friend Const ElementName As String = "GPOWriteData"
    Protected Friend Const TypeNumber As UInt16 = 219

    Public GpoPort As UInt16
    Public GpoValue As Boolean
    Public GpoMask As Byte

    Public Sub New()
    End Sub

    Public Sub New(ByVal GpoPort As UInt16, ByVal GpoValue As Boolean)
        Me.New()
        Me.GpoPort = GpoPort
        Me.GpoValue = GpoValue
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13223)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7040))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7044))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UInt16)
        GpoPort = reader.ReadUInt16()
        Dim temp As Byte = reader.ReadByte()
        GpoValue = SerializationHelper.IsBitSet(temp, EmbeddedData.ReadInt32(7048))
        GpoMask = CByte((temp >> EmbeddedData.ReadInt32(7052)) And EmbeddedData.ReadInt32(7056))
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(GpoPort)
        Dim temp As Byte = CByte(EmbeddedData.ReadInt32(7060))
        SerializationHelper.SetBit(temp, EmbeddedData.ReadInt32(7064), GpoValue)
        temp = temp Or CByte((GpoMask And EmbeddedData.ReadInt32(7068)) << EmbeddedData.ReadInt32(7072))
        writer.Write(temp)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(19377), CObj(GpoPort))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(19404), GpoValue)
    End Sub

End Class
