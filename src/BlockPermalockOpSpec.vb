' Defines the command message for a block permalock operation. The fields are filled by a
' constructor or decoded from a big-endian reader. EncodeBody and DecodeBody handle the same
' fields in the same order. Both pack Bank, IsLocked and Action into one shared byte with matching
' shifts and masks. ContentLength adds a fixed part to the serialized size of BlockMask, and
' WriteXmlBody emits the fields as named elements.
Imports System.Xml

''' <summary>
''' Force access to a block of memory bank permanent locks.
''' </summary>
Friend NotInheritable Class BlockPermalockOpSpec
    Inherits CommandMessage
    Protected Friend Const OpName As String = "MotoC1G2BlockPermalock"
    Protected Friend Const TypeId As UInteger = 453

#Region "Properties"

    Public BlockPointer As UInt16
    Public AccessPassword As UInteger
    Public Bank As C1G2MemoryBank
    Public IsLocked As Boolean
    Public Action As Byte
    Public StartOffset As UInt16
    Public EndOffset As UInt16
    ''' <summary>
    ''' Variable-length list of 16-bit words, so the serialized size of this message grows with its
    ''' count.
    ''' </summary>
    Public BlockMask As List(Of UInt16)

#End Region

#Region "Constructors/Destructors"

    Public Sub New()
        ' Gives a freshly created message a non-null mask, so ContentLength and EncodeBody can
        ' measure and write it before anything is added.
        BlockMask = New List(Of UInt16)
    End Sub

    ''' <summary>
    ''' Action is not a parameter here, so it keeps the Byte default of zero unless it is assigned
    ''' afterwards.
    ''' </summary>
    Public Sub New(ByVal BlockPointer As UInt16, ByVal AccessPassword As UInteger, ByVal Bank As C1G2MemoryBank, ByVal IsLocked As Boolean, ByVal StartOffset As UInt16, ByVal EndOffset As UInt16, ByVal BlockMask As List(Of UInt16))
        Me.BlockPointer = BlockPointer
        Me.AccessPassword = AccessPassword
        Me.Bank = Bank
        Me.IsLocked = IsLocked
        Me.StartOffset = StartOffset
        Me.EndOffset = EndOffset
        Me.BlockMask = BlockMask
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

#End Region

#Region "Public Methods"

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(34814)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId() As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(17148))
        End Get
    End Property

    Public Overrides ReadOnly Property ContentLength() As UInt16
        Get
            ' Fixed part read from embedded data, plus the list's own serialized length; it has to
            ' stay in step with what EncodeBody writes.
            Return CUShort(EmbeddedData.ReadInt32(17152) + SerializationHelper.GetSerializedLength(BlockMask))
        End Get
    End Property

    Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal bodyLength As UInt16)
        BlockPointer = reader.ReadUInt16
        AccessPassword = reader.ReadUInt32
        ' One byte carries three fields, each taken out by shifting right and masking: the memory
        ' bank, the lock flag as a single bit, and the action.
        Dim store As Byte = reader.ReadByte
        Bank = CType(CByte((store >> EmbeddedData.ReadInt32(17156)) And EmbeddedData.ReadInt32(17160)), C1G2MemoryBank)
        IsLocked = SerializationHelper.IsBitSet(store, EmbeddedData.ReadInt32(17164))
        Action = CByte((store >> EmbeddedData.ReadInt32(17168)) And EmbeddedData.ReadInt32(17172))
        StartOffset = reader.ReadUInt16
        EndOffset = reader.ReadUInt16
        ' The variable-length mask comes last, after all fixed-size fields.
        BlockMask = reader.ReadUInt16List
    End Sub

    Protected Overrides Sub EncodeBody(ByVal reply As PacketWriter)
        reply.Write(BlockPointer)
        reply.Write(AccessPassword)
        ' Starts from an embedded base value, then ORs in bank, lock bit and action with the same
        ' masks and shifts DecodeBody reads them with; change both sides together or fields land
        ' in the wrong bits.
        Dim store As Byte = CByte(EmbeddedData.ReadInt32(17176))
        store = store Or CByte((CByte(Bank) And EmbeddedData.ReadInt32(17180)) << EmbeddedData.ReadInt32(17184))
        SerializationHelper.SetBit(store, EmbeddedData.ReadInt32(17188), IsLocked)
        store = store Or CByte((Action And EmbeddedData.ReadInt32(17192)) << EmbeddedData.ReadInt32(17196))
        reply.Write(store)
        reply.Write(StartOffset)
        reply.Write(EndOffset)
        ' Written last, matching the decode order.
        reply.Write(BlockMask)
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(14328), BlockPointer)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21699), AccessPassword)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(37307), Bank)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(37328), IsLocked)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(37345), StartOffset)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(37370), EndOffset)
        ' Action has no XML element; only the binary form carries it.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(37399), BlockMask, Nothing)
    End Sub

#End Region

End Class
