Imports System.Xml

''' <summary>
''' Represents the C1G2LLRPCapabilities class.  Contains identification and capability information related to Class 1 Gen 2 UHF RFID.
''' </summary>
Friend NotInheritable Class C1G2LLRPCapabilities
    Inherits ParameterBase2
    ''' <summary>
    ''' The payload has a fixed layout of one flag byte followed by a 16-bit count, three bytes in
    ''' all, so ValueLength must agree with that and ReadValue does not consult its length argument.
    ''' </summary>
    Protected Friend Const TypeName As String = "C1G2LLRPCapabilities"
    Protected Friend Const TypeCode2 As UShort = 327

    Public SupportsSelect As Boolean

    Public SupportsTagAccess As Boolean

    Public ExtraBits As Byte

    Public MaxSelectFilterCount As UShort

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
            Return StringResources.ReadString(14556)
        End Get
    End Property

    ''' <summary>
    ''' Enumerated number of the parameter.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7768))
        End Get
    End Property

    ''' <summary>
    ''' Length of the parameter.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7772))
        End Get
    End Property

    ''' <summary>
    ''' Reads a C1G2LLRPCapabilities object from a packet.
    ''' </summary>
    ''' <param name="reader">Data source containing the object data.</param>
    ''' <param name="length">The length of the parameter payload.</param>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)

        Dim settings As Byte = reader.ReadByte()
        SupportsSelect = SerializationHelper.IsBitSet(settings, EmbeddedData.ReadInt32(7776))
        SupportsTagAccess = SerializationHelper.IsBitSet(settings, EmbeddedData.ReadInt32(7780))
        ' ExtraBits holds the rest of the flag byte beyond the two flags, so that WriteValue can
        ' put it back. It is not part of the XML export.
        ExtraBits = CByte((settings >> EmbeddedData.ReadInt32(7784)) And EmbeddedData.ReadInt32(7788))

        MaxSelectFilterCount = reader.ReadUInt16()
    End Sub

    ''' <summary>
    ''' Writes a C1G2LLRPCapabilities to the packet.
    ''' </summary>
    ''' <param name="writer">Packet destination for the object.</param>
    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        ' Fields must be written in the same order and widths as ReadValue reads them: the flag
        ' byte first, then the 16-bit count.
        Dim settings As Byte = CByte(EmbeddedData.ReadInt32(7792))
        SerializationHelper.SetBit(settings, EmbeddedData.ReadInt32(7796), SupportsSelect)
        SerializationHelper.SetBit(settings, EmbeddedData.ReadInt32(7800), SupportsTagAccess)
        ' ExtraBits is masked, then shifted into its place in the same byte, mirroring how
        ' ReadValue extracted it.
        settings = settings Or CByte((ExtraBits And EmbeddedData.ReadInt32(7804)) << EmbeddedData.ReadInt32(7808))
        writer.Write(settings)

        writer.Write(MaxSelectFilterCount)
    End Sub

    ''' <summary>
    ''' Exports the C1G2LLRPCapabilities to XML.
    ''' </summary>
    ''' <param name="EXWriter">The Xml destination.</param>
    Protected Overrides Sub WriteXmlValue(ByVal EXWriter As XmlWriter)
        SerializationHelper.WriteElement(EXWriter, StringResources.ReadString(20971), SupportsSelect)
        SerializationHelper.WriteElement(EXWriter, StringResources.ReadString(21012), SupportsTagAccess)
        SerializationHelper.WriteElement(EXWriter, StringResources.ReadString(21053), MaxSelectFilterCount)
    End Sub


End Class
