' Defines command messages that each carry a persistence name, a numeric type code, a display name
' from StringResources, and a subtype id and content length read from EmbeddedData. Most bodies
' start with a flag byte or 32-bit word. Boolean flags and a small numeric field are packed into
' it, using bit positions, shifts and masks that also come from EmbeddedData. Nested protocol
' elements follow. DecodeBody must read fields in the same order that EncodeBody writes them, and
' ContentLength must match the bytes EncodeBody produces. WriteXmlBody emits an XML view of
' selected fields.
Imports System.Xml

#Region "Common Params"
#Region "Communication Control/Config Params"
''' <summary>
''' Filter settings message: a packed 32-bit word holding ShowHidden and Mode, followed by a
''' variable list of protocol elements.
''' </summary>
Friend NotInheritable Class FilterList
    Inherits CommandMessage
    Protected Friend Const PersistenceName As String = "MotoFilterList"
    Protected Friend Const TypeCode8 As UInteger = 255
    Public ShowHidden As Boolean
    ''' <summary>
    ''' Shares the leading 32-bit word with ShowHidden; only the bits kept by the mask survive
    ''' encoding.
    ''' </summary>
    Public Mode As UInteger
    Public Items As List(Of ProtocolElement)

    Public Sub New()
        Me.Items = New List(Of ProtocolElement)()
    End Sub
    Public Sub New(ByVal ShowHidden As Boolean)
        Me.ShowHidden = ShowHidden
        Me.Items = New List(Of ProtocolElement)()
    End Sub
    ''' <summary>
    ''' Unlike the other constructors, this one does not create Items itself; the list comes from
    ''' whatever Deserialize assigns.
    ''' </summary>
    Protected Friend Sub New(ByVal buffReader As BigEndianReader)
        Deserialize(buffReader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(34443)
        End Get
    End Property
    Public Overrides ReadOnly Property SubtypeId() As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(16892))
        End Get
    End Property
    Public Overrides ReadOnly Property ContentLength() As UShort
        Get
            ' Fixed prefix size plus the serialized size of every element in Items, so the length
            ' grows with the list.
            Return CUShort(EmbeddedData.ReadInt32(16896) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(Items))
        End Get
    End Property
    Protected Overrides Sub DecodeBody(ByVal buffReader As BigEndianReader, ByVal totalSize As UShort)
        Dim followingAddress As Long
        Dim value As UInteger
        ' The start position is recorded so the bytes consumed by the packed word can be
        ' subtracted from totalSize afterwards.
        followingAddress = buffReader.Position
        value = buffReader.ReadUInt32()
        ShowHidden = SerializationHelper.IsBitSet(value, EmbeddedData.ReadInt32(16900))
        ' Shifts the field down and then masks it; for instance, if the shift were 1 and the mask
        ' 3, the word 0b1101 would yield Mode 2.
        Mode = CUInt((value >> EmbeddedData.ReadInt32(16904)) And EmbeddedData.ReadInt32(16908))
        'Now read the filter List
        Dim remainingBytes As UShort
        ' Whatever the word left of the body belongs to the element list; for example, totalSize
        ' 20 with 4 bytes already read leaves 16 bytes for ParseElements.
        remainingBytes = CUShort(totalSize - CUShort(buffReader.Position - followingAddress))
        Items = ProtocolElement.ParseElements(buffReader, remainingBytes)
    End Sub
    Protected Overrides Sub EncodeBody(ByVal buffWriter As PacketWriter)
        ' Starts from a base word from EmbeddedData; the flag bit and the Mode field are then
        ' merged into it.
        Dim value As UInteger = CUInt(EmbeddedData.ReadInt32(16912))
        SerializationHelper.SetBit(value, EmbeddedData.ReadInt32(16916), ShowHidden)
        ' Masking before shifting keeps an oversized Mode from spilling into neighbouring bits;
        ' with a mask of 3, a Mode of 7 would be sent as 3.
        value = value Or CUInt((Mode And EmbeddedData.ReadInt32(16920)) << EmbeddedData.ReadInt32(16924))
        buffWriter.Write(value)
        'Write the filters
        buffWriter.Write(Of ProtocolElement)(Items)
    End Sub
    Protected Overrides Sub WriteXmlBody(ByVal writer As XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(36754), ShowHidden)
        SerializationHelper.WriteElement(Of ProtocolElement)(writer, StringResources.ReadString(11057), Items)
    End Sub
End Class

''' <summary>
''' Persistence settings message whose whole body is a single byte holding three flags and a Level
''' field.
''' </summary>
Friend NotInheritable Class SaveParams
    Inherits CommandMessage
    Protected Friend Const PersistenceName As String = "MotoPersistenceSaveParams"
    Protected Friend Const TypeCode10 As UInteger = 350
    Public SaveOnExit As Boolean
    Public SaveBackup As Boolean
    Public SaveCompressed As Boolean
    Public Level As Byte
    ''' <summary>
    ''' Initial flag and Level values come from EmbeddedData rather than the type defaults.
    ''' </summary>
    Public Sub New()
        SaveOnExit = CBool(EmbeddedData.ReadInt32(16980))
        SaveBackup = CBool(EmbeddedData.ReadInt32(16984))
        SaveCompressed = CBool(EmbeddedData.ReadInt32(16988))
        Level = CByte(EmbeddedData.ReadInt32(16992))
    End Sub
    ''' <summary>
    ''' Level is not set here, so it stays at the Byte default of zero.
    ''' </summary>
    Public Sub New(ByVal SaveOnExit As Boolean, ByVal SaveBackup As Boolean, ByVal SaveCompressed As Boolean)
        Me.SaveOnExit = SaveOnExit
        Me.SaveBackup = SaveBackup
        Me.SaveCompressed = SaveCompressed
    End Sub
    Protected Friend Sub New(ByVal buffReader As BigEndianReader)
        Deserialize(buffReader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(34472)
        End Get
    End Property
    Public Overrides ReadOnly Property SubtypeId() As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(16928))
        End Get
    End Property
    Public Overrides ReadOnly Property ContentLength() As UShort
        Get
            ' The length is constant because every field fits in the one byte EncodeBody writes.
            Return CUShort(EmbeddedData.ReadInt32(16932))
        End Get
    End Property
    ''' <summary>
    ''' totalSize is not consulted; exactly one byte is consumed whatever the declared size.
    ''' </summary>
    Protected Overrides Sub DecodeBody(ByVal buffReader As BigEndianReader, ByVal totalSize As UShort)
        Dim value As Byte
        value = buffReader.ReadByte()
        SaveOnExit = SerializationHelper.IsBitSet(value, EmbeddedData.ReadInt32(16936))
        SaveBackup = SerializationHelper.IsBitSet(value, EmbeddedData.ReadInt32(16940))
        SaveCompressed = SerializationHelper.IsBitSet(value, EmbeddedData.ReadInt32(16944))
        Level = CByte((value >> EmbeddedData.ReadInt32(16948)) And EmbeddedData.ReadInt32(16952))
    End Sub
    Protected Overrides Sub EncodeBody(ByVal buffWriter As PacketWriter)
        Dim [byte] As Byte = CByte(EmbeddedData.ReadInt32(16956))
        SerializationHelper.SetBit([byte], EmbeddedData.ReadInt32(16960), SaveOnExit)
        SerializationHelper.SetBit([byte], EmbeddedData.ReadInt32(16964), SaveBackup)
        SerializationHelper.SetBit([byte], EmbeddedData.ReadInt32(16968), SaveCompressed)
        ' Level is masked and then shifted into its bit range alongside the three flags, mirroring
        ' the extraction in DecodeBody.
        [byte] = [byte] Or CByte((Level And EmbeddedData.ReadInt32(16972)) << EmbeddedData.ReadInt32(16976))
        buffWriter.Write([byte])
    End Sub
    Protected Overrides Sub WriteXmlBody(ByVal writer As XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(36785), SaveOnExit)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(36820), SaveBackup)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(36849), SaveCompressed)
    End Sub
End Class

''' <summary>
''' Default specification message: a flag byte with IsDefault and Mode, then an RoSpec header, then
''' a list of AccessSpec entries.
''' </summary>
Friend NotInheritable Class DefaultSpec
    Inherits CommandMessage
    Protected Friend Const PersistenceName As String = "MotoDefaultSpec"
    Protected Friend Const TypeCode5 As UInteger = 102
    Public IsDefault As Boolean
    Public Mode As Byte

    Public Header As RoSpec
    Public Tags As List(Of AccessSpec)

    Public Sub New()
        Tags = New List(Of AccessSpec)()
    End Sub
    Protected Friend Sub New(ByVal buffReader As BigEndianReader)
        Deserialize(buffReader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(34523)
        End Get
    End Property
    Public Overrides ReadOnly Property SubtypeId() As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(16996))
        End Get
    End Property
    Public Overrides ReadOnly Property ContentLength() As UShort
        Get
            ' Adds the fixed prefix, the header's serialized size and the combined size of all
            ' Tags.
            Return CUShort(EmbeddedData.ReadInt32(17000) + SerializationHelper.GetSerializedLength(Header)) + SerializationHelper.GetSerializedLength(Of AccessSpec)(Tags)
        End Get
    End Property
    Protected Overrides Sub DecodeBody(ByVal buffReader As BigEndianReader, ByVal totalSize As UShort)
        Dim followingAddress As Long
        Dim value As Byte
        followingAddress = buffReader.Position
        value = buffReader.ReadByte()
        IsDefault = SerializationHelper.IsBitSet(value, EmbeddedData.ReadInt32(17004))
        Mode = CByte((value >> EmbeddedData.ReadInt32(17008)) And EmbeddedData.ReadInt32(17012))
        Header = New RoSpec()
        ' The header is read in place before the remainder is computed, so its bytes are excluded
        ' from the element list.
        Header.Deserialize(buffReader)
        Dim elements As List(Of ProtocolElement)
        Dim remainingBytes As UShort
        ' For example, totalSize 40, one flag byte and a 12-byte header leave 27 bytes for the
        ' trailing elements.
        remainingBytes = CUShort(totalSize - CUShort(buffReader.Position - followingAddress))
        elements = ProtocolElement.ParseElements(buffReader, remainingBytes)
        ' Only AccessSpec entries are taken from the generically parsed elements; the three
        ' selection arguments come from EmbeddedData.
        Tags = SerializationHelper.ExtractRange(Of AccessSpec)(elements, EmbeddedData.ReadInt32(17016), EmbeddedData.ReadInt32(17020), EmbeddedData.ReadInt32(17024))
    End Sub
    Protected Overrides Sub EncodeBody(ByVal buffWriter As PacketWriter)
        Dim [byte] As Byte = CByte(EmbeddedData.ReadInt32(17028))
        SerializationHelper.SetBit([byte], EmbeddedData.ReadInt32(17032), IsDefault)
        [byte] = [byte] Or CByte((Mode And EmbeddedData.ReadInt32(17036)) << EmbeddedData.ReadInt32(17040))
        buffWriter.Write([byte])
        ' Flag byte, header, then tags; changing this order would break decoding by DecodeBody.
        buffWriter.Write(Header)
        buffWriter.Write(Of AccessSpec)(Tags)
    End Sub
    Protected Overrides Sub WriteXmlBody(ByVal writer As XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(36904), IsDefault)
        SerializationHelper.WriteElement(Of RoSpec)(writer, StringResources.ReadString(11084), Header)
        SerializationHelper.WriteElement(Of AccessSpec)(writer, StringResources.ReadString(11114), Tags)
    End Sub
End Class
#End Region

#Region "Generic Params"
''' <summary>
''' Message whose body is nothing but a list of protocol elements.
''' </summary>
Friend NotInheritable Class TagEventList
    Inherits CommandMessage
    Protected Friend Const PersistenceName As String = "MotoTagEventList"
    Protected Friend Const TypeCode11 As UInteger = 123

    Public Events As List(Of ProtocolElement)

    Public Sub New()
        Events = New List(Of ProtocolElement)()
    End Sub
    Protected Friend Sub New(ByVal buffReader As BigEndianReader)
        Deserialize(buffReader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(34554)
        End Get
    End Property
    Public Overrides ReadOnly Property SubtypeId() As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(17044))
        End Get
    End Property
    Public Overrides ReadOnly Property ContentLength() As UShort
        Get
            ' No fixed prefix: the length is just the serialized size of Events, and an empty list
            ' gives zero.
            Return SerializationHelper.GetSerializedLength(Of ProtocolElement)(Events)
        End Get
    End Property
    Protected Overrides Sub DecodeBody(ByVal buffReader As BigEndianReader, ByVal totalSize As UShort)
        Dim followingAddress As Long
        followingAddress = buffReader.Position
        Dim remainingBytes As UShort
        ' Nothing is read between capturing the position and this subtraction, so the difference
        ' is zero and remainingBytes equals totalSize.
        remainingBytes = CUShort(totalSize - CUShort(buffReader.Position - followingAddress))
        Events = ProtocolElement.ParseElements(buffReader, remainingBytes)
    End Sub
    Protected Overrides Sub EncodeBody(ByVal buffWriter As PacketWriter)
        buffWriter.Write(Of ProtocolElement)(Events)
    End Sub
    Protected Overrides Sub WriteXmlBody(ByVal writer As XmlWriter)
        SerializationHelper.WriteElement(Of ProtocolElement)(writer, StringResources.ReadString(11057), Events)
    End Sub
End Class

''' <summary>
''' Single tag event: a one-byte result kind followed by a 64-bit timestamp.
''' </summary>
Friend NotInheritable Class TagEventEntry
    Inherits CommandMessage
    Protected Friend Const PersistenceName As String = "MotoTagEventEntry"
    Protected Friend Const TypeCode6 As UInteger = 124
    Public Kind As AccessResult
    Public Timestamp As ULong

    Public Sub New()
    End Sub
    Protected Friend Sub New(ByVal buffReader As BigEndianReader)
        Deserialize(buffReader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(34587)
        End Get
    End Property
    Public Overrides ReadOnly Property SubtypeId() As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(17048))
        End Get
    End Property
    Public Overrides ReadOnly Property ContentLength() As UShort
        Get
            ' Constant because both fields have fixed sizes.
            Return CUShort(EmbeddedData.ReadInt32(17052))
        End Get
    End Property
    Protected Overrides Sub DecodeBody(ByVal buffReader As BigEndianReader, ByVal totalSize As UShort)
        ' Kind is read before Timestamp, matching the order EncodeBody writes them.
        Kind = CType(buffReader.ReadByte(), AccessResult)
        Timestamp = buffReader.ReadUInt64()
    End Sub
    Protected Overrides Sub EncodeBody(ByVal buffWriter As PacketWriter)
        ' Kind travels as a single byte, so only AccessResult values that fit in a byte
        ' round-trip.
        buffWriter.Write(CByte(Kind))
        buffWriter.Write(Timestamp)
    End Sub
    Protected Overrides Sub WriteXmlBody(ByVal writer As XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(20324), DirectCast(Kind, [Enum]))
        ' The timestamp is passed as an Object, which selects the object-taking WriteElement
        ' overload.
        SerializationHelper.WriteElement(writer, StringResources.ReadString(17477), CObj(Timestamp))
    End Sub
End Class
#End Region
#End Region
