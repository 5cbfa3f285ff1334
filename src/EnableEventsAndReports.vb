''' <summary>
''' Defines a message that has no body of its own, so only its identity separates it from other
''' messages. Name, ProtocolCode and a fixed PayloadSize are looked up from StringResources and
''' EmbeddedData on each access. When the message is built from a reader, the work goes through the
''' inherited ReadFrom, and the three empty body overrides add nothing to reading, writing or XML
''' output.
''' </summary>
Friend NotInheritable Class EnableEventsAndReports
    Inherits ProtocolMessage

#Region "Properties and Fields"

    Protected Friend Const MessageName As String = "ENABLE_EVENTS_AND_REPORTS"
    Protected Friend Const MessageType As UShort = 64US

#End Region

#Region "Constructors"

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
            Return StringResources.ReadString(10101)
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(5724))
        End Get
    End Property

    Public Overrides ReadOnly Property PayloadSize() As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(5728))
        End Get
    End Property

#End Region

#Region "Subroutines"

    Protected Overrides Sub ReadBody(ByVal msg As BigEndianReader, ByVal len As UInteger)
    End Sub

    Protected Overrides Sub WriteBody(ByVal msg As PacketWriter)
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal w As Xml.XmlWriter)
    End Sub

#End Region

End Class
