''' <summary>
''' Carries one LlrpStatus as the body of an error message. The Error field is the state that every
''' body member shares: ReadBody fills it from the stream, and PayloadSize, WriteBody and
''' WriteXmlBody all derive their output from it. The reported size therefore matches the bytes
''' written as long as Error is not replaced between sizing and writing.
''' </summary>
Friend NotInheritable Class ErrorMessage
    Inherits ProtocolMessage

#Region "Properties and Fields"

    Protected Friend Const MessageName As String = "ERROR_MESSAGE"
    Protected Friend Const MessageType As UShort = 100US

    Public [Error] As LlrpStatus

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Leaves Error unset, so assign it before the message is sized, written or serialized to XML.
    ''' </summary>
    Public Sub New(ByVal id As UInteger)
        MyBase.New(id)
    End Sub

    Protected Friend Sub New(ByVal msg As BigEndianReader)
        ReadFrom(msg)
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(10152)
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(5740))
        End Get
    End Property

    Public Overrides ReadOnly Property PayloadSize() As UInteger
        Get
            Return SerializationHelper.GetSerializedLength([Error])
        End Get
    End Property

#End Region

#Region "Subroutines"

    Protected Overrides Sub ReadBody(ByVal msg As BigEndianReader, ByVal len As UInteger)
        ' The status parses itself from the reader's current position, and len is not consulted to
        ' bound it.
        [Error] = New LlrpStatus(msg)
    End Sub

    Protected Overrides Sub WriteBody(ByVal msg As PacketWriter)
        msg.Write([Error])
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal w As Xml.XmlWriter)
        SerializationHelper.WriteElement(Of LlrpStatus)(w, StringResources.ReadString(11009), [Error])
    End Sub

#End Region

End Class
