#Region " LLRPParameter - OpSpecID "
''' <summary>
''' This parameter carries the identifier of an OpSpec.
''' </summary>
Friend NotInheritable Class OpSpecIdParameter
    Inherits CompactElement
    Protected Friend Const ElementName As String = "OpSpecID"
    ''' <summary>
    ''' Unlike the event classes, this one derives from CompactElement. TypeCode still reads its
    ''' number from EmbeddedData rather than returning this constant.
    ''' </summary>
    Protected Friend Const TypeNumber As UShort = 17

#Region "PublicFields  "
    Public OpSpecId As UShort
#End Region

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal msg As BigEndianReader)
        Call Deserialize(msg)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14328)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7684))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' The payload is a single UInt16, and its length is a fixed value from EmbeddedData.
            Return CUShort(EmbeddedData.ReadInt32(7688))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal msg As BigEndianReader, ByVal nDataLength As UShort)
        ' Reads exactly two bytes and ignores nDataLength.
        Me.OpSpecId = msg.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal msg As PacketWriter)
        msg.Write(OpSpecId)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XmlWriter As System.Xml.XmlWriter)
        ' Uses resource 14328, the same index Name reads, so the XML child element shares the
        ' parameter's own name.
        Call SerializationHelper.WriteElement(XmlWriter, StringResources.ReadString(14328), Me.OpSpecId)
    End Sub
End Class
#End Region
