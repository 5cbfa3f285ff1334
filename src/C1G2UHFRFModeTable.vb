Imports System.Xml

''' <summary>
''' Represents the C1G2UHFRFModeTable class.  Contains a collection of C1G2UHFRFModeTableEntry parameters.
''' </summary>
Friend NotInheritable Class C1G2UHFRFModeTable
    Inherits FieldBase
    Protected Friend Const TypeName As String = "C1G2UHFRFModeTable"
    Protected Friend Const TypeCode4 As UShort = 328

    ''' <summary>
    ''' Container for the entries in a C1G2UHFRFModeTable.
    ''' </summary>
    Public Entries As List(Of ProtocolElement)

    ''' <summary>
    ''' Default Constructor
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' The default constructor starts with an empty list. The reader constructor leaves Entries
        ' to ReadValue, which replaces it.
        Entries = New List(Of ProtocolElement)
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
            Return StringResources.ReadString(14597)
        End Get
    End Property

    ''' <summary>
    ''' Enumerated number of the parameter.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7812))
        End Get
    End Property

    ''' <summary>
    ''' Length of the parameter.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' Length is the summed serialized size of all entries, so it changes whenever Entries
            ' changes and is only correct once the list is final.
            Return SerializationHelper.GetSerializedLength(Of ProtocolElement)(Entries)
        End Get
    End Property

    ''' <summary>
    ''' Reads a C1G2UHFRFModeTable object from a packet.
    ''' </summary>
    ''' <param name="reader">Data source containing the object data.</param>
    ''' <param name="length">The length of the parameter payload.</param>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        Dim startPosition As Long = reader.Position
        ' Nothing is read before the entries, so remaining equals the whole payload length. For
        ' example, a length of 56 gives the collection reader all 56 bytes.
        Dim remaining As UShort = length - CUShort(reader.Position - startPosition)
        Entries = CollectionReader.ReadElements(reader, CLng(remaining))
    End Sub

    ''' <summary>
    ''' Writes a C1G2UHFRFModeTable to the packet.
    ''' </summary>
    ''' <param name="writer">Packet destination for the object.</param>
    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        ' WriteValue and ValueLength both walk the same Entries list, so the written size matches
        ' the reported length.
        writer.Write(Of ProtocolElement)(Entries)
    End Sub

    ''' <summary>
    ''' Exports the C1G2UHFRFModeTable to XML.
    ''' </summary>
    ''' <param name="EXWriter">The Xml destination.</param>
    Protected Overrides Sub WriteXmlValue(ByVal EXWriter As XmlWriter)
        SerializationHelper.WriteElement(Of ProtocolElement)(EXWriter, StringResources.ReadString(11057), Entries)
    End Sub


End Class
