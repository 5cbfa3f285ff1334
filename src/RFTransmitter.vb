''' <summary>
''' Holds a transmitter entry with frequency, power and bandwidth stored as three consecutive 16-bit
''' values. It is one of the element types AntennaConfiguration collects in its Transmitters list.
''' Binary read and write use the same field order, and the value length is a fixed figure rather
''' than computed from the fields.
''' </summary>
Friend NotInheritable Class RfTransmitter
    Inherits WideElement

#Region "Constants"
    Protected Friend Const ElementNameText As String = "RFTransmitter"
    Protected Friend Const MessageTypeCode As UShort = &HE0
#End Region

#Region "Members"
    Public Frequency As UShort
    Public Power As UShort
    Public Bandwidth As UShort
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(frequencyValue As UShort, powerValue As UShort, bandwidthValue As UShort)
        Me.New()
        Me.Frequency = frequencyValue
        Me.Power = powerValue
        Me.Bandwidth = bandwidthValue
    End Sub

    Protected Friend Sub New(messageBin As BigEndianReader)
        Deserialize(messageBin)
    End Sub
#End Region

#Region "Public Properties"
    Public Overrides ReadOnly Property Name As String
        Get
            ' This is the same resource index AntennaConfiguration uses as the XML element name
            ' for its transmitter list.
            Return StringResources.ReadString(13372)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7164))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7168))
        End Get
    End Property

#End Region

#Region "Protected Methods"
    ''' <summary>
    ''' mslen is not consulted and exactly three UShorts are read, so the order frequency, power,
    ''' bandwidth must match WriteValue.
    ''' </summary>
    Protected Overrides Sub ReadValue(messageBin As BigEndianReader, mslen As UShort)
        Frequency = messageBin.ReadUInt16
        Power = messageBin.ReadUInt16
        Bandwidth = messageBin.ReadUInt16
    End Sub

    Protected Overrides Sub WriteValue(cBin As PacketWriter)
        cBin.Write(Frequency)
        cBin.Write(Power)
        cBin.Write(Bandwidth)
    End Sub

    ''' <summary>
    ''' Each field is written as its own XML element, in the same order as the binary layout.
    ''' </summary>
    Protected Overrides Sub WriteXmlValue(xw As Xml.XmlWriter)
        SerializationHelper.WriteElement(xw, StringResources.ReadString(18678), Frequency)
        SerializationHelper.WriteElement(xw, StringResources.ReadString(13674), Power)
        SerializationHelper.WriteElement(xw, StringResources.ReadString(19651), Bandwidth)
    End Sub
#End Region

End Class
