''' <summary>
'''  DISABLE_ROSPEC 
'''  [Message Type=25]
''' </summary>
Friend NotInheritable Class DisableRospecMessage
    Inherits ProtocolMessage
    ''' <summary>
    ''' Request carrying only a ROSpec ID. The body is that single UInteger, so reading, writing
    ''' and XML output must change together.
    ''' </summary>
    Protected Friend Const TypeName As String = "DISABLE_ROSPEC"
    Protected Friend Const TypeNumber As UShort = 25
    ''' <summary>
    '''  ROSpec ID 
    ''' </summary>
    Public RospecId As UInteger
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal length As UInteger)
        ' RospecId keeps its default of 0 until it is assigned or read.
        MyBase.New(length)
    End Sub
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="rospecId">ID of ROSpec to disable</param>
    Public Sub New(ByVal length As UInteger, ByVal rospecId As UInteger)
        MyBase.New(length)
        Me.RospecId = rospecId
    End Sub
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="reader">message-reading BinaryReader</param>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        ' The base is built without a length here, and field values come from the stream
        ' through ReadFrom.
        ReadFrom(reader)
    End Sub
    ''' <summary>
    ''' A readable name for this message
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(9038)
        End Get
    End Property
    ''' <summary>
    ''' Message type
    ''' </summary>
    Public Overrides ReadOnly Property ProtocolCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(5500))
        End Get
    End Property
    ''' <summary>
    ''' Length of the message's parameters
    ''' </summary>
    Public Overrides ReadOnly Property PayloadSize() As UInteger
        Get
            ' The size comes from embedded data rather than from RospecId, since the body has
            ' the same width for any ID.
            Return CUInt(EmbeddedData.ReadInt32(5504))
        End Get
    End Property
    ''' <summary>
    ''' Read parameters from the supplied binary reader
    ''' </summary>
    ''' <param name="reader">message-reading BinaryReader</param>
    ''' <param name="len"># parameter bytes to read</param>
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal len As UInteger)
        ' len is not consulted. Exactly one UInteger is read, in the order WriteBody writes
        ' it.
        RospecId = reader.ReadUInt32()
    End Sub
    ''' <summary>
    ''' Write parameters to the supplied binary writer
    ''' </summary>
    ''' <param name="writer">message-writing BinaryWriter</param>
    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
        writer.Write(RospecId)
    End Sub
    ''' <summary>
    ''' Write XML representation of the message
    ''' </summary>
    ''' <param name="xw">XmlWriter to send XML to</param>
    Protected Overrides Sub WriteXmlBody(ByVal xw As System.Xml.XmlWriter)
        ' CObj passes the ID as Object, so the non-generic WriteElement overload receives it.
        SerializationHelper.WriteElement(xw, StringResources.ReadString(11097), CObj(RospecId))
    End Sub
End Class
