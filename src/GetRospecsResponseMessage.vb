''' <summary>
'''  GET_ROSPECS_RESPONSE 
'''  [Message Type=36]
''' </summary>
Friend NotInheritable Class GetRospecsResponseMessage
    Inherits ProtocolMessage
    ''' <summary>
    ''' Reply holding a required LlrpStatus followed by a list of elements. The status comes
    ''' first in the body and the list fills the rest.
    ''' </summary>
    Protected Friend Const TypeName As String = "GET_ROSPECS_RESPONSE"
    Protected Friend Const TypeNumber As UShort = 36
    ''' <summary>
    '''  LLRPStatus 
    '''  [required parameter]
    ''' </summary>
    Public Status As LlrpStatus
    ''' <summary>
    '''  ROSpec 
    ''' </summary>
    Public Parameters As System.Collections.Generic.List(Of ProtocolElement)
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal length As UInteger)
        MyBase.New(length)
        ' Only this constructor creates the list. On the reading path, Parameters is assigned
        ' in ReadBody instead.
        Me.Parameters = New System.Collections.Generic.List(Of ProtocolElement)()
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
            Return StringResources.ReadString(9137)
        End Get
    End Property
    ''' <summary>
    ''' Message type
    ''' </summary>
    Public Overrides ReadOnly Property ProtocolCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(5520))
        End Get
    End Property
    ''' <summary>
    ''' Length of the message's parameters
    ''' </summary>
    Public Overrides ReadOnly Property PayloadSize() As UInteger
        Get
            ' The total is the status length plus the length of every element in Parameters,
            ' matching what WriteBody emits.
            Return CUInt(SerializationHelper.GetSerializedLength(Status) + SerializationHelper.GetSerializedLength(Parameters))
        End Get
    End Property
    ''' <summary>
    ''' Read parameters from the supplied binary reader
    ''' </summary>
    ''' <param name="reader">message-reading BinaryReader</param>
    ''' <param name="len"># parameter bytes to read</param>
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal len As UInteger)
        ' The position is taken before the status so the list's share can be measured from
        ' what the status actually consumed.
        Dim startPosition As Long = reader.Position

        Status = New LlrpStatus(reader)

        ' For example, a len of 40 and a status that consumed 8 bytes leave 32 bytes for the
        ' list.
        Dim remaining As UInteger = (len - CUInt((reader.Position - startPosition)))
        ' ReadList is bounded by this byte count, so the status must be read before it.
        Parameters = CollectionReader.ReadElements(reader, _
         remaining)
    End Sub
    ''' <summary>
    ''' Write parameters to the supplied binary writer
    ''' </summary>
    ''' <param name="writer">message-writing BinaryWriter</param>
    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
        ' The write order must mirror ReadBody: the status first, then the list.
        writer.Write(Status)
        writer.Write(Parameters)
    End Sub
    ''' <summary>
    ''' Write XML representation of the message
    ''' </summary>
    ''' <param name="xw">XmlWriter to send XML to</param>
    Protected Overrides Sub WriteXmlBody(ByVal xw As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(Of LlrpStatus)(xw, StringResources.ReadString(11009), Status)
        ' The list goes after the status in XML as well, under one element name from the
        ' string resources.
        SerializationHelper.WriteElement(Of ProtocolElement)(xw, StringResources.ReadString(11057), Parameters)
    End Sub
End Class
