#Region " LLRPMessage - RFSurveyEvent "
''' <summary>
''' This message is sent from LLRP Reader to  LLRP Client for events that apply to an RF Survey.
''' </summary>
Friend NotInheritable Class RfSurveyEventParameter
    Inherits WideElement
    Protected Friend Const ElementName As String = "RFSurveyEvent"
    Protected Friend Const TypeNumber As UShort = 253

#Region "PublicFields  "
    ''' <summary>
    ''' Typed as RelayState and stored as one byte, so only values 0 to 255 round-trip through
    ''' CByte.
    ''' </summary>
    Public EventType As RelayState
    Public RoSpecId As UInteger
    Public SpecIndex As UShort
#End Region

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal msg As BigEndianReader)
        Call Deserialize(msg)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14345)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7692))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' All three fields are fixed size and there is no nested list, so the length is a
            ' fixed value from EmbeddedData.
            Return CUShort(EmbeddedData.ReadInt32(7696))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal msg As BigEndianReader, ByVal nDataLength As UShort)
        ' Consumes 1 + 4 + 2 = 7 bytes in this order and ignores nDataLength.
        Me.EventType = CType(msg.ReadByte(), RelayState)
        Me.RoSpecId = msg.ReadUInt32()
        Me.SpecIndex = msg.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal msg As PacketWriter)
        ' Same byte, UInt32, UInt16 order as ReadValue, so the two methods must change together.
        msg.Write(CByte(EventType))
        msg.Write(RoSpecId)
        msg.Write(SpecIndex)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XmlWriter As System.Xml.XmlWriter)
        Call SerializationHelper.WriteElement(XmlWriter, StringResources.ReadString(20324), Me.EventType)
        ' Shares the resource index used for RoSpecId in RoSpecEventParameter. EventType and
        ' SpecIndex share their indexes with AiSpecEventParameter.
        Call SerializationHelper.WriteElement(XmlWriter, StringResources.ReadString(11097), Me.RoSpecId)
        Call SerializationHelper.WriteElement(XmlWriter, StringResources.ReadString(13589), Me.SpecIndex)
    End Sub
End Class
#End Region
