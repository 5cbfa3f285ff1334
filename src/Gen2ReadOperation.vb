Imports System.Xml

''' @exclude
Friend NotInheritable Class Gen2ReadOperation
    Inherits ParameterRecordBase
    Protected Friend Const OperationName As String = "C1G2Read"
    Protected Friend Const TypeNumber As UShort = 341
    Public OperationSpecId As UShort
    Public AccessPassword As UInt32
    Public MemoryBank As C1G2MemoryBank
    ''' <summary>
    ''' Extra bits that share one byte with MemoryBank on the wire; only the bits allowed by their
    ''' mask survive a write.
    ''' </summary>
    Public Flags As Byte
    Public WordPointer As UShort
    Public WordCount As UShort
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Flags is not set here and stays zero unless it is assigned afterward.
    ''' </summary>
    Public Sub New(ByVal opSpecId As UShort, ByVal password As UInt32, ByVal bank As C1G2MemoryBank, ByVal pointer As UShort, ByVal count As UShort)
        Me.New()
        Me.OperationSpecId = opSpecId
        Me.AccessPassword = password
        Me.MemoryBank = bank
        Me.WordPointer = pointer
        Me.WordCount = count
    End Sub
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

#Region "Implementation of ParameterRecordBase"
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15151)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CType(EmbeddedData.ReadInt32(8168) And &HFFFF, UShort)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' The length is fixed because every field in this record has a fixed size.
            Return CType(EmbeddedData.ReadInt32(8172) And &HFFFF, UShort)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal elementLength As UShort)
        OperationSpecId = reader.ReadUInt16()
        AccessPassword = reader.ReadUInt32()
        ' One byte carries both MemoryBank and Flags; each field is recovered by shifting right by
        ' its own stored amount and then masking with its own stored mask.
        Dim bankAndFlags As Byte = reader.ReadByte()
        ' This shift and mask must equal the ones WriteValue uses for the bank, or a written
        ' record will not read back with the same bank.
        MemoryBank = CType(CByte((CInt(bankAndFlags) >> EmbeddedData.ReadInt32(8176)) And EmbeddedData.ReadInt32(8180)), C1G2MemoryBank)
        Flags = CByte((CInt(bankAndFlags) >> EmbeddedData.ReadInt32(8184)) And EmbeddedData.ReadInt32(8188))
        ' The pointer and the count follow the packed byte at two bytes each, so the value is
        ' 2+4+1+2+2 = 11 bytes in all.
        WordPointer = reader.ReadUInt16()
        WordCount = reader.ReadUInt16()
    End Sub
    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(OperationSpecId)
        writer.Write(AccessPassword)
        ' Starts from a stored base value kept to its low 8 bits and then ORs the fields in, so
        ' any bits set in the base appear in every byte written.
        Dim bankAndFlags As Byte = CByte(EmbeddedData.ReadInt32(8192) And &HFF)
        ' Each field is masked before it is shifted, so a value wider than its field cannot spill
        ' into the bits of the other field.
        bankAndFlags = bankAndFlags Or CByte((CByte(MemoryBank) And EmbeddedData.ReadInt32(8196)) << EmbeddedData.ReadInt32(8200))
        bankAndFlags = bankAndFlags Or CByte((Flags And EmbeddedData.ReadInt32(8204)) << EmbeddedData.ReadInt32(8208))
        writer.Write(bankAndFlags)
        writer.Write(WordPointer)
        writer.Write(WordCount)
    End Sub
    Protected Overrides Sub WriteXmlValue(ByVal output As XmlWriter)
        SerializationHelper.WriteElement(output, StringResources.ReadString(14328), CObj(OperationSpecId))
        SerializationHelper.WriteElement(output, StringResources.ReadString(21699), CObj(AccessPassword))
        ' The bank is written as its numeric byte; Flags has no XML element, so it appears only in
        ' the binary form.
        SerializationHelper.WriteElement(output, StringResources.ReadString(21475), CObj(CByte(MemoryBank)))
        SerializationHelper.WriteElement(output, StringResources.ReadString(21728), CObj(WordPointer))
        SerializationHelper.WriteElement(output, StringResources.ReadString(21751), CObj(WordCount))
    End Sub
#End Region
End Class
