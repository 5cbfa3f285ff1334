' Holds a status followed by a variable list of protocol elements and converts both between binary
' and XML. Reading takes the status first, then gives the rest of the body, measured by how far
' the reader has advanced, to CollectionReader. Writing keeps the same order, and PayloadSize adds
' the serialized lengths of both parts.
Imports System.Xml

Friend NotInheritable Class GetReaderCapabilitiesResponse
    Inherits ProtocolMessage

    Protected Friend Const MessageName As String = "GET_READER_CAPABILITIES_RESPONSE"
    Protected Friend Const MessageType As UInt16 = 11

    Public Status As LlrpStatus
    Public Parameters As List(Of ProtocolElement)


    Sub New(length As UInt32)
        MyBase.New(length)
        ' Starts with an empty list so that a message built for sending can have elements added
        ' before it is written.
        Parameters = New List(Of ProtocolElement)
    End Sub

    Protected Friend Sub New(reader As BigEndianReader)
        ReadFrom(reader)
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return StringResources.ReadString(8637)
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolCode As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(5440) And &HFFFF)
        End Get
    End Property

    Public Overrides ReadOnly Property PayloadSize As UInt32
        Get
            Return CUInt(SerializationHelper.GetSerializedLength(Status) + SerializationHelper.GetSerializedLength(Parameters))
        End Get
    End Property

    Protected Overrides Sub ReadBody(reader As BigEndianReader, bodyLength As UInt32)
        ' The start position is recorded so that the bytes used by the status can be taken away
        ' from bodyLength. For example, a 40-byte body whose status uses 8 bytes leaves 32 bytes
        ' for Parameters.
        Dim startPosition As Long = reader.Position
        Status = New LlrpStatus(reader)
        Dim remaining As UInt32 = bodyLength - CUInt(reader.Position - startPosition)
        Parameters = CollectionReader.ReadElements(reader, CLng(remaining))
    End Sub

    Protected Overrides Sub WriteBody(writer As PacketWriter)
        writer.Write(Status)
        ' The status is written before the element list, which is the order in which ReadBody
        ' expects them.
        writer.Write(Parameters)
    End Sub

    Protected Overrides Sub WriteXmlBody(writer As XmlWriter)
        SerializationHelper.WriteElement(Of LlrpStatus)(writer, StringResources.ReadString(11009), Status)
        SerializationHelper.WriteElement(Of ProtocolElement)(writer, StringResources.ReadString(11057), Parameters)
    End Sub

End Class
