' Represents a message whose whole body is a single RoSpec and moves it between a BigEndianReader,
' a PacketWriter and an XmlWriter. PayloadSize measures the RoSpec's serialized length on every
' call, so it follows whatever Rospec holds at that moment. ReadBody, WriteBody and WriteXmlBody
' each handle only that one field.
Imports System.Xml

Friend NotInheritable Class AddRospec
    Inherits ProtocolMessage

    Protected Friend Const MessageName As String = "ADD_ROSPEC"
    Protected Friend Const MessageType As UInt16 = 20

    Public Rospec As RoSpec

    Sub New(length As UInt32)
        MyBase.New(length)
    End Sub

    Sub New(length As UInt32, rospec As RoSpec)
        MyBase.New(length)
        Me.Rospec = rospec
    End Sub

    Protected Friend Sub New(reader As BigEndianReader)
        ' Decoding constructor: instead of taking a length, it chains to the base parameterless
        ' constructor and then fills the message through ReadFrom.
        ReadFrom(reader)
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return StringResources.ReadString(8702)
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolCode As UInt16
        Get
            ' Masking keeps only the low 16 bits of the embedded 32-bit value, so CUShort never
            ' overflows.
            Return CUShort(EmbeddedData.ReadInt32(5444) And &HFFFF)
        End Get
    End Property

    Public Overrides ReadOnly Property PayloadSize As UInt32
        Get
            Return SerializationHelper.GetSerializedLength(Rospec)
        End Get
    End Property

    Protected Overrides Sub ReadBody(reader As BigEndianReader, bodyLength As UInt32)
        Rospec = New RoSpec(reader)
    End Sub

    Protected Overrides Sub WriteBody(writer As PacketWriter)
        writer.Write(Rospec)
    End Sub

    Protected Overrides Sub WriteXmlBody(writer As XmlWriter)
        SerializationHelper.WriteElement(Of RoSpec)(writer, StringResources.ReadString(11084), Rospec)
    End Sub

End Class
