''' <summary>
''' Serializes a target-tag parameter as one packed byte carrying Target, the Match bit and Flags,
''' followed by a 16-bit Pointer and the TagMask and TagData segments read with ReadDataBlock.
''' Callers can pass ready Segment objects or bit counts with byte arrays, which are wrapped in new
''' Segments. The parameterless constructor leaves both segments unset. ValueLength is a fixed
''' EmbeddedData-loaded size plus each segment's serialized length. Target and Flags are shifted and
''' masked with EmbeddedData constants, while Match uses IsBitSet and SetBit at an EmbeddedData bit
''' index. The XML form writes Target as its byte value.
''' </summary>
Friend NotInheritable Class TargetTag
    Inherits WideElement

    Protected Friend Const ParameterName As String = "C1G2TargetTag"
    Protected Friend Const TypeNumber As UInt16 = 339

    Public Target As C1G2MemoryBank
    Public Match As Boolean
    Public Flags As Byte
    Public Pointer As UInt16
    Public TagMask As Segment
    Public TagData As Segment

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New( _
        ByVal Target As C1G2MemoryBank, _
        ByVal Match As Boolean, _
        ByVal Pointer As UInt16, _
        ByVal maskBitCount As UInt16, _
        ByVal TagMask As Byte(), _
        ByVal dataBitCount As UInt16, _
        ByVal TagData As Byte() _
    )
        Me.New()
        Me.Target = Target
        Me.Match = Match
        Me.Pointer = Pointer
        Me.TagMask = New Segment(maskBitCount, TagMask)
        Me.TagData = New Segment(dataBitCount, TagData)
    End Sub

    Public Sub New( _
        ByVal Target As C1G2MemoryBank, _
        ByVal Match As Boolean, _
        ByVal Pointer As UInt16, _
        ByVal TagMask As Segment, _
        ByVal TagData As Segment _
    )
        Me.New()
        Me.Target = Target
        Me.Match = Match
        Me.Pointer = Pointer
        Me.TagMask = TagMask
        Me.TagData = TagData
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        MyBase.New()
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15124)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(8116))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return EmbeddedData.ReadInt32(8120) + _
                SerializationHelper.GetSerializedLength(Me.TagMask) + _
                SerializationHelper.GetSerializedLength(Me.TagData)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UInt16)

        Dim packed As Byte = reader.ReadByte()

        Me.Target = CType(CByte(packed >> EmbeddedData.ReadInt32(8124)) And EmbeddedData.ReadInt32(8128), C1G2MemoryBank)
        Me.Match = SerializationHelper.IsBitSet(packed, EmbeddedData.ReadInt32(8132))
        Me.Flags = CByte(packed >> EmbeddedData.ReadInt32(8136)) And EmbeddedData.ReadInt32(8140)
        Me.Pointer = reader.ReadUInt16()
        Me.TagMask = reader.ReadDataBlock()
        Me.TagData = reader.ReadDataBlock()

    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)

        Dim packed As Byte = EmbeddedData.ReadInt32(8144)

        packed = CByte(packed Or ((CType(Me.Target, Byte) And EmbeddedData.ReadInt32(8148)) << EmbeddedData.ReadInt32(8152)))

        SerializationHelper.SetBit(packed, EmbeddedData.ReadInt32(8156), Me.Match)

        packed = CByte(packed Or ((Me.Flags And EmbeddedData.ReadInt32(8160)) << EmbeddedData.ReadInt32(8164)))

        writer.Write(packed)
        writer.Write(Me.Pointer)
        writer.Write(Me.TagMask)
        writer.Write(Me.TagData)

    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21475), CObj(CType(Me.Target, Byte)))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21673), Me.Match)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21480), CObj(Me.Pointer))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21495), Me.TagMask)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21684), Me.TagData)
    End Sub

End Class ' TargetTag
