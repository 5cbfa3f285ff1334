' Defines the reply message for the block permalock operation. It carries a result code, a handle
' and a list of 16-bit data words. Decode, encode and length calculation all treat these fields in
' the same order, with the variable-length list last.
Imports System.Xml

''' <summary>
''' Force access to a block of memory bank permanent locks.
''' </summary>
Friend NotInheritable Class BlockPermalockOpSpecResult
    Inherits CommandMessage

    Protected Friend Const OpName As String = "MotoC1G2BlockPermalockOpSpecResult"
    Protected Friend Const TypeId As UInteger = 454

#Region "Properties"

    Public Result As ResultCode
    Public Handle As UInt16
    Public Data As List(Of UInt16)

#End Region

#Region "Constructors/Destructors"

    Public Sub New()
        MyBase.New()
        ' Keeps Data non-null for a new reply so ContentLength and EncodeBody work before any
        ' words are added.
        Data = New List(Of UInt16)
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

#End Region

#Region "Public Methods"

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(34859)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId() As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(17200))
        End Get
    End Property

    Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal bodyLength As UInt16)

        ' The result code travels as a single byte and is cast to ResultCode; EncodeBody casts it
        ' back to Byte, so its values must fit in one byte.
        Result = CType(reader.ReadByte, ResultCode)
        Handle = reader.ReadUInt16
        ' Read last because its length varies.
        Data = reader.ReadUInt16List

    End Sub

    Protected Overrides Sub EncodeBody(ByVal reply As PacketWriter)

        reply.Write(CType(Result, Byte))
        reply.Write(Handle)
        reply.Write(Data)

    End Sub

    Public Overrides ReadOnly Property ContentLength() As UInt16
        Get
            ' Fixed part from embedded data plus the serialized size of Data.
            Return CUShort(EmbeddedData.ReadInt32(17204) + SerializationHelper.GetSerializedLength(Data))
        End Get
    End Property

    Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As XmlWriter)

        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21945), Result)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(14328), Handle)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20528), Data, Nothing)

    End Sub

#End Region

End Class
