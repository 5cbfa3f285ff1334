' Represents the reply to a configuration change, whose body is a single LlrpStatus. The status is
' parsed directly from the reader, written as a ProtocolElement and emitted in XML as LLRPStatus.
' PayloadSize measures the same element, so the reported size depends only on Status.
Imports System.Xml

Friend NotInheritable Class SetReaderConfigResponse
    Inherits ProtocolMessage

    Protected Friend Const MessageName As String = "SET_READER_CONFIG_RESPONSE"
    Protected Friend Const TypeCode As UInt16 = 13

#Region "Parameters"
    '  Fields
    Public Status As LlrpStatus

    '  Constructors
    Public Sub New(ByVal messageId As UInt32)
        MyBase.New(messageId)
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
            Return CUShort(EmbeddedData.ReadInt32(5648))
        End Get
    End Property

    Public Overrides ReadOnly Property PayloadSize() As UInt32
        Get
            Return SerializationHelper.GetSerializedLength(DirectCast(Status, ProtocolElement))
        End Get
    End Property

    '  Implementation
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal bodyLength As UInt32)
        ' Status is the only body content, so nothing else is read after it.
        Status = New LlrpStatus(reader)
    End Sub

    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
        writer.Write(DirectCast(Status, ProtocolElement))
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal xmlOut As XmlWriter)
        SerializationHelper.WriteElement(Of LlrpStatus)(xmlOut, "LLRPStatus", Status)
    End Sub

End Class
