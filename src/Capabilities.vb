' Four capability messages derived from CommandMessage, each holding a version number and one or
' more on/off flags, carried between a binary body and XML. In each class, EncodeBody writes the
' version and then packs the flags and a PackedBits field into one bit field, and DecodeBody reads
' them back in that same order. The reader constructor hands its reader to the inherited
' Deserialize. Bit positions, masks, shifts, default field values, SubtypeId and ContentLength
' come from EmbeddedData at fixed offsets, and display and XML names come from StringResources, so
' a layout change lives in those tables rather than in literals here. WriteXmlBody writes only the
' version and the flags.
Imports System.Xml

''' <summary>
''' Binary body is a four-byte version followed by one byte holding three flags plus PackedBits.
''' </summary>
Friend NotInheritable Class GeneralCapabilities
    Inherits CommandMessage

    Protected Friend Const ElementName As String = "MotoGeneralCapabilities"
    Protected Friend Const TypeCode13 As UInteger = 1UI

    Public Version As UInteger
    Public IsLocationSupported As Boolean
    Public IsAutonomousSupported As Boolean
    Public IsTagEventsSupported As Boolean
    ''' <summary>
    ''' Holds the bits of the flag byte that DecodeBody extracts and EncodeBody merges back in; XML
    ''' output leaves it out.
    ''' </summary>
    Public PackedBits As Byte

    ''' <summary>
    ''' Every field takes its default from EmbeddedData; for the flags, any nonzero table value
    ''' means True.
    ''' </summary>
    Public Sub New()
        Version = CUInt(EmbeddedData.ReadInt32(16344))
        IsLocationSupported = EmbeddedData.ReadInt32(16348) <> 0
        IsAutonomousSupported = EmbeddedData.ReadInt32(16352) <> 0
        IsTagEventsSupported = EmbeddedData.ReadInt32(16356) <> 0
        PackedBits = CByte(EmbeddedData.ReadInt32(16360))
    End Sub

    ''' <summary>
    ''' PackedBits is not assigned here, so it keeps the Byte default of 0 and contributes no bits
    ''' when encoded.
    ''' </summary>
    Public Sub New( _
            ByVal version As UInteger _
            , ByVal isLocationSupported As Boolean _
            , ByVal isAutonomousSupported As Boolean _
            , ByVal isTagEventsSupported As Boolean)
        Me.Version = version
        Me.IsLocationSupported = isLocationSupported
        Me.IsAutonomousSupported = isAutonomousSupported
        Me.IsTagEventsSupported = isTagEventsSupported
    End Sub

    ''' <summary>
    ''' Only Deserialize runs here, so fields start at type defaults (0 and False) rather than the
    ''' EmbeddedData values used by the parameterless constructor.
    ''' </summary>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(33494)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId() As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(16292))
        End Get
    End Property

    Public Overrides ReadOnly Property ContentLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(16296))
        End Get
    End Property

    ''' <summary>
    ''' The length argument is not consulted: exactly five bytes are read, a UInt32 and then one
    ''' byte. Each flag is a single bit of that byte at a position from EmbeddedData, and PackedBits
    ''' is the byte shifted right and then masked.
    ''' </summary>
    Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
        Version = reader.ReadUInt32()
        Dim bits As Byte = reader.ReadByte()
        IsLocationSupported = SerializationHelper.IsBitSet(bits, EmbeddedData.ReadInt32(16300))
        IsAutonomousSupported = SerializationHelper.IsBitSet(bits, EmbeddedData.ReadInt32(16304))
        IsTagEventsSupported = SerializationHelper.IsBitSet(bits, EmbeddedData.ReadInt32(16308))
        ' Shifting a Byte in Visual Basic masks the shift count to the range 0 to 7, so a table
        ' shift above 7 wraps around.
        PackedBits = CByte((bits >> EmbeddedData.ReadInt32(16312)) And EmbeddedData.ReadInt32(16316))
    End Sub

    ''' <summary>
    ''' Must write in the order DecodeBody reads: version first, then the single flag byte.
    ''' </summary>
    Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
        writer.Write(Version)
        ' The byte starts from a table value instead of zero, so any bits set in it outside the
        ' flag positions are sent unchanged.
        Dim bits As Byte = CByte(EmbeddedData.ReadInt32(16320))
        SerializationHelper.SetBit(bits, EmbeddedData.ReadInt32(16324), IsLocationSupported)
        SerializationHelper.SetBit(bits, EmbeddedData.ReadInt32(16328), IsAutonomousSupported)
        SerializationHelper.SetBit(bits, EmbeddedData.ReadInt32(16332), IsTagEventsSupported)
        ' Masking comes before the shift. For example, with a mask of 3 and a shift of 5, a
        ' PackedBits of 6 is masked to 2 and becomes 64. Under default overflow checking, CByte
        ' throws OverflowException if the shifted value is above 255.
        bits = bits Or CByte((PackedBits And EmbeddedData.ReadInt32(16336)) << EmbeddedData.ReadInt32(16340))
        writer.Write(bits)
    End Sub

    ''' <summary>
    ''' The XML form holds the version and the three flags, so PackedBits does not survive a trip
    ''' through XML.
    ''' </summary>
    Protected Overrides Sub WriteXmlBody(ByVal writer As XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(490), CObj(Version))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(35256), IsLocationSupported)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(35319), IsAutonomousSupported)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(35386), IsTagEventsSupported)
    End Sub
End Class

''' <summary>
''' Same five-byte layout as GeneralCapabilities, but the flag byte carries a single flag plus
''' PackedBits.
''' </summary>
Friend NotInheritable Class AutonomousCapabilities
    Inherits CommandMessage

    Protected Friend Const ElementName As String = "MotoAutonomouseCapabilities"
    Protected Friend Const TypeCode14 As UInteger = 100UI

    Public Version As UInteger
    Public IsEnabled As Boolean
    Public PackedBits As Byte

    Public Sub New()
        Version = CUInt(EmbeddedData.ReadInt32(16400))
        IsEnabled = EmbeddedData.ReadInt32(16404) <> 0
        PackedBits = CByte(EmbeddedData.ReadInt32(16408))
    End Sub

    ''' <summary>
    ''' PackedBits keeps its Byte default of 0.
    ''' </summary>
    Public Sub New(ByVal version As UInteger, ByVal isEnabled As Boolean)
        Me.Version = version
        Me.IsEnabled = isEnabled
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(33541)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId() As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(16364))
        End Get
    End Property

    Public Overrides ReadOnly Property ContentLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(16368))
        End Get
    End Property

    ''' <summary>
    ''' Reads a UInt32 version and one byte; IsEnabled is one bit of that byte and PackedBits is the
    ''' shifted, masked remainder.
    ''' </summary>
    Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
        Version = reader.ReadUInt32()
        Dim bits As Byte = reader.ReadByte()
        IsEnabled = SerializationHelper.IsBitSet(bits, EmbeddedData.ReadInt32(16372))
        PackedBits = CByte((bits >> EmbeddedData.ReadInt32(16376)) And EmbeddedData.ReadInt32(16380))
    End Sub

    Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
        writer.Write(Version)
        Dim bits As Byte = CByte(EmbeddedData.ReadInt32(16384))
        SerializationHelper.SetBit(bits, EmbeddedData.ReadInt32(16388), IsEnabled)
        ' Same mask-then-shift merge as GeneralCapabilities, with its own table offsets, and the
        ' same CByte overflow rule.
        bits = bits Or CByte((PackedBits And EmbeddedData.ReadInt32(16392)) << EmbeddedData.ReadInt32(16396))
        writer.Write(bits)
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal writer As XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(490), CObj(Version))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(35429), IsEnabled)
    End Sub
End Class

''' <summary>
''' Two flags share the flag byte with PackedBits. PackedBits is a UShort, but it is filled from and
''' written back into a single byte.
''' </summary>
Friend NotInheritable Class TagEventsGenerationCapabilities
    Inherits CommandMessage

    Protected Friend Const ElementName As String = "MotoTagEventsGenerationCapabilities"
    Protected Friend Const TypeCode12 As UInteger = 120UI

    Public Version As UInteger
    Public IsTagEventsEnabled As Boolean
    Public IsGenerationEnabled As Boolean
    Public PackedBits As UShort

    ''' <summary>
    ''' PackedBits is assigned twice from different offsets; the final assignment is the value that
    ''' stays.
    ''' </summary>
    Public Sub New()
        PackedBits = CUShort(EmbeddedData.ReadInt32(16456))
        Version = CUInt(EmbeddedData.ReadInt32(16460))
        IsTagEventsEnabled = EmbeddedData.ReadInt32(16464) <> 0
        IsGenerationEnabled = EmbeddedData.ReadInt32(16468) <> 0
        PackedBits = CUShort(EmbeddedData.ReadInt32(16472))
    End Sub

    Public Sub New(ByVal version As UInteger, ByVal isTagEventsEnabled As Boolean, ByVal isGenerationEnabled As Boolean)
        PackedBits = CUShort(EmbeddedData.ReadInt32(16476))
        Me.Version = version
        Me.IsTagEventsEnabled = isTagEventsEnabled
        Me.IsGenerationEnabled = isGenerationEnabled
    End Sub

    ''' <summary>
    ''' PackedBits is seeded from EmbeddedData before Deserialize runs.
    ''' </summary>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        PackedBits = CUShort(EmbeddedData.ReadInt32(16480))
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(33596)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId() As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(16412))
        End Get
    End Property

    Public Overrides ReadOnly Property ContentLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(16416))
        End Get
    End Property

    Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
        Version = reader.ReadUInt32()
        Dim bits As Byte = reader.ReadByte()
        IsTagEventsEnabled = SerializationHelper.IsBitSet(bits, EmbeddedData.ReadInt32(16420))
        IsGenerationEnabled = SerializationHelper.IsBitSet(bits, EmbeddedData.ReadInt32(16424))
        ' The result is narrowed to Byte before it widens into the UShort, so PackedBits never
        ' exceeds 255 after decoding.
        PackedBits = CByte((bits >> EmbeddedData.ReadInt32(16428)) And EmbeddedData.ReadInt32(16432))
    End Sub

    Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
        writer.Write(Version)
        Dim bits As Byte = CByte(EmbeddedData.ReadInt32(16436))
        SerializationHelper.SetBit(bits, EmbeddedData.ReadInt32(16440), IsTagEventsEnabled)
        SerializationHelper.SetBit(bits, EmbeddedData.ReadInt32(16444), IsGenerationEnabled)
        ' Only the bits kept by the mask are shifted in, and CByte throws under default overflow
        ' checking if the shifted value passes 255.
        bits = bits Or CByte((PackedBits And EmbeddedData.ReadInt32(16448)) << EmbeddedData.ReadInt32(16452))
        writer.Write(bits)
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal writer As XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(490), CObj(Version))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(35478), IsTagEventsEnabled)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(35551), IsGenerationEnabled)
    End Sub
End Class

''' <summary>
''' Body is a four-byte version, a four-byte flag word holding IsEnabled and PackedBits, and a
''' trailing byte Extra: nine bytes in all.
''' </summary>
Friend NotInheritable Class LocationCapabilities
    Inherits CommandMessage

    Protected Friend Const ElementName As String = "MotoLocationCapabilities"
    Protected Friend Const TypeCode7 As UInteger = 130UI

    Public Version As UInteger
    Public IsEnabled As Boolean
    Public PackedBits As UInteger
    Public Extra As Byte

    Public Sub New()
        Version = CUInt(EmbeddedData.ReadInt32(16520))
        IsEnabled = EmbeddedData.ReadInt32(16524) <> 0
        PackedBits = CUInt(EmbeddedData.ReadInt32(16528))
        Extra = CByte(EmbeddedData.ReadInt32(16532))
    End Sub

    ''' <summary>
    ''' Unlike the other classes, this constructor also sets PackedBits and Extra from EmbeddedData.
    ''' </summary>
    Public Sub New(ByVal version As UInteger, ByVal isEnabled As Boolean)
        Me.Version = version
        Me.IsEnabled = isEnabled
        PackedBits = CUInt(EmbeddedData.ReadInt32(16536))
        Extra = CByte(EmbeddedData.ReadInt32(16540))
    End Sub

    ''' <summary>
    ''' Fields stay at type defaults until Deserialize fills them.
    ''' </summary>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(33667)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId() As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(16484))
        End Get
    End Property

    Public Overrides ReadOnly Property ContentLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(16488))
        End Get
    End Property

    ''' <summary>
    ''' Read order is the version, a 32-bit flag word, then Extra as a plain byte; EncodeBody writes
    ''' in the same order.
    ''' </summary>
    Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
        Version = reader.ReadUInt32()
        Dim bits As UInteger = reader.ReadUInt32()
        IsEnabled = SerializationHelper.IsBitSet(bits, EmbeddedData.ReadInt32(16492))
        ' For a UInteger, Visual Basic masks the shift count to the range 0 to 31.
        PackedBits = (bits >> EmbeddedData.ReadInt32(16496)) And CUInt(EmbeddedData.ReadInt32(16500))
        Extra = reader.ReadByte()
    End Sub

    Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
        writer.Write(Version)
        Dim bits As UInteger = CUInt(EmbeddedData.ReadInt32(16504))
        SerializationHelper.SetBit(bits, EmbeddedData.ReadInt32(16508), IsEnabled)
        ' UInteger And Integer widens to Long in Visual Basic, so the shift is done in 64 bits.
        ' Under default overflow checking, CUInt then throws if the result exceeds 4294967295.
        bits = bits Or CUInt((PackedBits And EmbeddedData.ReadInt32(16512)) << EmbeddedData.ReadInt32(16516))
        writer.Write(bits)
        ' Extra goes last, after the flag word, to match DecodeBody.
        writer.Write(Extra)
    End Sub

    ''' <summary>
    ''' PackedBits and Extra are left out of the XML form.
    ''' </summary>
    Protected Overrides Sub WriteXmlBody(ByVal writer As XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(490), CObj(Version))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(35600), IsEnabled)
    End Sub
End Class
