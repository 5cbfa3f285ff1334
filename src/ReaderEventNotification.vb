''' <summary>
''' Wraps a single ReaderEventNotificationData as the body of a message. EventData is the one piece
''' of state: ReadBody creates it from the stream, PayloadSize measures it, and WriteBody and
''' WriteXmlBody emit it. A message built from an id starts with EventData unset, so it must be
''' assigned before the message is sized or written.
''' </summary>
Friend NotInheritable Class ReaderEventNotification
    Inherits ProtocolMessage

#Region "Properties and Fields"

    Protected Friend Const MessageName As String = "READER_EVENT_NOTIFICATION"
    Protected Friend Const MessageType As UShort = 63US

    Public EventData As ReaderEventNotificationData

#End Region

#Region "Constructors"

    ''' <summary>
    ''' EventData stays Nothing after this constructor; only the reader constructor fills it,
    ''' through ReadBody.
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
            Return StringResources.ReadString(10004)
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(5704))
        End Get
    End Property

    Public Overrides ReadOnly Property PayloadSize() As UInteger
        Get
            Return SerializationHelper.GetSerializedLength(EventData)
        End Get
    End Property

#End Region

#Region "Subroutines"

    Protected Overrides Sub ReadBody(ByVal msg As BigEndianReader, ByVal len As UInteger)
        ' The data object parses itself from the reader's position, and the body length len is not
        ' passed on to it.
        EventData = New ReaderEventNotificationData(msg)
    End Sub

    Protected Overrides Sub WriteBody(ByVal msg As PacketWriter)
        msg.Write(EventData)
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal w As Xml.XmlWriter)
        SerializationHelper.WriteElement(Of ReaderEventNotificationData)(w, StringResources.ReadString(11404), EventData)
    End Sub

#End Region

End Class
