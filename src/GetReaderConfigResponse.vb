' Represents the reply to a configuration request: an LlrpStatus followed by a list of
' ProtocolElement parameters. Reading, binary writing, XML writing and sizing all handle the
' status first and the list second. PayloadSize is the sum of their measured lengths, so it
' follows the current contents of both.
Imports System.Xml

Friend NotInheritable Class GetReaderConfigResponse
    Inherits ProtocolMessage

    Protected Friend Const MessageName As String = "GET_READER_CONFIG_RESPONSE"
    Protected Friend Const TypeCode As UInt16 = 12

#Region "Parameters"
    '  Fields
    Public Status As LlrpStatus
    Public Parameters As List(Of ProtocolElement)

    '  Constructors
    Public Sub New(ByVal messageId As UInt32)
        MyBase.New(messageId)
        Parameters = New List(Of ProtocolElement)
    End Sub


    '  Parse constructor
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        MyBase.New()

        ReadFrom(reader)
    End Sub

#End Region

    '  Public properties
    Public Overrides ReadOnly Property Name() As String
        Get
            Return MessageName
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(5596))
        End Get
    End Property

    Public Overrides ReadOnly Property PayloadSize() As UInt32
        Get
            Return CUInt(SerializationHelper.GetSerializedLength(DirectCast(Status, ProtocolElement)) _
                    + SerializationHelper.GetSerializedLength(Of ProtocolElement)(Parameters))
        End Get
    End Property

    '  Implementation
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal bodyLength As UInt32)
        Dim start As Long = reader.Position
        Status = New LlrpStatus(reader)

        ' The parameters take up whatever bodyLength leaves after the status. For example, a
        ' 30-byte body whose status used 8 bytes leaves 22 bytes for ReadElements.
        Dim remaining As UInt32 = bodyLength - CUInt(reader.Position - start)
        Parameters = CollectionReader.ReadElements(reader, CLng(remaining))
    End Sub

    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
        writer.Write(DirectCast(Status, ProtocolElement))

        writer.Write(Of ProtocolElement)(Parameters)
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal xmlOut As XmlWriter)
        SerializationHelper.WriteElement(Of LlrpStatus)(xmlOut, "LLRPStatus", Status)

        SerializationHelper.WriteElement(Of ProtocolElement)(xmlOut, StringResources.ReadString(11057), Parameters)
    End Sub

End Class
