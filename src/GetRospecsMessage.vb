''' <summary>
'''  GET_ROSPECS 
'''  [Message Type=26]
''' </summary>
Friend NotInheritable Class GetRospecsMessage
    Inherits ProtocolMessage
    ''' <summary>
    ''' Request with no parameters. The body is empty, so the three body overrides below do
    ''' nothing.
    ''' </summary>
    Protected Friend Const TypeName As String = "GET_ROSPECS"
    Protected Friend Const TypeNumber As UShort = 26
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal length As UInteger)
        ' This class has no fields, so the length is the only state given to the base.
        MyBase.New(length)
    End Sub
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="reader">message-reading BinaryReader</param>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        ' The base is built without a length here, and this class has no fields for the reader
        ' to fill.
        ReadFrom(reader)
    End Sub
    ''' <summary>
    ''' A readable name for this message
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(9114)
        End Get
    End Property
    ''' <summary>
    ''' Message type
    ''' </summary>
    Public Overrides ReadOnly Property ProtocolCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(5512))
        End Get
    End Property
    ''' <summary>
    ''' Length of the message's parameters
    ''' </summary>
    Public Overrides ReadOnly Property PayloadSize() As UInteger
        Get
            ' The size comes from embedded data rather than from any field, since the message
            ' has none.
            Return CUInt(EmbeddedData.ReadInt32(5516))
        End Get
    End Property
    ''' <summary>
    ''' Read parameters from the supplied binary reader
    ''' </summary>
    ''' <param name="reader">message-reading BinaryReader</param>
    ''' <param name="len"># parameter bytes to read</param>
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal len As UInteger)
    End Sub
    ''' <summary>
    ''' Write parameters to the supplied binary writer
    ''' </summary>
    ''' <param name="writer">message-writing BinaryWriter</param>
    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
    End Sub
    ''' <summary>
    ''' Write XML representation of the message
    ''' </summary>
    ''' <param name="xw">XmlWriter to send XML to</param>
    Protected Overrides Sub WriteXmlBody(ByVal xw As System.Xml.XmlWriter)
    End Sub
End Class
