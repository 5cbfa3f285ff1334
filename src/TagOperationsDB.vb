''' <summary>
''' Defines binary and XML serializable parameter records for C1G2 block erase and block write
''' operations, an EPC memory selector, and two single-word control values, plus four abstract bases
''' that place them under WideElement or CompactElement. In each concrete record, ReadValue and
''' WriteValue handle the same fields in the same order, and ValueLength reports the size of what
''' WriteValue emits. Name, TypeCode and the fixed lengths, masks, shifts and bit indexes all come
''' from StringResources and EmbeddedData lookups. The erase, write and selector records pack
''' several fields into one byte, which ReadValue splits apart and WriteValue rebuilds.
''' </summary>
Friend NotInheritable Class C1G2BlockErase
    Inherits ParameterRecordBase

    ''' <summary>
    ''' TypeCode below reads its value from EmbeddedData rather than returning TypeId, so the two
    ''' are kept in step separately.
    ''' </summary>
    Protected Friend Const ParameterName As String = "C1G2BlockErase"
    Protected Friend Const TypeId As UShort = 346

    ''' <summary>
    ''' The fields are public and unchecked, and whatever they hold at write time is what WriteValue
    ''' and WriteXmlValue emit.
    ''' </summary>
    Public OpSpecId As UShort
    Public AccessPassword As UInteger
    Public Bank As C1G2MemoryBank
    Public Flags As Byte
    Public WordPointer As UShort
    Public WordCount As UShort

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Flags is not a parameter, so it stays at its default of zero unless it is set directly.
    ''' </summary>
    Public Sub New(ByVal opSpec As UShort, ByVal password As UInteger, ByVal memoryBank As C1G2MemoryBank, ByVal pointer As UShort, ByVal count As UShort)
        Me.New()
        Me.OpSpecId = opSpec
        Me.AccessPassword = password
        Me.Bank = memoryBank
        Me.WordPointer = pointer
        Me.WordCount = count
    End Sub
    ''' <summary>
    ''' Fills the fields from the reader through Deserialize and chains implicitly to the
    ''' parameterless constructor.
    ''' </summary>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15252)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8280))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' WriteValue always emits 2+4+1+2+2 = 11 bytes at the widths of the field types,
            ' whatever the fields hold, so this fixed lookup must describe that size.
            Return CUShort(EmbeddedData.ReadInt32(8284))
        End Get
    End Property

    ''' <summary>
    ''' Fields are read in exactly the order WriteValue writes them; length is not consulted because
    ''' the layout is fixed.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        OpSpecId = reader.ReadUInt16()
        AccessPassword = reader.ReadUInt32()
        ' One byte carries both Bank and Flags, and each is recovered by shifting it down and
        ' masking off the other field's bits.
        Dim tempByte As Byte = reader.ReadByte()
        ' CType to the enum does not check the value, so a byte that matches no C1G2MemoryBank
        ' member is kept as it is.
        Bank = CType(CByte((tempByte >> EmbeddedData.ReadInt32(8288)) And EmbeddedData.ReadInt32(8292)), C1G2MemoryBank)
        Flags = CByte((tempByte >> EmbeddedData.ReadInt32(8296)) And EmbeddedData.ReadInt32(8300))
        WordPointer = reader.ReadUInt16()
        WordCount = reader.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(OpSpecId)
        writer.Write(AccessPassword)
        ' The byte starts from a base value, and the masked, shifted Bank and Flags are ORed into
        ' it; masking before shifting keeps an oversized value out of the other field's bits. The
        ' write-side lookups are separate entries from the read-side ones, so a change to one must
        ' be matched in the other for a round trip to return the same values.
        Dim datagramByte As Byte = CByte(EmbeddedData.ReadInt32(8304))
        ' CByte throws OverflowException if the shifted result exceeds 255, so the mask and shift
        ' together must keep it within one byte.
        datagramByte = datagramByte Or CByte((CByte(Bank) And EmbeddedData.ReadInt32(8308)) << EmbeddedData.ReadInt32(8312))
        datagramByte = datagramByte Or CByte((Flags And EmbeddedData.ReadInt32(8316)) << EmbeddedData.ReadInt32(8320))
        writer.Write(datagramByte)
        writer.Write(WordPointer)
        writer.Write(WordCount)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)
        ' Bank is passed as its byte value rather than as the enum, and Flags is not written, so
        ' Flags survives only a binary round trip.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(14328), CObj(OpSpecId))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21699), CObj(AccessPassword))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21475), CObj(CByte(Bank)))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21728), CObj(WordPointer))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21751), CObj(WordCount))
    End Sub
End Class

Friend NotInheritable Class C1G2BlockWrite
    Inherits ParameterRecordBase

    Protected Friend Const ParameterName As String = "C1G2BlockWrite"
    Protected Friend Const TypeId As UShort = 347

    Public OpSpecId As UShort
    Public AccessPassword As UInteger
    Public Bank As C1G2MemoryBank
    Public Flags As Byte
    Public WordPointer As UShort
    ''' <summary>
    ''' The parameterless constructor starts WriteData as an empty list, and both ValueLength and
    ''' WriteValue read its current contents.
    ''' </summary>
    Public WriteData As List(Of UShort)

    Public Sub New()
        WriteData = New List(Of UShort)
    End Sub
    ''' <summary>
    ''' The data list is stored by reference, not copied, so later changes the caller makes to it
    ''' show up in what is serialized.
    ''' </summary>
    Public Sub New(ByVal opSpec As UShort, ByVal password As UInteger, ByVal memoryBank As C1G2MemoryBank, ByVal pointer As UShort, ByVal count As UShort, ByVal data As List(Of UShort))
        Me.New()
        Me.OpSpecId = opSpec
        Me.AccessPassword = password
        Me.Bank = memoryBank
        Me.WordPointer = pointer
        Me.WriteData = data
    End Sub
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15281)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8324))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' Adds the list's serialized size to the fixed part, so this value changes as words
            ' are added to WriteData; CUShort throws OverflowException if the total passes 65535.
            Return CUShort(EmbeddedData.ReadInt32(8328) + SerializationHelper.GetSerializedLength(WriteData))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        OpSpecId = reader.ReadUInt16()
        AccessPassword = reader.ReadUInt32()
        Dim tempByte As Byte = reader.ReadByte()
        Bank = CType(CByte((tempByte >> EmbeddedData.ReadInt32(8332)) And EmbeddedData.ReadInt32(8336)), C1G2MemoryBank)
        Flags = CByte((tempByte >> EmbeddedData.ReadInt32(8340)) And EmbeddedData.ReadInt32(8344))
        WordPointer = reader.ReadUInt16()
        ' The list is read last to match WriteValue, and ReadUInt16List decides how many words to
        ' take, so length is still unused.
        WriteData = reader.ReadUInt16List()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(OpSpecId)
        writer.Write(AccessPassword)
        ' The packing works as in C1G2BlockErase, but with this class's own lookups for the base
        ' value, masks and shifts.
        Dim datagramByte As Byte = CByte(EmbeddedData.ReadInt32(8348))
        datagramByte = datagramByte Or CByte((CByte(Bank) And EmbeddedData.ReadInt32(8352)) << EmbeddedData.ReadInt32(8356))
        datagramByte = datagramByte Or CByte((Flags And EmbeddedData.ReadInt32(8360)) << EmbeddedData.ReadInt32(8364))
        writer.Write(datagramByte)
        writer.Write(WordPointer)
        writer.Write(WriteData)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(14328), CObj(OpSpecId))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21699), CObj(AccessPassword))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21475), CObj(CByte(Bank)))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21728), CObj(WordPointer))
        ' The list goes through the WriteElement overload that takes an extra string argument, and
        ' Flags is again left out.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21770), WriteData, StringResources.ReadString(2234))
    End Sub
End Class

''' <summary>
''' Adds no members of its own; it places its subclasses under WideElement and offers a reader
''' constructor that deserializes on construction.
''' </summary>
Friend MustInherit Class C1G2SelectorBase
    Inherits WideElement
    Protected Sub New()
    End Sub
    Protected Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub
End Class

''' <summary>
''' Unlike the other three bases, this one derives from CompactElement, and C1G2PC and C1G2CRC
''' inherit from it.
''' </summary>
Friend MustInherit Class C1G2ControlParameter
    Inherits CompactElement
    Protected Sub New()
    End Sub
    ''' <summary>
    ''' The subclasses here chain implicitly to the parameterless constructor and call Deserialize
    ''' themselves; chaining to this constructor as well would call Deserialize twice on the same
    ''' reader.
    ''' </summary>
    Protected Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub
End Class

Friend MustInherit Class C1G2OpSpecParameterBase
    Inherits WideElement
    Protected Sub New()
    End Sub
    Protected Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub
End Class

Friend MustInherit Class C1G2AccessParameterBase
    Inherits WideElement
    Protected Sub New()
    End Sub
    Protected Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub
End Class

Friend NotInheritable Class C1G2EPCMemorySelector
    Inherits C1G2SelectorBase

    Protected Friend Const ParameterName As String = "C1G2EPCMemorySelector"
    Protected Friend Const TypeId As UShort = 348

    ''' <summary>
    ''' EnableCrc and EnablePcBits each take a single bit of the one value byte, and Flags is packed
    ''' into the same byte by shift and mask.
    ''' </summary>
    Public EnableCrc As Boolean
    Public EnablePcBits As Boolean
    Public Flags As Byte

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Flags is not a parameter here and stays zero.
    ''' </summary>
    Public Sub New(ByVal crcEnabled As Boolean, ByVal pcBitsEnabled As Boolean)
        Me.New()
        Me.EnableCrc = crcEnabled
        Me.EnablePcBits = pcBitsEnabled
    End Sub
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15310)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8368))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8372))
        End Get
    End Property

    ''' <summary>
    ''' IsBitSet tests each boolean at its own bit index, and Flags is taken from the same byte by
    ''' shift and mask.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        Dim datagramByte As Byte = reader.ReadByte()
        EnableCrc = SerializationHelper.IsBitSet(datagramByte, EmbeddedData.ReadInt32(8376))
        EnablePcBits = SerializationHelper.IsBitSet(datagramByte, EmbeddedData.ReadInt32(8380))
        Flags = CByte((datagramByte >> EmbeddedData.ReadInt32(8384)) And EmbeddedData.ReadInt32(8388))
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        ' Starts from a base value, sets or clears the two flag bits, then ORs in the masked
        ' Flags; the bit indexes used here must match those in ReadValue for the booleans to
        ' round-trip.
        Dim dataByte As Byte = CByte(EmbeddedData.ReadInt32(8392))
        SerializationHelper.SetBit(dataByte, EmbeddedData.ReadInt32(8396), EnableCrc)
        SerializationHelper.SetBit(dataByte, EmbeddedData.ReadInt32(8400), EnablePcBits)
        dataByte = dataByte Or CByte((Flags And EmbeddedData.ReadInt32(8404)) << EmbeddedData.ReadInt32(8408))
        writer.Write(dataByte)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)
        ' The XML carries only the two booleans, so Flags exists only in the binary form.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21852), EnableCrc)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21871), EnablePcBits)
    End Sub
End Class

Friend NotInheritable Class C1G2PC
    Inherits C1G2ControlParameter

    Protected Friend Const ParameterName As String = "C1G2PC"
    Protected Friend Const TypeId As UShort = 12

    ''' <summary>
    ''' ProtocolControl is held as a raw 16-bit word, and nothing here interprets its bits.
    ''' </summary>
    Public ProtocolControl As UShort

    Public Sub New()
    End Sub
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15353)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8412))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8416))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        ' The value is a single 16-bit field, so one read fills it and length is unused.
        ProtocolControl = reader.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(ProtocolControl)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21896), CObj(ProtocolControl))
    End Sub
End Class

Friend NotInheritable Class C1G2CRC
    Inherits C1G2ControlParameter

    Protected Friend Const ParameterName As String = "C1G2CRC"
    Protected Friend Const TypeId As UShort = 11

    ''' <summary>
    ''' Checksum is stored exactly as it is read or set; nothing here computes or verifies it.
    ''' </summary>
    Public Checksum As UShort

    Public Sub New()
    End Sub
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15366)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8420))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8424))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        ' As in C1G2PC, the whole value is a single 16-bit read, and length is ignored.
        Checksum = reader.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(Checksum)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21909), CObj(Checksum))
    End Sub
End Class
