Imports System.Xml

''' @exclude
Friend NotInheritable Class Gen2WriteOperation
    Inherits ParameterRecordBase
    Protected Friend Const OperationName As String = "C1G2Write"
    Protected Friend Const TypeNumber As UShort = 342
    Public OperationSpecId As UShort
    Public AccessPassword As UInt32
    Public MemoryBank As C1G2MemoryBank
    Public Flags As Byte
    Public WordPointer As UShort
    ''' <summary>
    ''' Data words to be written; their serialized size is part of ValueLength.
    ''' </summary>
    Public WriteData As List(Of UShort)
    Public Sub New()
        MyBase.New()
        ' An empty list means a parameterless record serializes with no data words and can be
        ' measured without a check for Nothing.
        WriteData = New List(Of UShort)
    End Sub
    Public Sub New(ByVal opSpecId As UShort, ByVal password As UInt32, ByVal bank As C1G2MemoryBank, ByVal pointer As UShort, ByVal data As List(Of UShort))
        Me.New()
        Me.OperationSpecId = opSpecId
        Me.AccessPassword = password
        Me.MemoryBank = bank
        Me.WordPointer = pointer
        ' The caller's list is stored by reference, so later changes to that list change this
        ' record's length and output.
        Me.WriteData = data
    End Sub
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        ' This path does not call Me.New, so WriteData is not created here; ReadValue assigns it
        ' from the stream.
        Deserialize(reader)
    End Sub

#Region "Implementation of ParameterRecordBase"
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15168)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CType(EmbeddedData.ReadInt32(8212) And &HFFFF, UShort)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' Adds a stored fixed part to the serialized size of WriteData, so the length grows
            ' with each data word.
            Return CType(EmbeddedData.ReadInt32(8216) + SerializationHelper.GetSerializedLength(WriteData), UShort)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal elementLength As UShort)
        OperationSpecId = reader.ReadUInt16()
        AccessPassword = reader.ReadUInt32()
        ' Bank and Flags come out of one packed byte, each by its own right shift and mask.
        Dim bankAndFlags As Byte = reader.ReadByte()
        ' This shift and mask must equal the ones WriteValue uses for the bank, or round trips
        ' will change the bank.
        MemoryBank = CType(CByte((CInt(bankAndFlags) >> EmbeddedData.ReadInt32(8220)) And EmbeddedData.ReadInt32(8224)), C1G2MemoryBank)
        Flags = CByte((CInt(bankAndFlags) >> EmbeddedData.ReadInt32(8228)) And EmbeddedData.ReadInt32(8232))
        WordPointer = reader.ReadUInt16()
        ' The reader's own list routine decides how many words to take; elementLength is not used
        ' to limit it.
        WriteData = reader.ReadUInt16List()
    End Sub
    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(OperationSpecId)
        writer.Write(AccessPassword)
        ' Starts from a stored base value kept to its low 8 bits; the two fields are ORed into it.
        Dim bankAndFlags As Byte = CByte(EmbeddedData.ReadInt32(8236) And &HFF)
        ' Masking comes before shifting, so an oversized bank value cannot set bits that belong to
        ' Flags.
        bankAndFlags = bankAndFlags Or CByte((CByte(MemoryBank) And EmbeddedData.ReadInt32(8240)) << EmbeddedData.ReadInt32(8244))
        bankAndFlags = bankAndFlags Or CByte((Flags And EmbeddedData.ReadInt32(8248)) << EmbeddedData.ReadInt32(8252))
        writer.Write(bankAndFlags)
        writer.Write(WordPointer)
        ' The data words go last, after the pointer, matching the order in ReadValue.
        writer.Write(WriteData)
    End Sub
    Protected Overrides Sub WriteXmlValue(ByVal output As XmlWriter)
        SerializationHelper.WriteElement(output, StringResources.ReadString(14328), CObj(OperationSpecId))
        SerializationHelper.WriteElement(output, StringResources.ReadString(21699), CObj(AccessPassword))
        SerializationHelper.WriteElement(output, StringResources.ReadString(21475), CObj(CByte(MemoryBank)))
        SerializationHelper.WriteElement(output, StringResources.ReadString(21728), CObj(WordPointer))
        ' The data list is passed together with a second string resource name, unlike the
        ' single-value fields; Flags has no XML element here either.
        SerializationHelper.WriteElement(output, StringResources.ReadString(21770), WriteData, StringResources.ReadString(2234))
    End Sub

#End Region
End Class
