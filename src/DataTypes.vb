' Defines the shared framework for protocol elements that move between a big-endian binary form
' and XML. ProtocolElement fixes the flow: Deserialize reads a header, derives the value's byte
' count from it and hands that count to ReadValue, while WriteTo writes the header and then the
' value. CompactElement and WideElement supply the two header layouts. A compact header is one
' byte holding a flag and a type. A wide header is a flag-and-type word followed by a length word.
' ReadId peeks at the flag to choose between them. All field positions, masks and expected values
' come from EmbeddedData lookups.
Imports System.IO
Imports System.Text
Imports System.Xml

<CLSCompliant(False)>
<DebuggerDisplay("{ToString(),nq}")>
Friend MustInherit Class ProtocolElement

#Region "Attributes"

    ''' <summary>
    ''' Shared, so one value serves every element class at once.
    ''' </summary>
    Protected Shared ValidationEnabled As Boolean

#End Region

#Region "Properties"
    ''' <summary>
    ''' Used as the XML element name in WriteXml and as the first argument of ToString.
    ''' </summary>
    Public MustOverride ReadOnly Property Name As String

    ''' <summary>
    ''' Checked against the type field in each ReadHeader and packed into the header by each
    ''' WriteHeader, so reading and writing one class agree.
    ''' </summary>
    Public MustOverride ReadOnly Property TypeCode As UShort

    Public MustOverride ReadOnly Property HeaderLength As UShort

    Public MustOverride ReadOnly Property ValueLength As UShort

#End Region

#Region "Implementation"

    ''' <summary>
    ''' Implementations must consume the whole header and return through length the element's full
    ''' size with the header counted, because Deserialize subtracts HeaderLength from it.
    ''' </summary>
    Protected MustOverride Sub ReadHeader(ByVal reader As BigEndianReader, ByRef length As UShort)

    ''' <summary>
    ''' contentLength is the size left after the header. Fixed-size values may ignore it.
    ''' </summary>
    Protected MustOverride Sub ReadValue(ByVal reader As BigEndianReader, ByVal contentLength As UShort)

    Protected MustOverride Sub WriteHeader(ByVal writer As PacketWriter)

    Protected MustOverride Sub WriteValue(ByVal writer As PacketWriter)

    Protected MustOverride Sub WriteXmlValue(ByVal writer As XmlWriter)

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' The size of the element in bytes, header included
    ''' </summary>
    Public ReadOnly Property TotalLength As UShort
        Get
            ' For example, a 4-byte header with an 8-byte value gives 12. The wide header writes
            ' this as its length field, and the compact reader expects exactly this many bytes.
            Return HeaderLength + ValueLength
        End Get
    End Property

    ''' <summary>
    ''' The reader must sit on the element's first header byte. On return it has moved past whatever
    ''' ReadHeader and ReadValue consumed.
    ''' </summary>
    Public Sub Deserialize(ByVal reader As BigEndianReader)
        Dim contentLength, length As UShort
        ReadHeader(reader, length)
        ' The unsigned subtraction needs length to be at least HeaderLength. A reported length of
        ' 12 with a 4-byte header leaves 8 for the value.
        contentLength = length - HeaderLength
        ReadValue(reader, contentLength)
    End Sub

    ''' <summary>
    ''' A fresh writer holds exactly one element, so the array is the header followed by the value.
    ''' </summary>
    Public Function ToBytes() As Byte()
        Dim writer As New PacketWriter()
        WriteTo(writer)
        Return writer.ToArray()
    End Function

    Public Sub WriteTo(ByVal writer As PacketWriter)
        ' The header goes first to match the order in which Deserialize reads.
        WriteHeader(writer)
        WriteValue(writer)
    End Sub

    Public Function ToXmlString() As String
        Dim sb As New StringBuilder()
        Dim writer As XmlWriter
        Dim settings As New XmlWriterSettings()
        settings.Encoding = Encoding.UTF8
        ' Indentation is switched on or off by an embedded setting rather than by the caller.
        settings.Indent = EmbeddedData.ReadInt32(6428) <> 0
        ' The custom writer makes the XML declaration report UTF-8 instead of the UTF-16 that a
        ' plain StringWriter reports.
        writer = XmlWriter.Create(New ProtocolElement.EncodedStringWriter(sb, Encoding.UTF8), settings)
        WriteXml(writer)
        ' Closing flushes the buffered output into sb; reading sb before this could return partial
        ' XML.
        writer.Close()
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Because it writes into a caller's writer, elements can be nested inside a larger document.
    ''' The start and end tags always pair around WriteXmlValue.
    ''' </summary>
    Public Sub WriteXml(ByVal writer As XmlWriter)
        writer.WriteStartElement(Name)
        WriteXmlValue(writer)
        writer.WriteEndElement()
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format(StringResources.ReadString(15753), Name, TypeCode)
    End Function

    Public ReadOnly Property IsValid As Boolean
        Get
            Dim result As Boolean
            ' Validate signals a problem only by throwing. Any exception, whatever its cause,
            ' selects the failure result below.
            Try
                Validate()
                result = EmbeddedData.ReadInt32(6432) <> 0
            Catch ex As Exception
                result = EmbeddedData.ReadInt32(6436) <> 0
            End Try
            Return result
        End Get
    End Property

    ''' <summary>
    ''' The base version checks nothing, so an element that doesn't override it counts as valid
    ''' unless the lookup result says otherwise.
    ''' </summary>
    Public Overridable Sub Validate()
    End Sub

    Protected Friend Shared Function ReadId(ByVal reader As BigEndianReader) As UShort
        ' Both branches only peek, so the element's own ReadHeader can read the same header again
        ' afterwards. A compact id is widened to UShort.
        If CompactElement.IsCompact(reader) Then
            Return CompactElement.ReadId(reader)
        End If
        Return WideElement.ReadId(reader)
    End Function

    ''' <summary>
    ''' length limits how many bytes the collection reader may consume from reader.
    ''' </summary>
    Protected Shared Function ParseElements(ByVal reader As BigEndianReader, ByVal length As Long) As List(Of ProtocolElement)
        Return CollectionReader.ReadElements(reader, length)
    End Function

#End Region

    ''' <summary>
    ''' StringWriter always reports UTF-16 by default. This subclass returns the encoding given to
    ''' it, which XmlWriter copies into its declaration.
    ''' </summary>
    Private NotInheritable Class EncodedStringWriter
        Inherits StringWriter

        Private _encoding As Encoding

        Public Sub New(ByVal sb As StringBuilder, ByVal textEncoding As Encoding)
            MyBase.New(sb)
            _encoding = textEncoding
        End Sub

        Public Overrides ReadOnly Property Encoding As Encoding
            Get
                Return _encoding
            End Get
        End Property
    End Class

End Class

''' <summary>
''' A one-byte header with no length field, so an element's size is always its fixed TotalLength.
''' </summary>
Friend MustInherit Class CompactElement
    Inherits ProtocolElement

    Protected Const CompactFlag As Byte = 1
    Protected Const CompactSize As UShort = 1

    Protected Sub New()
    End Sub

    Public Overrides ReadOnly Property HeaderLength As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6440))
        End Get
    End Property

    Protected Overrides Sub ReadHeader(ByVal reader As BigEndianReader, ByRef length As UShort)
        Dim flag, header, elementType As Byte
        ' Taken before the header byte is read, so the later comparison with TotalLength counts
        ' the header too.
        Dim remaining As Long = reader.RemainingBytes
        If remaining < EmbeddedData.ReadInt32(6444) Then
            Throw New Exception(StringResources.ReadString(15772))
        End If
        header = reader.ReadByte()
        ' The flag bits must equal the compact marker. Otherwise the data is not in compact form
        ' and reading stops with an error.
        flag = CByte((header >> EmbeddedData.ReadInt32(6448)) And EmbeddedData.ReadInt32(6452))
        If flag <> EmbeddedData.ReadInt32(6456) Then
            Dim message As String = String.Format(StringResources.ReadString(15916), flag, EmbeddedData.ReadInt32(6460))
            Throw New Exception(message)
        End If
        ' Rejects an element of another type before any value bytes are read.
        elementType = CByte((header >> EmbeddedData.ReadInt32(6464)) And EmbeddedData.ReadInt32(6468))
        If elementType <> TypeCode Then
            Dim message As String = String.Format(StringResources.ReadString(16041), elementType, TypeCode)
            Throw New Exception(message)
        End If
        If remaining < TotalLength Then
            Dim message As String = String.Format(StringResources.ReadString(16166), remaining, TotalLength)
            Throw New Exception(message)
        End If
        ' No length is stored, so the reported size is the class's own TotalLength.
        length = TotalLength
    End Sub

    Protected Overrides Sub WriteHeader(ByVal writer As PacketWriter)
        ' The header starts from a base value, gains the compact flag bits, and then the masked
        ' TypeCode shifted into the type field.
        Dim header As Byte = CByte(EmbeddedData.ReadInt32(6472))
        header = CByte(header Or EmbeddedData.ReadInt32(6476))
        header = header Or CByte((TypeCode And EmbeddedData.ReadInt32(6480)) << EmbeddedData.ReadInt32(6484))
        writer.Write(header)
    End Sub

    ''' <summary>
    ''' Peeks without moving the reader. If too few bytes remain it throws instead of returning
    ''' False.
    ''' </summary>
    Protected Friend Shared Function IsCompact(ByVal reader As BigEndianReader) As Boolean
        If reader.RemainingBytes < EmbeddedData.ReadInt32(6488) Then
            Throw New Exception(StringResources.ReadString(16312))
        End If
        Dim flag As Byte
        Dim header As Byte = reader.PeekByte()
        flag = CByte((header >> EmbeddedData.ReadInt32(6492)) And EmbeddedData.ReadInt32(6496))
        Return flag = EmbeddedData.ReadInt32(6500)
    End Function

    ''' <summary>
    ''' Shadows the base ReadId with a Byte result. ProtocolElement.ReadId calls it through the
    ''' class name.
    ''' </summary>
    Protected Friend Shared Shadows Function ReadId(ByVal reader As BigEndianReader) As Byte
        If reader.RemainingBytes < EmbeddedData.ReadInt32(6504) Then
            Throw New Exception(StringResources.ReadString(16452))
        End If
        Dim header As Byte = reader.PeekByte()
        Dim id As Byte = CByte((header >> EmbeddedData.ReadInt32(6508)) And EmbeddedData.ReadInt32(6512))
        Return id
    End Function

End Class

''' <summary>
''' A header word carrying flag and type, followed by a length word, so the element's size is read
''' from the data.
''' </summary>
Friend MustInherit Class WideElement
    Inherits ProtocolElement

    Protected Const WideFlag As Byte = 0
    Protected Const WideSize As UShort = 4

    Protected Sub New()
    End Sub

    Public Overrides ReadOnly Property HeaderLength As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6516))
        End Get
    End Property

    Protected Overrides Sub ReadHeader(ByVal reader As BigEndianReader, ByRef length As UShort)
        Dim elementLength As UShort
        Dim flag As Byte
        Dim header, elementType As UShort
        ' Captured before the header word, so it can be compared directly with a length that
        ' includes the header.
        Dim remaining As Long = reader.RemainingBytes
        If remaining < EmbeddedData.ReadInt32(6520) Then
            Throw New Exception(StringResources.ReadString(16600))
        End If
        header = reader.ReadUInt16()
        flag = CByte((header >> EmbeddedData.ReadInt32(6524)) And EmbeddedData.ReadInt32(6528))
        If flag <> EmbeddedData.ReadInt32(6532) Then
            Dim message As String = String.Format(StringResources.ReadString(16746), flag, EmbeddedData.ReadInt32(6536))
            Throw New Exception(message)
        End If
        elementType = CUShort((header >> EmbeddedData.ReadInt32(6540)) And EmbeddedData.ReadInt32(6544))
        If elementType <> TypeCode Then
            Dim message As String = String.Format(StringResources.ReadString(16908), elementType, TypeCode)
            Throw New Exception(message)
        End If
        ' The length word counts the header as well, matching WriteHeader's use of TotalLength. A
        ' value of 12 with 12 or more bytes remaining passes.
        elementLength = reader.ReadUInt16()
        If remaining < elementLength Then
            Dim message As String = String.Format(StringResources.ReadString(17035), remaining, elementLength)
            Throw New Exception(message)
        End If
        ' Deserialize removes HeaderLength from this to size the value.
        length = elementLength
    End Sub

    Protected Overrides Sub WriteHeader(ByVal writer As PacketWriter)
        Dim header As UShort = CUShort(EmbeddedData.ReadInt32(6548))
        header = CUShort(header Or EmbeddedData.ReadInt32(6552))
        header = header Or CUShort((TypeCode And EmbeddedData.ReadInt32(6556)) << EmbeddedData.ReadInt32(6560))
        writer.Write(header)
        ' Writes the full size, header included, so ReadHeader on the other side can check it
        ' against the bytes remaining.
        writer.Write(TotalLength)
    End Sub

    ''' <summary>
    ''' Peeks the header word without moving the reader, and reads nothing from the element it is
    ''' called on.
    ''' </summary>
    Protected Friend Function IsWideId(ByVal reader As BigEndianReader) As Boolean
        If reader.RemainingBytes < EmbeddedData.ReadInt32(6564) Then
            Throw New Exception(StringResources.ReadString(17183))
        End If
        Dim flag As Byte
        Dim header As UShort = reader.PeekUInt16()
        flag = CByte((header >> EmbeddedData.ReadInt32(6568)) And EmbeddedData.ReadInt32(6572))
        Return flag = EmbeddedData.ReadInt32(6576)
    End Function

    ''' <summary>
    ''' Shadows the base ReadId. The id is taken from the peeked header word, so the reader position
    ''' does not change.
    ''' </summary>
    Protected Friend Shared Shadows Function ReadId(ByVal reader As BigEndianReader) As UShort
        If reader.RemainingBytes < EmbeddedData.ReadInt32(6580) Then
            Throw New Exception(StringResources.ReadString(17327))
        End If
        Dim header As UShort = reader.PeekUInt16()
        Dim id As UShort = CUShort((header >> EmbeddedData.ReadInt32(6584)) And EmbeddedData.ReadInt32(6588))
        Return id
    End Function

End Class
