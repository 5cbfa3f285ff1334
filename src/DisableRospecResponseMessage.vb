''' <summary>
'''  DISABLE_ROSPEC_RESPONSE 
'''  [Message Type=35]
''' </summary>
Friend NotInheritable Class DisableRospecResponseMessage
    Inherits ProtocolMessage
    ''' <summary>
    ''' Reply whose whole body is one LlrpStatus. Size, read, write and XML all depend only on
    ''' Status.
    ''' </summary>
    Protected Friend Const TypeName As String = "DISABLE_ROSPEC_RESPONSE"
    Protected Friend Const TypeNumber As UShort = 35
    ''' <summary>
    '''  LLRPStatus 
    '''  [required parameter]
    ''' </summary>
    Public Status As LlrpStatus
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal length As UInteger)
        ' Status is not set here. Because it is a required parameter, assign it before
        ' PayloadSize or WriteBody is used.
        MyBase.New(length)
    End Sub
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="reader">message-reading BinaryReader</param>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        ReadFrom(reader)
    End Sub
    ''' <summary>
    ''' A readable name for this message
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(9067)
        End Get
    End Property
    ''' <summary>
    ''' Message type
    ''' </summary>
    Public Overrides ReadOnly Property ProtocolCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(5508))
        End Get
    End Property
    ''' <summary>
    ''' Length of the message's parameters
    ''' </summary>
    Public Overrides ReadOnly Property PayloadSize() As UInteger
        Get
            ' Size follows the serialized Status, so it changes with whatever the status
            ' holds.
            Return SerializationHelper.GetSerializedLength(Status)
        End Get
    End Property
    ''' <summary>
    ''' Read parameters from the supplied binary reader
    ''' </summary>
    ''' <param name="reader">message-reading BinaryReader</param>
    ''' <param name="len"># parameter bytes to read</param>
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal len As UInteger)
        ' len is not used; the LlrpStatus constructor decides how many bytes it consumes.
        Status = New LlrpStatus(reader)
    End Sub
    ''' <summary>
    ''' Write parameters to the supplied binary writer
    ''' </summary>
    ''' <param name="writer">message-writing BinaryWriter</param>
    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
        writer.Write(Status)
    End Sub
    ''' <summary>
    ''' Write XML representation of the message
    ''' </summary>
    ''' <param name="xw">XmlWriter to send XML to</param>
    Protected Overrides Sub WriteXmlBody(ByVal xw As System.Xml.XmlWriter)
        ' The status is written as a single element named from the string resources.
        SerializationHelper.WriteElement(Of LlrpStatus)(xw, StringResources.ReadString(11009), Status)
    End Sub
End Class
