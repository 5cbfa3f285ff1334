''' <summary>
'''  ENABLE_ROSPEC 
'''  [Message Type=24]
''' </summary>
Friend NotInheritable Class EnableRospecMessage
    Inherits ProtocolMessage
    ''' <summary>
    ''' Request carrying only a ROSpec ID. The body is that single UInteger, so ReadBody,
    ''' WriteBody and WriteXmlBody must stay in step with RospecId.
    ''' </summary>
    Protected Friend Const TypeName As String = "ENABLE_ROSPEC"
    Protected Friend Const TypeNumber As UShort = 24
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
    ''' <param name="rospecId">ID of ROSpec to enable</param>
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
            Return StringResources.ReadString(8966)
        End Get
    End Property
    ''' <summary>
    ''' Message type
    ''' </summary>
    Public Overrides ReadOnly Property ProtocolCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(5488))
        End Get
    End Property
    ''' <summary>
    ''' Length of the message's parameters
    ''' </summary>
    Public Overrides ReadOnly Property PayloadSize() As UInteger
        Get
            ' The size comes from embedded data, not from RospecId. The body is one
            ' fixed-width UInteger whatever the ID is.
            Return CUInt(EmbeddedData.ReadInt32(5492))
        End Get
    End Property
    ''' <summary>
    ''' Read parameters from the supplied binary reader
    ''' </summary>
    ''' <param name="reader">message-reading BinaryReader</param>
    ''' <param name="len"># parameter bytes to read</param>
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal len As UInteger)
        ' len is not consulted because the body is exactly one UInteger, read in the same
        ' order WriteBody writes it.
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
