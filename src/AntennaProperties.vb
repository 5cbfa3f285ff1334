''' <summary>
''' Holds an antenna's enable flag, mode, gain and offset, with the flag and mode packed into one
''' leading byte followed by two 16-bit values. ReadValue unpacks that byte with a bit test and a
''' shift-and-mask. WriteValue rebuilds it from a base value by setting the bit and OR-ing in the
''' masked, shifted mode, so both methods depend on the same bit positions.
''' </summary>
Friend NotInheritable Class AntennaProperties
    Inherits WideElement

    Protected Friend Const ElementNameText As String = "AntennaProperties"
    Protected Friend Const MessageTypeCode As UShort = &HDD

    Public IsEnabled As Boolean
    Public Mode As Byte
    Public Gain As UShort
    Public Offset As UShort

#Region "Constructors"
    Public Sub New()
    End Sub

    Protected Friend Sub New(messageBin As BigEndianReader)
        Deserialize(messageBin)
    End Sub
#End Region

#Region "Public Properties"
    Public Overrides ReadOnly Property Name As String
        Get
            Return StringResources.ReadString(13275)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7084))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength As UShort
        Get
            ' The length is fixed because every field has a constant size.
            Return CUShort(EmbeddedData.ReadInt32(7088))
        End Get
    End Property

#End Region

#Region "Protected Methods"
    ''' <summary>
    ''' mslen is not used; the value is read as exactly one packed byte followed by two UShorts.
    ''' </summary>
    Protected Overrides Sub ReadValue(messageBin As BigEndianReader, mslen As UShort)
        Dim antennaConnectByte As Byte = messageBin.ReadByte
        IsEnabled = SerializationHelper.IsBitSet(antennaConnectByte, EmbeddedData.ReadInt32(7092))
        Mode = CByte((antennaConnectByte >> EmbeddedData.ReadInt32(7096)) And EmbeddedData.ReadInt32(7100))
        Gain = messageBin.ReadUInt16
        Offset = messageBin.ReadUInt16
    End Sub

    Protected Overrides Sub WriteValue(cBin As PacketWriter)
        ' The byte starts from a base value, and the flag and mode are layered onto it in the next
        ' steps.
        Dim antennaConnectByte As Byte = CByte(EmbeddedData.ReadInt32(7104))
        SerializationHelper.SetBit(antennaConnectByte, EmbeddedData.ReadInt32(7108), IsEnabled)
        ' Mode is masked before shifting, so only its allowed bits are OR-ed into the packed byte.
        antennaConnectByte = antennaConnectByte Or CByte((Mode And EmbeddedData.ReadInt32(7112)) << EmbeddedData.ReadInt32(7116))
        cBin.Write(antennaConnectByte)
        cBin.Write(Gain)
        cBin.Write(Offset)
    End Sub

    Protected Overrides Sub WriteXmlValue(xw As Xml.XmlWriter)
        SerializationHelper.WriteElement(xw, StringResources.ReadString(19485), IsEnabled)
        SerializationHelper.WriteElement(xw, StringResources.ReadString(11230), Gain)
        SerializationHelper.WriteElement(xw, StringResources.ReadString(19518), Offset)
    End Sub
#End Region

End Class
