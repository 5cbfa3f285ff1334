''' <summary>
''' Serializes an antenna configuration as a nested protocol element made of an antenna id followed
''' by lists of receiver, transmitter and tuning records. WriteValue writes the id and then each
''' list in turn. ValueLength adds the three lists' serialized lengths to a fixed part. ReadValue
''' reads the id, parses every remaining nested element in one pass, then splits the result back
''' into the three lists by running position. A round trip only works while the binary write order
''' and the read split order stay the same.
''' </summary>
Friend NotInheritable Class AntennaConfiguration
    Inherits WideElement

#Region "Constants"
    Protected Friend Const ElementNameText As String = "AntennaConfiguration"
    Protected Friend Const MessageTypeCode As UShort = &HDE
#End Region

#Region "Members"
    Public AntennaId As UShort
    Public Receivers As List(Of RfReceiver)
    Public Transmitters As List(Of RfTransmitter)
    Public TuningEntries As List(Of RecordBase)
#End Region

#Region "Constructors"
    Public Sub New()
        Receivers = New List(Of RfReceiver)
        Transmitters = New List(Of RfTransmitter)
        TuningEntries = New List(Of RecordBase)
    End Sub

    Public Sub New(antennaIdValue As UShort)
        Me.New()
        Me.AntennaId = antennaIdValue
    End Sub

    ''' <summary>
    ''' The lists are not created here; ReadValue, reached through Deserialize, assigns all three of
    ''' them.
    ''' </summary>
    Protected Friend Sub New(messageBin As BigEndianReader)
        Deserialize(messageBin)
    End Sub
#End Region

#Region "Public Properties"
    Public Overrides ReadOnly Property Name As String
        Get
            Return StringResources.ReadString(13310)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7120))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength As UShort
        Get
            ' Each partial sum passes through CUShort, so the running total must fit in 16 bits at
            ' every step or the conversion fails instead of wrapping.
            Return CUShort(CUShort(CUShort(EmbeddedData.ReadInt32(7124) + SerializationHelper.GetSerializedLength(Receivers)) + SerializationHelper.GetSerializedLength(Transmitters)) + SerializationHelper.GetSerializedLength(TuningEntries))
        End Get
    End Property

#End Region

#Region "Protected Methods"
    Protected Overrides Sub WriteValue(cBin As PacketWriter)
        cBin.Write(AntennaId)
        cBin.Write(Of RfReceiver)(Receivers)
        cBin.Write(Of RfTransmitter)(Transmitters)
        cBin.Write(Of RecordBase)(TuningEntries)
    End Sub

    Protected Overrides Sub ReadValue(messageBin As BigEndianReader, mslen As UShort)
        ' The start position is kept so the bytes used by the id can be taken off the declared
        ' length. For example, mslen 20 minus a two-byte id leaves 18 bytes for nested elements.
        Dim lenx As Long = messageBin.Position
        AntennaId = messageBin.ReadUInt16
        Dim pduLen As UShort = mslen - CUShort(messageBin.Position - lenx)
        ' All nested elements are parsed into one mixed list here; they are sorted into typed
        ' lists afterwards.
        Dim vars As List(Of ProtocolElement) = CollectionReader.ReadElements(messageBin, CLng(pduLen))
        ' i is a running index into vars, and each ExtractRange starts where the previous list
        ' ended. Receivers must therefore come before transmitters, and transmitters before tuning
        ' entries, exactly as WriteValue emits them.
        Dim i As Int32 = EmbeddedData.ReadInt32(7128)
        Receivers = SerializationHelper.ExtractRange(Of RfReceiver)(vars, i, EmbeddedData.ReadInt32(7132), EmbeddedData.ReadInt32(7136))
        i += Receivers.Count
        Transmitters = SerializationHelper.ExtractRange(Of RfTransmitter)(vars, i, EmbeddedData.ReadInt32(7140), EmbeddedData.ReadInt32(7144))
        i += Transmitters.Count
        TuningEntries = SerializationHelper.ExtractRange(Of RecordBase)(vars, i, EmbeddedData.ReadInt32(7148), EmbeddedData.ReadInt32(7152))
    End Sub

    Protected Overrides Sub WriteXmlValue(xw As Xml.XmlWriter)
        SerializationHelper.WriteElement(xw, StringResources.ReadString(11230), AntennaId)
        SerializationHelper.WriteElement(Of RfReceiver)(xw, StringResources.ReadString(13351), Receivers)
        SerializationHelper.WriteElement(Of RfTransmitter)(xw, StringResources.ReadString(13372), Transmitters)
        SerializationHelper.WriteElement(Of RecordBase)(xw, StringResources.ReadString(19541), TuningEntries)
    End Sub
#End Region

End Class
