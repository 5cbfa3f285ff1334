Imports System.Xml

''' <summary>
''' Represents the C1G2UHFRFModeTableEntry class.  Contains parameters defining the UHF RFID modulation settings and modes.
''' </summary>
Friend NotInheritable Class C1G2UHFRFModeTableEntry
    Inherits WideElement
    Protected Friend Const TypeName As String = "C1G2UHFRFModeTableEntry"
    Protected Friend Const TypeCode9 As UShort = 329

    ''' <summary>
    ''' Represents an index for the mode identifier.
    ''' </summary>
    Public ModeIdentifier As UInteger

    Public ModulationType As SoundState

    Public TariCode As Byte

    Public ExtraBits As Byte

    Public SpectralMask As InventoryFlag

    Public BackscatterRate As LockAction

    Public MillerEncoding As SelectMode

    Public MinBitRate As UInteger

    Public MaxBitRate As UInteger

    Public MinTari As UInteger

    Public MaxTari As UInteger

    Public StepSize As UInteger

    ''' <summary>
    ''' Default Constructor
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Constructor that takes a reader and loads the data for this parameter.
    ''' </summary>
    ''' <param name="reader">Data source</param>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        MyBase.New()

        Deserialize(reader)
    End Sub

    ''' <summary>
    ''' Name of the parameter.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14634)
        End Get
    End Property

    ''' <summary>
    ''' Enumerated number of the parameter.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7816))
        End Get
    End Property

    ''' <summary>
    ''' Length of the parameter.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' This fixed length must equal the 28 bytes WriteValue emits, or the enclosing table's
            ' length will be wrong.
            Return CUShort(EmbeddedData.ReadInt32(7820))
        End Get
    End Property

    ''' <summary>
    ''' Reads a C1G2UHFRFModeTableEntry object from a packet.
    ''' </summary>
    ''' <param name="reader">Data source containing the object data.</param>
    ''' <param name="length">The length of the parameter payload.</param>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)

        ' The layout is fixed: a 4-byte mode identifier, one packed settings byte, three single
        ' bytes, then five 4-byte values. That is 4 + 1 + 3 + 20 = 28 bytes, so the length
        ' argument is not consulted.
        ModeIdentifier = reader.ReadUInt32()

        Dim settings As Byte = reader.ReadByte()
        ' ModulationType, TariCode and ExtraBits share the one settings byte. Each is shifted down
        ' and masked here, and WriteValue must use matching masks and shifts to rebuild the byte.
        ModulationType = CType(CByte((settings >> EmbeddedData.ReadInt32(7824)) And EmbeddedData.ReadInt32(7828)), SoundState)
        TariCode = CByte((settings >> EmbeddedData.ReadInt32(7832)) And EmbeddedData.ReadInt32(7836))
        ExtraBits = CByte((settings >> EmbeddedData.ReadInt32(7840)) And EmbeddedData.ReadInt32(7844))

        ' Each of these three enums is carried in a single byte, so their values must stay within
        ' 0 to 255.
        SpectralMask = CType(reader.ReadByte(), InventoryFlag)
        BackscatterRate = CType(reader.ReadByte(), LockAction)
        MillerEncoding = CType(reader.ReadByte(), SelectMode)
        MinBitRate = reader.ReadUInt32()
        MaxBitRate = reader.ReadUInt32()
        MinTari = reader.ReadUInt32()
        MaxTari = reader.ReadUInt32()
        StepSize = reader.ReadUInt32()
    End Sub

    ''' <summary>
    ''' Writes a C1G2UHFRFModeTableEntry to the packet.
    ''' </summary>
    ''' <param name="writer">Packet destination for the object.</param>
    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(ModeIdentifier)

        ' The order here mirrors ReadValue field by field. Reordering either side, or changing a
        ' width, misaligns every later field.
        Dim Settings As Byte = CByte(EmbeddedData.ReadInt32(7848))
        Settings = Settings Or CByte((CByte(ModulationType) And EmbeddedData.ReadInt32(7852)) << EmbeddedData.ReadInt32(7856))
        Settings = Settings Or CByte((TariCode And EmbeddedData.ReadInt32(7860)) << EmbeddedData.ReadInt32(7864))
        Settings = Settings Or CByte((ExtraBits And EmbeddedData.ReadInt32(7868)) << EmbeddedData.ReadInt32(7872))
        writer.Write(Settings)

        ' CByte narrows each enum to the single byte ReadValue expects.
        writer.Write(CByte(SpectralMask))
        writer.Write(CByte(BackscatterRate))
        writer.Write(CByte(MillerEncoding))
        writer.Write(MinBitRate)
        writer.Write(MaxBitRate)
        writer.Write(MinTari)
        writer.Write(MaxTari)
        writer.Write(StepSize)
    End Sub

    ''' <summary>
    ''' Exports the C1G2UHFRFModeTableEntry to XML.
    ''' </summary>
    ''' <param name="EXWriter">The Xml destination.</param>
    Protected Overrides Sub WriteXmlValue(ByVal EXWriter As XmlWriter)
        ' ExtraBits is left out of the XML. It only travels through the binary packet.
        SerializationHelper.WriteElement(EXWriter, StringResources.ReadString(21108), ModeIdentifier)
        SerializationHelper.WriteElement(EXWriter, StringResources.ReadString(21137), ModulationType)
        SerializationHelper.WriteElement(EXWriter, StringResources.ReadString(21152), TariCode)
        SerializationHelper.WriteElement(EXWriter, StringResources.ReadString(21191), SpectralMask)
        SerializationHelper.WriteElement(EXWriter, StringResources.ReadString(21204), BackscatterRate)
        SerializationHelper.WriteElement(EXWriter, StringResources.ReadString(21247), MillerEncoding)
        SerializationHelper.WriteElement(EXWriter, StringResources.ReadString(21290), MinBitRate)
        SerializationHelper.WriteElement(EXWriter, StringResources.ReadString(21307), MaxBitRate)
        SerializationHelper.WriteElement(EXWriter, StringResources.ReadString(21324), MinTari)
        SerializationHelper.WriteElement(EXWriter, StringResources.ReadString(21349), MaxTari)
        SerializationHelper.WriteElement(EXWriter, StringResources.ReadString(21374), StepSize)
    End Sub


End Class
