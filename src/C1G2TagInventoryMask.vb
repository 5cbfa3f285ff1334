' Describes a mask over a C1G2MemoryBank, made of three parts in order: a flags byte carrying
' MemoryBank and Reserved as bit fields, a 16-bit Pointer, and a Segment holding the mask bytes.
' WriteValue emits these parts in that order and ReadValue consumes them in the same order, so the
' two methods must change together. ValueLength adds a fixed part to the Segment's serialized
' size, so it grows and shrinks with Mask.
Imports System.Xml

Friend NotInheritable Class C1G2TagInventoryMask
    Inherits WideElement

#Region " Constructors "
    Public Sub New()
    End Sub

    Public Sub New(ByVal bank As C1G2MemoryBank, _
                   ByVal maskPointer As UShort, _
                   ByVal maskLength As UShort, _
                   ByVal maskData As Byte())
        MyClass.New()
        Me.MemoryBank = bank
        Me.Pointer = maskPointer
        ' Wraps the separate length and data into one Segment; the next constructor accepts a
        ' ready-made Segment instead.
        Me.Mask = New Segment(maskLength, maskData)
    End Sub

    Public Sub New(ByVal bank As C1G2MemoryBank, _
                   ByVal maskPointer As UShort, _
                   ByVal maskSegment As Segment)
        MyClass.New()
        Me.MemoryBank = bank
        Me.Pointer = maskPointer
        Me.Mask = maskSegment
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub
#End Region

#Region " Overridden members "
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14743)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7956))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7960) + SerializationHelper.GetSerializedLength(Mask))
        End Get
    End Property

    ''' <summary>
    ''' The length argument is not used; how much of the mask block is consumed is left to
    ''' ReadDataBlock.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        Dim flags As Byte = reader.ReadByte()

        ' Shifting right and then masking isolates one field of the flags byte. WriteValue
        ' reverses this by masking and then shifting left, and each field uses its own shift and
        ' mask pair.
        MemoryBank = CType(CByte((flags >> EmbeddedData.ReadInt32(7964)) And _
                                                    EmbeddedData.ReadInt32(7968)), C1G2MemoryBank)
        Reserved = CByte((flags >> EmbeddedData.ReadInt32(7972)) And _
                                            EmbeddedData.ReadInt32(7976))
        Pointer = reader.ReadUInt16()
        Mask = reader.ReadDataBlock()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        Dim flags As Byte = CByte(EmbeddedData.ReadInt32(7980))
        flags = flags Or CByte((CByte(MemoryBank) And EmbeddedData.ReadInt32(7984)) << EmbeddedData.ReadInt32(7988))
        flags = flags Or CByte((Reserved And EmbeddedData.ReadInt32(7992)) << EmbeddedData.ReadInt32(7996))

        writer.Write(flags)
        writer.Write(Pointer)
        writer.Write(Mask)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As XmlWriter)
        ' MemoryBank is written as its numeric byte rather than as an enum name, unlike the Target
        ' and Action fields of the filter action classes.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21475), CObj(CByte(MemoryBank)))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21480), CObj(Pointer))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21495), Mask)
    End Sub
#End Region

#Region " Fields "
    Protected Friend Const ParameterName As String = "C1G2TagInventoryMask"
    Protected Friend Const TypeId As UShort = 332

    Public MemoryBank As C1G2MemoryBank
    Public Reserved As Byte
    Public Pointer As UShort
    Public Mask As Segment
#End Region

End Class
