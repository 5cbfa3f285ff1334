''' <summary>
''' Wraps a single 16-bit channel number as a protocol element. It is one of the element types
''' AntennaConfiguration collects in its Receivers list. It reads and writes exactly one UShort and
''' emits it as one XML element.
''' </summary>
Friend NotInheritable Class RfReceiver
    Inherits WideElement

#Region "Constants"
    Protected Friend Const ElementNameText As String = "RFReceiver"
    Protected Friend Const MessageTypeCode As UShort = &HDF
#End Region

#Region "Members"
    Public Channel As UShort
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(channelValue As UShort)
        Me.New()
        Me.Channel = channelValue
    End Sub

    Protected Friend Sub New(messageBin As BigEndianReader)
        Deserialize(messageBin)
    End Sub
#End Region

#Region "Public Properties"
    Public Overrides ReadOnly Property Name As String
        Get
            ' This is the same resource index AntennaConfiguration uses as the XML element name
            ' for its receiver list.
            Return StringResources.ReadString(13351)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7156))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength As UShort
        Get
            ' The length is fixed because the value is only the channel field.
            Return CUShort(EmbeddedData.ReadInt32(7160))
        End Get
    End Property

#End Region

#Region "Protected Methods"
    ''' <summary>
    ''' mslen is ignored; the value is always exactly one UShort, which matches the fixed
    ''' ValueLength.
    ''' </summary>
    Protected Overrides Sub ReadValue(messageBin As BigEndianReader, mslen As UShort)
        Channel = messageBin.ReadUInt16
    End Sub

    Protected Overrides Sub WriteValue(cBin As PacketWriter)
        cBin.Write(Channel)
    End Sub

    Protected Overrides Sub WriteXmlValue(xw As Xml.XmlWriter)
        SerializationHelper.WriteElement(xw, StringResources.ReadString(19612), Channel)
    End Sub
#End Region

End Class
