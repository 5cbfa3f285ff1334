' Carries a single LlrpStatus as its entire body and reads it, writes it and renders it as XML in
' that one-field form. PayloadSize is recomputed from Status each time it is read, so assigning a
' different Status changes the reported size.
Imports System.Xml

Friend NotInheritable Class AddRospecResponse
    Inherits ProtocolMessage

    Protected Friend Const MessageName As String = "ADD_ROSPEC_RESPONSE"
    Protected Friend Const MessageType As UInt16 = 30

    Public Status As LlrpStatus

    Sub New(length As UInt32)
        MyBase.New(length)
    End Sub

    Protected Friend Sub New(reader As BigEndianReader)
        ReadFrom(reader)
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return StringResources.ReadString(8723)
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolCode As UInt16
        Get
            ' The low 16 bits of the embedded 32-bit value are kept, so the narrowing conversion
            ' cannot overflow.
            Return CUShort(EmbeddedData.ReadInt32(5448) And &HFFFF)
        End Get
    End Property

    Public Overrides ReadOnly Property PayloadSize As UInt32
        Get
            Return SerializationHelper.GetSerializedLength(Status)
        End Get
    End Property

    ''' <summary>
    ''' bodyLength is ignored here, and the LlrpStatus constructor decides how many bytes to
    ''' consume.
    ''' </summary>
    Protected Overrides Sub ReadBody(reader As BigEndianReader, bodyLength As UInt32)
        Status = New LlrpStatus(reader)
    End Sub

    Protected Overrides Sub WriteBody(writer As PacketWriter)
        writer.Write(Status)
    End Sub

    Protected Overrides Sub WriteXmlBody(writer As XmlWriter)
        SerializationHelper.WriteElement(Of LlrpStatus)(writer, StringResources.ReadString(11009), Status)
    End Sub

End Class
