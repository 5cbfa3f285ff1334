' Represents one element whose value is a flags byte followed by a run of nested ProtocolElement
' parameters, and converts it between binary and XML form. ReadValue unpacks TruncateAction and
' Reserved from bit fields of the flags byte, then passes whatever bytes remain in the declared
' length to CollectionReader. WriteValue packs the same fields back and appends the parameters.
' ValueLength must agree with what WriteValue emits, since it counts a fixed part plus the
' parameters' serialized size.
Imports System.Xml

Friend NotInheritable Class C1G2Filter
    Inherits WideElement

#Region " Constructors "
    Public Sub New()
        ' Starts with an empty list so ValueLength and WriteValue have something to measure and
        ' write before any parameter is added.
        Parameters = New List(Of ProtocolElement)
    End Sub

    Public Sub New(ByVal truncate As ConnectionState)
        MyClass.New()
        Me.TruncateAction = truncate
    End Sub

    ''' <summary>
    ''' Does not chain to New(), so no empty list is created here; Parameters is assigned by
    ''' ReadValue.
    ''' </summary>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub
#End Region

#Region " Overridden properties "
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14722)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7912))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7916) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(Parameters))
        End Get
    End Property
#End Region

#Region " Overridden methods "
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        Dim startPosition As Int64 = reader.Position
        Dim flags As Byte = reader.ReadByte()

        TruncateAction = CType(CByte((flags >> EmbeddedData.ReadInt32(7920)) And _
                                EmbeddedData.ReadInt32(7924)), ConnectionState)
        Reserved = CByte((flags >> EmbeddedData.ReadInt32(7928)) And _
                                            EmbeddedData.ReadInt32(7932))

        ' The parameters get only the bytes left after the flags byte; for example, a length of 10
        ' with one flags byte consumed leaves 9 bytes for CollectionReader.
        Dim remaining As UShort = CUShort(length - CUShort(reader.Position - startPosition))
        Parameters = CollectionReader.ReadElements(reader, CLng(remaining))
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        Dim flags As Byte = CByte(EmbeddedData.ReadInt32(7936))
        ' Each field is masked before it is shifted, so an out-of-range value cannot spill into
        ' neighbouring bits of the flags byte.
        flags = flags Or CByte((CByte(TruncateAction) And EmbeddedData.ReadInt32(7940)) << EmbeddedData.ReadInt32(7944))
        flags = flags Or CByte((Reserved And EmbeddedData.ReadInt32(7948)) << EmbeddedData.ReadInt32(7952))

        writer.Write(flags)
        writer.Write(Of ProtocolElement)(Parameters)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21446), CType(TruncateAction, [Enum]))
        SerializationHelper.WriteElement(Of ProtocolElement)(xmlWriter, StringResources.ReadString(11057), Parameters)
    End Sub
#End Region

#Region " Fields "
    Protected Friend Const ParameterName As String = "C1G2Filter"
    Protected Friend Const TypeId As UShort = 331

    Public TruncateAction As ConnectionState
    Public Reserved As Byte
    Public Parameters As List(Of ProtocolElement)
#End Region
End Class
