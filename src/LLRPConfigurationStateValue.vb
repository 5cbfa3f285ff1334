''' <summary>
''' Wraps one 32-bit StateValue as a fixed-size protocol element. ReadValue reads a single UInt32
''' without using its length argument, and WriteValue writes it back, so the binary value holds only
''' that field. ValueLength returns a stored constant rather than measuring the field. The empty
''' constructor leaves StateValue at zero, and the XML form writes it under the same resource string
''' that Name returns.
''' </summary>
Friend NotInheritable Class LLRPConfigurationStateValue
    Inherits WideElement
    Protected Friend Const ElementName As String = "LLRPConfigurationStateValue"
    Protected Friend Const TypeNumber As UInt16 = 217

    Public StateValue As UInt32

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13139)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7024))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7028))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UInt16)
        StateValue = reader.ReadUInt32()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(StateValue)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(13139), CObj(StateValue))
    End Sub

End Class
