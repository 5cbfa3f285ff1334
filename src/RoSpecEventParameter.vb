#Region " LLRPMessage - ROSpecEvent "
''' <summary>
''' This message is sent from LLRP Reader to  LLRP Client for events that apply to a particular ROSpec.
''' </summary>
Friend NotInheritable Class RoSpecEventParameter
    Inherits WideElement
    Protected Friend Const ElementName As String = "ROSpecEvent"
    Protected Friend Const TypeNumber As UShort = 249

#Region "PublicFields  "
    ''' <summary>
    ''' Typed as OutputMode and carried as a single byte, so values above 255 cannot be written.
    ''' </summary>
    Public EventType As OutputMode
    Public RoSpecId As UInteger
    ''' <summary>
    ''' A second 4-byte identifier that sits after RoSpecId on the wire.
    ''' </summary>
    Public PreviousRoSpecId As UInteger
#End Region

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal msg As BigEndianReader)
        Call Deserialize(msg)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14144)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7656))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' With only fixed-size fields, the length is a constant read from EmbeddedData.
            Return CUShort(EmbeddedData.ReadInt32(7660))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal msg As BigEndianReader, ByVal nDataLength As UShort)
        ' Consumes 1 + 4 + 4 = 9 bytes and does not check them against nDataLength.
        Me.EventType = CType(msg.ReadByte(), OutputMode)
        Me.RoSpecId = msg.ReadUInt32()
        Me.PreviousRoSpecId = msg.ReadUInt32()
    End Sub

    Protected Overrides Sub WriteValue(ByVal msg As PacketWriter)
        ' Byte, UInt32, UInt32, in the order ReadValue reads them. Reordering either method breaks
        ' decoding.
        msg.Write(CByte(EventType))
        msg.Write(RoSpecId)
        msg.Write(PreviousRoSpecId)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XmlWriter As System.Xml.XmlWriter)
        ' Written under resource 20324, the same index each event class with an event type uses,
        ' so the XML child name matches across them.
        Call SerializationHelper.WriteElement(XmlWriter, StringResources.ReadString(20324), Me.EventType)
        Call SerializationHelper.WriteElement(XmlWriter, StringResources.ReadString(11097), Me.RoSpecId)
        Call SerializationHelper.WriteElement(XmlWriter, StringResources.ReadString(20438), Me.PreviousRoSpecId)
    End Sub
End Class
#End Region
