#Region " LLRPMessage - AISpecEvent "
''' <summary>
''' This message is sent from LLRP Reader to LLRP Client for events that apply to an AISpec.
''' </summary>
Friend NotInheritable Class AiSpecEventParameter
    Inherits WideElement
    Protected Friend Const ElementName As String = "AISpecEvent"
    ''' <summary>
    ''' TypeNumber is a compile-time constant. The TypeCode property below does not return it; it
    ''' reads its value from EmbeddedData.
    ''' </summary>
    Protected Friend Const TypeNumber As UShort = 254

#Region "PublicFields  "
    ''' <summary>
    ''' Stored as one byte on the wire, so only enum values from 0 to 255 survive the CByte
    ''' conversion in WriteValue.
    ''' </summary>
    Public EventType As ResultFlag
    Public RoSpecId As UInteger
    Public SpecIndex As UShort
    '<field Type="Array" Name="Additional_Event_information" Type="Parameter" minCount="0" maxCount="n" />
    Public Details As System.Collections.Generic.List(Of ProtocolElement)
#End Region

#Region "Public Overrides Properties  "
#End Region

    Public Sub New()
        ' Only this constructor creates an empty list. The reader constructor leaves Details to be
        ' assigned by ReadValue.
        Details = New System.Collections.Generic.List(Of ProtocolElement)
    End Sub

    Protected Friend Sub New(ByVal msg As BigEndianReader)
        Call Deserialize(msg)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14372)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7700))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' The fixed-size part comes from EmbeddedData, and the nested elements add their
            ' serialized length. CUShort raises an overflow if the total passes 65535.
            Return CUShort(EmbeddedData.ReadInt32(7704) + SerializationHelper.GetSerializedLength(Details))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal msg As BigEndianReader, ByVal nDataLength As UShort)
        ' Start position, saved so the bytes taken by the fixed fields can be subtracted from
        ' nDataLength.
        Dim nBytesRead As Long = msg.Position

        Me.EventType = CType(msg.ReadByte(), ResultFlag)
        Me.RoSpecId = msg.ReadUInt32()
        Me.SpecIndex = msg.ReadUInt16()
        ' The fixed fields take 1 + 4 + 2 = 7 bytes. With nDataLength 20, the collection reader
        ' gets the remaining 13 bytes for nested elements. The subtraction is unsigned, so
        ' nDataLength must be at least 7.
        Details = CollectionReader.ReadElements(msg, nDataLength - CUShort(msg.Position - nBytesRead))
    End Sub

    Protected Overrides Sub WriteValue(ByVal msg As PacketWriter)
        ' Field order matches ReadValue field for field. Changing one method without the other
        ' breaks round-tripping.
        msg.Write(CByte(EventType))
        msg.Write(RoSpecId)
        msg.Write(SpecIndex)
        msg.Write(Details)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XmlWriter As System.Xml.XmlWriter)
        Call SerializationHelper.WriteElement(XmlWriter, StringResources.ReadString(20324), Me.EventType)
        Call SerializationHelper.WriteElement(XmlWriter, StringResources.ReadString(18893), Me.RoSpecId)
        Call SerializationHelper.WriteElement(XmlWriter, StringResources.ReadString(13589), Me.SpecIndex)
        Call SerializationHelper.WriteElement(XmlWriter, StringResources.ReadString(11057), Me.Details)
    End Sub
End Class
#End Region
