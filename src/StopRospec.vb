' Carries one UInt32 identifier as its entire body and converts it between binary and XML. Because
' the body is always that single field, PayloadSize is read from an embedded value instead of
' being measured from RospecId on each call.
Imports System.Xml

Friend NotInheritable Class StopRospec
    Inherits ProtocolMessage

    Protected Friend Const MessageName As String = "STOP_ROSPEC"
    Protected Friend Const MessageType As UInt16 = 23

    Public RospecId As UInt32

    Sub New(length As UInt32)
        MyBase.New(length)
    End Sub

    Sub New(length As UInt32, rospecId As UInt32)
        MyBase.New(length)
        Me.RospecId = rospecId
    End Sub

    Protected Friend Sub New(reader As BigEndianReader)
        ReadFrom(reader)
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return StringResources.ReadString(8902)
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolCode As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(5476) And &HFFFF)
        End Get
    End Property

    Public Overrides ReadOnly Property PayloadSize As UInt32
        Get
            ' The value is widened to Long and masked with &HFFFFFFFFL, so a negative Int32
            ' becomes its unsigned value and CUInt cannot overflow; for example, -1 becomes
            ' 4294967295.
            Return CUInt(EmbeddedData.ReadInt32(5480) And &HFFFFFFFFL)
        End Get
    End Property

    Protected Overrides Sub ReadBody(reader As BigEndianReader, bodyLength As UInt32)
        ' Reads a fixed four bytes and ignores bodyLength, the same single field that WriteBody
        ' writes.
        RospecId = reader.ReadUInt32()
    End Sub

    Protected Overrides Sub WriteBody(writer As PacketWriter)
        writer.Write(RospecId)
    End Sub

    Protected Overrides Sub WriteXmlBody(writer As XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(11097), CObj(RospecId))
    End Sub

End Class
