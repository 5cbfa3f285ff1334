Imports System.Xml

''' <summary>
''' Represents the C1G2InventoryCommand class.  Contains parameters defining Class 1 Gen 2 RFID inventory specific settings.
''' </summary>
Friend NotInheritable Class C1G2InventoryCommand
    Inherits RecordBase
    Protected Friend Const TypeName As String = "C1G2InventoryCommand"
    Protected Friend Const TypeCode3 As UShort = 330

    Public IsSessionEnabled As Boolean

    Public ExtraBits As Byte

    ''' <summary>
    ''' Container for the elements in a C1G2InventoryCommand.
    ''' </summary>
    Public Entries As List(Of ProtocolElement)

    ''' <summary>
    ''' Default Constructor
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Entries = New List(Of ProtocolElement)
    End Sub

    ''' <summary>
    ''' Constructor that takes the session flag of the C1G2InventoryCommand.
    ''' </summary>
    ''' <param name="sessionEnabled">The session flag of the C1G2InventoryCommand object.</param>
    Public Sub New(ByVal sessionEnabled As Boolean)
        ' Chains to the default constructor so Entries is an empty list rather than Nothing.
        Me.New()

        IsSessionEnabled = sessionEnabled

    End Sub

    ''' <summary>
    ''' Constructor that takes a reader and loads the data for this parameter.
    ''' </summary>
    ''' <param name="reader">Data source</param>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        MyBase.New()

        ' Entries is not created here; ReadValue assigns it from the packet.
        Deserialize(reader)
    End Sub

    ''' <summary>
    ''' Name of the parameter.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14681)
        End Get
    End Property

    ''' <summary>
    ''' Enumerated number of the parameter.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7876))
        End Get
    End Property

    ''' <summary>
    ''' Length of the parameter.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' The constant covers the fields written before the entries, which in WriteValue is
            ' only the flag byte. The entries add their serialized size, and the total must fit in
            ' a UShort.
            Return CUShort(EmbeddedData.ReadInt32(7880) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(Entries))
        End Get
    End Property

    ''' <summary>
    ''' Reads a C1G2InventoryCommand object from a packet.
    ''' </summary>
    ''' <param name="reader">Data source containing the object data.</param>
    ''' <param name="length">The length of the parameter payload.</param>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        Dim settings As Byte
        Dim startPosition As Long = reader.Position

        settings = reader.ReadByte()
        IsSessionEnabled = SerializationHelper.IsBitSet(settings, EmbeddedData.ReadInt32(7884))
        ExtraBits = CByte((settings >> EmbeddedData.ReadInt32(7888)) And EmbeddedData.ReadInt32(7892))

        ' Only the flag byte has been read, so remaining is length minus one, and length must be
        ' at least one. For example, a payload length of 25 leaves 24 bytes for the entries.
        Dim remaining As UShort = length - CUShort(reader.Position - startPosition)
        Entries = CollectionReader.ReadElements(reader, CLng(remaining))
    End Sub

    ''' <summary>
    ''' Writes a C1G2InventoryCommand to the packet.
    ''' </summary>
    ''' <param name="writer">Packet destination for the object.</param>
    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        Dim settings As Byte = CByte(EmbeddedData.ReadInt32(7896))
        SerializationHelper.SetBit(settings, EmbeddedData.ReadInt32(7900), IsSessionEnabled)
        ' ExtraBits is masked, then shifted into its place in the same byte, mirroring how
        ' ReadValue extracted it.
        settings = settings Or CByte((ExtraBits And EmbeddedData.ReadInt32(7904)) << EmbeddedData.ReadInt32(7908))
        writer.Write(settings)

        ' The flag byte must precede the entries, because ReadValue reads it first and treats
        ' everything after it as entries.
        writer.Write(Of ProtocolElement)(Entries)
    End Sub

    ''' <summary>
    ''' Exports the C1G2InventoryCommand to XML.
    ''' </summary>
    ''' <param name="EXWriter">The Xml destination.</param>
    Protected Overrides Sub WriteXmlValue(ByVal EXWriter As XmlWriter)
        SerializationHelper.WriteElement(EXWriter, StringResources.ReadString(21401), IsSessionEnabled)
        ' The entries element uses the same string resource as the mode table's entries, so both
        ' export under one element name.
        SerializationHelper.WriteElement(Of ProtocolElement)(EXWriter, StringResources.ReadString(11057), Entries)
    End Sub


End Class
