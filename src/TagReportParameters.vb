''' <summary>
''' Defines a family of protocol parameter elements. Each pairs a type code and a value length with
''' one typed field, and has three matching routines: ReadValue parses the value from a
''' BigEndianReader, WriteValue emits it to a PacketWriter, and WriteXmlValue renders it as an XML
''' element. The WideElement subclasses carry a variable-length or nested value, while the
''' CompactElement subclasses hold one fixed-size value whose length comes from the EmbeddedData
''' table. Each reader constructor hands the stream to the inherited Deserialize instead of setting
''' fields itself. TagReportData nests other ProtocolElement instances through CollectionReader, and
''' the two EPC classes share the same routine for regrouping raw bytes into 16-bit words.
''' </summary>
Friend NotInheritable Class AccessReportSpec
    Inherits WideElement
    ''' <summary>
    ''' Literal element name kept as a constant, while the Name property takes its text from
    ''' StringResources, so editing one does not change the other.
    ''' </summary>
    Protected Friend Const Name4 As String = "AccessReportSpec"
    Protected Friend Const TypeNumber As UShort = 239

    ''' <summary>
    ''' Held as a LightMode enum but carried as a single byte, so WriteValue's CByte only
    ''' round-trips members whose value fits in 0 to 255.
    ''' </summary>
    Public TriggerType As LightMode

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Chains to Me.New first so base construction runs before the trigger value is assigned.
    ''' </summary>
    Sub New(ByVal myTriggerValue As LightMode)
        Me.New()
        Me.TriggerType = myTriggerValue
    End Sub

    ''' <summary>
    ''' Parsing path: the field is not taken as an argument here but left to the inherited
    ''' Deserialize.
    ''' </summary>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13545)
        End Get
    End Property

    ''' <summary>
    ''' The code is looked up in the EmbeddedData table rather than taken from the TypeNumber
    ''' constant, so the two can drift apart if only one is edited.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7360))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7364))
        End Get
    End Property

    ''' <summary>
    ''' The length argument is ignored; exactly one byte is consumed and cast back to LightMode
    ''' without checking that it names a defined member.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        Me.TriggerType = CType(reader.ReadByte(), LightMode)
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(CByte(Me.TriggerType))
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As Xml.XmlWriter)
        ' The cast to [Enum] makes the call bind to a WriteElement overload typed for enums rather
        ' than one for plain numbers.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20200), CType(Me.TriggerType, [Enum]))
    End Sub
End Class

Friend NotInheritable Class TagReportData
    Inherits WideElement
    Protected Friend Const Name3 As String = "TagReportData"
    Protected Friend Const TypeNumber As UShort = 240

    ''' <summary>
    ''' Child elements in wire order; both ValueLength and WriteValue walk this list, so it must not
    ''' be Nothing when either runs.
    ''' </summary>
    Public Tags As List(Of ProtocolElement)

    Sub New()
        MyBase.New()
        ' Starting with an empty list lets a newly built report be sized and written before any
        ' tags are added.
        Me.Tags = New List(Of ProtocolElement)
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(11160)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7368))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' Derived from the children's serialized sizes, so it changes whenever Tags is edited
            ' and must be read after the list is final.
            Return SerializationHelper.GetSerializedLength(Of ProtocolElement)(Me.Tags)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        'Parse the buffer
        'over until the end of the defined
        'length:
        Dim startPosition As Long = reader.Position

        ' startPosition is captured just before this line with no read in between, so the
        ' subtraction is zero and the result equals length; for example, length 40 gives 40 bytes
        ' to read.
        Dim expectedLeftAfterParamDone As UShort =
        CUShort(length - CUShort(reader.Position - startPosition))

        ' The list returned by ReadElements replaces Tags outright; the byte budget is widened to
        ' Long to match the reader's signature.
        Me.Tags = CollectionReader.ReadElements(reader, CLng(expectedLeftAfterParamDone))
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        ' Children are written back to back in list order, matching the order ReadValue rebuilds
        ' them in.
        writer.Write(Of ProtocolElement)(Me.Tags)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As Xml.XmlWriter)
        'Write the one+ params we have (if any)
        SerializationHelper.WriteElement(Of ProtocolElement)(xmlWriter, StringResources.ReadString(11057), Me.Tags)
    End Sub
End Class

Friend NotInheritable Class EPCData
    Inherits WideElement
    Protected Friend Const ElementName As String = "EPCData"
    Protected Friend Const TypeNumber As UShort = 241

    ''' <summary>
    ''' Raw EPC block read and written as one length-carrying segment; its Data bytes feed EpcWords
    ''' and EpcHex.
    ''' </summary>
    Public Epc As Segment

    Sub New()
        MyBase.New()
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(6680)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7372))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return SerializationHelper.GetSerializedLength(Me.Epc)
        End Get
    End Property

    ''' <summary>
    ''' Regroups Epc.Data into 16-bit words by copying it into a fresh buffer and reading that back
    ''' through a BigEndianReader. Bytes past Data.Length stay zero because new .NET arrays start
    ''' zeroed. Array.Copy throws if the computed buffer is shorter than Data.
    ''' </summary>
    Public ReadOnly Property EpcWords() As UShort()
        Get
            Dim reader As BigEndianReader
            Dim newBuffer As Byte()
            'Calculate the number of words:
            Dim wordCount As Integer = (Epc.Data.Length + EmbeddedData.ReadInt32(7376)) \ EmbeddedData.ReadInt32(7380)
            newBuffer = New Byte(wordCount * EmbeddedData.ReadInt32(7384) - EmbeddedData.ReadInt32(7388) + EmbeddedData.ReadInt32(7392) - 1) {}
            System.Array.Copy(Epc.Data, newBuffer, Epc.Data.Length)
            reader = New BigEndianReader(newBuffer)
            Return reader.ReadUInt16Array(CUInt(wordCount))
        End Get
    End Property

    Public ReadOnly Property EpcHex() As String
        Get
            ' Formats each byte with the same format string and joins the pieces with an empty
            ' separator into one continuous string.
            Return ArrayOps.JoinFormatted(Of Byte)(Epc.Data, StringResources.ReadString(461), "")
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        ' ReadDataBlock takes its size from the stream itself, so the length argument is not
        ' consulted.
        Epc = reader.ReadDataBlock()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(Epc)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As Xml.XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20239), Me.Epc)
    End Sub
End Class

Friend NotInheritable Class EPC96
    Inherits CompactElement
    Protected Friend Const Name6 As String = "EPC96"
    Protected Friend Const TypeNumber As UShort = 13

    Public Const EpcBitCount As UShort = 96
    Public Const HeaderBitCount As UShort = 12

    ''' <summary>
    ''' Always the fixed size after WriteValue or WriteXmlValue, because both resize it in place.
    ''' </summary>
    Public EpcBytes As Byte()

    Sub New()
        MyBase.New()
        'So, here, we will clear it out
        'so that it always exists.
        EpcBytes = New Byte(EmbeddedData.ReadInt32(7436) - 1) {}
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13578)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7396))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7400))
        End Get
    End Property

    ''' <summary>
    ''' Same word regrouping as EPCData.EpcWords, applied to EpcBytes with its own set of table
    ''' constants.
    ''' </summary>
    Public ReadOnly Property EpcWords() As UShort()
        Get
            Dim reader As BigEndianReader
            Dim newBuffer As Byte()
            'Calculate the number of words:
            Dim wordCount As Integer = (EpcBytes.Length + EmbeddedData.ReadInt32(7404)) \ EmbeddedData.ReadInt32(7408)
            newBuffer = New Byte(wordCount * EmbeddedData.ReadInt32(7412) - EmbeddedData.ReadInt32(7416) + EmbeddedData.ReadInt32(7420) - 1) {}
            System.Array.Copy(EpcBytes, newBuffer, EpcBytes.Length)
            reader = New BigEndianReader(newBuffer)
            Return reader.ReadUInt16Array(CUInt(wordCount))
        End Get
    End Property

    Public ReadOnly Property EpcHex() As String
        Get
            Return ArrayOps.JoinFormatted(Of Byte)(EpcBytes, StringResources.ReadString(461), "")
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        ' Reads a fixed byte count from the table whatever the length argument says, keeping the
        ' stream aligned for the element that follows.
        EpcBytes = reader.ReadBytes(CUInt(EmbeddedData.ReadInt32(7424)))
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        ' ReDim Preserve truncates a longer array or pads a shorter one with trailing zeros to the
        ' fixed size before writing. For example, a 10-byte array gains zero bytes at its end.
        ' This changes the field itself, not a copy.
        ReDim Preserve EpcBytes(EmbeddedData.ReadInt32(7428) - 1)
        writer.Write(Me.EpcBytes)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As Xml.XmlWriter)
        ' Same in-place resize as WriteValue, so XML output and wire output always show the same
        ' number of bytes.
        ReDim Preserve EpcBytes(EmbeddedData.ReadInt32(7432) - 1)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20239), EpcBytes)
    End Sub
End Class

Friend NotInheritable Class RoSpecID
    Inherits CompactElement
    Protected Friend Const Name10 As String = "ROSpecID"
    Protected Friend Const TypeNumber As UShort = 9

    ''' <summary>
    ''' Unsigned 32-bit identifier, read and written as four bytes.
    ''' </summary>
    Public Id As UInteger

    Sub New()
        MyBase.New()
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(11097)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7440))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7444))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        Id = reader.ReadUInt32()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(Id) ' 32 bits
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As Xml.XmlWriter)
        ' CObj boxes the value so the call binds to the object-valued WriteElement overload.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(11097), CObj(Id))
    End Sub
End Class

Friend NotInheritable Class SpecIndex
    Inherits CompactElement
    Protected Friend Const Name7 As String = "SpecIndex"
    Protected Friend Const TypeNumber As UShort = 14

    ''' <summary>
    ''' Unsigned 16-bit value, read and written as two bytes.
    ''' </summary>
    Public Index As UShort

    Sub New()
        MyBase.New()
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13589)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7448))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7452))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        Index = reader.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(Index) '16 bits
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As Xml.XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(13589), CObj(Index))
    End Sub
End Class

Friend NotInheritable Class InventoryParameterSpecID
    Inherits CompactElement
    Protected Friend Const Name9 As String = "InventoryParameterSpecID"
    Protected Friend Const TypeNumber As UShort = 10

    ''' <summary>
    ''' Unsigned 16-bit identifier; ReadValue and WriteValue both move exactly two bytes.
    ''' </summary>
    Public SpecId As UShort

    Sub New()
        MyBase.New()
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13608)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7456))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7460))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        SpecId = reader.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(SpecId)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As Xml.XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(13608), CObj(SpecId))
    End Sub
End Class

Friend NotInheritable Class AntennaID
    Inherits CompactElement
    Protected Friend Const Name5 As String = "AntennaID"
    Protected Friend Const TypeNumber As UShort = 1

    ''' <summary>
    ''' Unsigned 16-bit number; ReadValue ignores the length argument and always reads two bytes.
    ''' </summary>
    Public AntennaNumber As UShort

    Sub New()
        MyBase.New()
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(11230)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7464))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7468))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        AntennaNumber = reader.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(AntennaNumber)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As Xml.XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(11230), CObj(AntennaNumber))
    End Sub
End Class

Friend NotInheritable Class PeakRSSI
    Inherits CompactElement
    Protected Friend Const Name8 As String = "PeakRSSI"
    Protected Friend Const TypeNumber As UShort = 6

    ''' <summary>
    ''' Signed byte, so negative readings keep their sign through ReadSByte and through the SByte
    ''' overload of Write.
    ''' </summary>
    Public Rssi As SByte

    Sub New()
        MyBase.New()
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13657)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7472))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7476))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        Rssi = reader.ReadSByte()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(Rssi) ' 8 bits
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As Xml.XmlWriter)
        ' Boxed as SByte, so the XML text shows the signed value rather than the raw byte.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(13657), CObj(Rssi))
    End Sub
End Class
