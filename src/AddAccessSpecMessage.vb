''' <summary>
'''  ADD_ACCESSSPEC 
'''  [Message Type=40]
''' </summary>
Friend NotInheritable Class AddAccessSpecMessage
    Inherits ProtocolMessage
    ''' <summary>
    ''' Request carrying one required AccessSpec. The AccessSpec reads, writes and sizes itself,
    ''' so this class only forwards to it.
    ''' </summary>
    Protected Friend Const TypeName As String = "ADD_ACCESSSPEC"
    Protected Friend Const TypeNumber As UShort = 40
    ''' <summary>
    '''  AccessSpec 
    '''  [required parameter]
    ''' </summary>
    Public AccessSpec As AccessSpec
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal length As UInteger)
        ' AccessSpec is not set here. Assign it before PayloadSize or WriteBody is used, since
        ' it is a required parameter.
        MyBase.New(length)
    End Sub
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="accessSpec">AccessSpec to add</param>
    Public Sub New(ByVal length As UInteger, ByVal accessSpec As AccessSpec)
        MyBase.New(length)
        Me.AccessSpec = accessSpec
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
            Return StringResources.ReadString(9178)
        End Get
    End Property
    ''' <summary>
    ''' Message type
    ''' </summary>
    Public Overrides ReadOnly Property ProtocolCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(5524))
        End Get
    End Property
    ''' <summary>
    ''' Length of the message's parameters
    ''' </summary>
    Public Overrides ReadOnly Property PayloadSize() As UInteger
        Get
            ' Size follows the AccessSpec itself, so it changes whenever its contents change.
            Return SerializationHelper.GetSerializedLength(AccessSpec)
        End Get
    End Property
    ''' <summary>
    ''' Read parameters from the supplied binary reader
    ''' </summary>
    ''' <param name="reader">message-reading BinaryReader</param>
    ''' <param name="len"># parameter bytes to read</param>
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal len As UInteger)
        ' len is not used; the AccessSpec constructor consumes its own bytes from the reader.
        AccessSpec = New AccessSpec(reader)
    End Sub
    ''' <summary>
    ''' Write parameters to the supplied binary writer
    ''' </summary>
    ''' <param name="writer">message-writing BinaryWriter</param>
    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
        ' The write must match the read: one AccessSpec and nothing after it.
        writer.Write(AccessSpec)
    End Sub
    ''' <summary>
    ''' Write XML representation of the message
    ''' </summary>
    ''' <param name="xw">XmlWriter to send XML to</param>
    Protected Overrides Sub WriteXmlBody(ByVal xw As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(Of AccessSpec)(xw, StringResources.ReadString(11114), AccessSpec)
    End Sub
End Class
