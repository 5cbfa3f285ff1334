''' <summary>
'''  DELETE_ACCESSSPEC 
'''  [Message Type=41]
''' </summary>
Friend NotInheritable Class DeleteAccessSpecMessage
    Inherits ProtocolMessage
    ''' <summary>
    ''' Request carrying only an AccessSpec ID. The body is that single UInteger, so reading,
    ''' writing and XML output must change together.
    ''' </summary>
    Protected Friend Const TypeName As String = "DELETE_ACCESSSPEC"
    Protected Friend Const TypeNumber As UShort = 41
    ''' <summary>
    '''  AccessSpec ID 
    ''' </summary>
    Public AccessSpecId As UInteger
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal length As UInteger)
        ' AccessSpecId keeps its default of 0 until it is assigned or read.
        MyBase.New(length)
    End Sub
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="accessSpecId">ID of AccessSpec to delete</param>
    Public Sub New(ByVal length As UInteger, ByVal accessSpecId As UInteger)
        MyBase.New(length)
        Me.AccessSpecId = accessSpecId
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
            Return StringResources.ReadString(9254)
        End Get
    End Property
    ''' <summary>
    ''' Message type
    ''' </summary>
    Public Overrides ReadOnly Property ProtocolCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(5532))
        End Get
    End Property
    ''' <summary>
    ''' Length of the message's parameters
    ''' </summary>
    Public Overrides ReadOnly Property PayloadSize() As UInteger
        Get
            ' The size comes from embedded data, not from AccessSpecId. The body is one
            ' fixed-width UInteger whatever the ID is.
            Return CUInt(EmbeddedData.ReadInt32(5536))
        End Get
    End Property
    ''' <summary>
    ''' Read parameters from the supplied binary reader
    ''' </summary>
    ''' <param name="reader">message-reading BinaryReader</param>
    ''' <param name="len"># parameter bytes to read</param>
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal len As UInteger)
        ' len is not consulted because exactly one UInteger is read, in the order WriteBody
        ' writes it.
        AccessSpecId = reader.ReadUInt32()
    End Sub
    ''' <summary>
    ''' Write parameters to the supplied binary writer
    ''' </summary>
    ''' <param name="writer">message-writing BinaryWriter</param>
    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
        writer.Write(AccessSpecId)
    End Sub
    ''' <summary>
    ''' Write XML representation of the message
    ''' </summary>
    ''' <param name="xw">XmlWriter to send XML to</param>
    Protected Overrides Sub WriteXmlBody(ByVal xw As System.Xml.XmlWriter)
        ' CObj passes the ID as Object, so the non-generic WriteElement overload receives it.
        SerializationHelper.WriteElement(xw, StringResources.ReadString(11135), CObj(AccessSpecId))
    End Sub
End Class
