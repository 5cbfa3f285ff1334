#Region " LLRPMessage - AntennaEvent "
''' <summary>
''' This message is sent from LLRP Reader to  LLRP Client for events that apply to an antenna.
''' </summary>
Friend NotInheritable Class AntennaEventParameter
    Inherits WideElement
    Protected Friend Const ElementName As String = "AntennaEvent"
    ''' <summary>
    ''' As in the other event classes, TypeCode reads its value from EmbeddedData instead of
    ''' returning this constant.
    ''' </summary>
    Protected Friend Const TypeNumber As UShort = 255

#Region "PublicFields  "
    ''' <summary>
    ''' Written as a single byte through CByte, so it must hold a value from 0 to 255.
    ''' </summary>
    Public EventType As ScanResultFlag
    Public AntennaId As UShort
#End Region

#Region "Public Overrides Properties  "
#End Region

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal msg As BigEndianReader)
        Call Deserialize(msg)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14395)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7708))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' There are no variable-length members, so the value length is a fixed figure read
            ' from EmbeddedData.
            Return CUShort(EmbeddedData.ReadInt32(7712))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal msg As BigEndianReader, ByVal nDataLength As UShort)
        ' Reads exactly three bytes, one for the event type and two for the antenna, and does not
        ' consult nDataLength.
        Me.EventType = CType(msg.ReadByte(), ScanResultFlag)
        Me.AntennaId = msg.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal msg As PacketWriter)
        ' Must keep the byte-then-UInt16 order that ReadValue expects, or decoding shifts every
        ' field after the first.
        msg.Write(CByte(EventType))
        msg.Write(AntennaId)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XmlWriter As System.Xml.XmlWriter)
        Call SerializationHelper.WriteElement(XmlWriter, StringResources.ReadString(20324), Me.EventType)
        Call SerializationHelper.WriteElement(XmlWriter, StringResources.ReadString(11230), Me.AntennaId)
    End Sub
End Class
#End Region
