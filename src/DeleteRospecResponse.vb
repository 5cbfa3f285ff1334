' Wraps a single LlrpStatus as its whole payload. Binary reading and writing and XML output all
' deal with that one field, and PayloadSize reports its serialized length at the moment it is
' asked.
Imports System.Xml

Friend NotInheritable Class DeleteRospecResponse
    Inherits ProtocolMessage

    Protected Friend Const MessageName As String = "DELETE_ROSPEC_RESPONSE"
    Protected Friend Const MessageType As UInt16 = 31

    Public Status As LlrpStatus

    Sub New(length As UInt32)
        MyBase.New(length)
    End Sub

    Protected Friend Sub New(reader As BigEndianReader)
        ReadFrom(reader)
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return StringResources.ReadString(8789)
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolCode As UInt16
        Get
            ' The And &HFFFF mask leaves only the low 16 bits of the embedded value, which keeps
            ' CUShort in range.
            Return CUShort(EmbeddedData.ReadInt32(5460) And &HFFFF)
        End Get
    End Property

    Public Overrides ReadOnly Property PayloadSize As UInt32
        Get
            Return SerializationHelper.GetSerializedLength(Status)
        End Get
    End Property

    ''' <summary>
    ''' The LlrpStatus constructor consumes its own bytes from the reader, and bodyLength plays no
    ''' part.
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
