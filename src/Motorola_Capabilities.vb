' Defines five command messages that each turn their fields into a fixed binary body, read that
' body back, and write the fields as XML elements. Every class overrides the same CommandMessage
' hooks: DecodeBody reads fields from a BigEndianReader in wire order, EncodeBody writes them to a
' PacketWriter in that same order, and WriteXmlBody emits named elements. Defaults, subtype ids,
' body lengths, bit positions and masks are read at run time from EmbeddedData by offset, and
' names come from StringResources. Three classes pack booleans and a small ExtraBits field into
' one byte, and each reader-taking constructor fills an instance from incoming data through
' Deserialize.
Imports System.Xml

#Region " FilterCapabilities "

''' <summary>
''' The body is a 32-bit Revision followed by one byte that holds three flags plus ExtraBits;
''' PersistenceCapabilities uses the same layout with its own offsets and element names.
''' </summary>
Friend NotInheritable Class FilterCapabilities
    Inherits CommandMessage

#Region " Constants "

    ''' <summary>
    ''' Each class pairs a TypeTag string with a MessageId constant, and the five classes here use
    ''' the distinct ids 200, 300, 51, 500 and 501.
    ''' </summary>
    Protected Friend Const TypeTag As String = "MotoFilterCapabilities"
    Protected Friend Const MessageId As UInt32 = 200

#End Region

#Region " Properties "

    Public Revision As UInt32                                               'UINT32
    Public FlagOne As Boolean                                               'BOOLEAN
    Public FlagTwo As Boolean                                               'BOOLEAN
    Public FlagThree As Boolean                                             'BOOLEAN
    ''' <summary>
    ''' Only the bits kept by the mask in DecodeBody and EncodeBody survive a round trip; any higher
    ''' ExtraBits bits are dropped on encode.
    ''' </summary>
    Public ExtraBits As Byte                                                'BYTE

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Defaults are looked up in EmbeddedData. CUInt throws OverflowException on a negative stored
    ''' value, and CByte throws on any value outside 0 to 255.
    ''' </summary>
    Public Sub New()
        Me.Revision = CUInt(EmbeddedData.ReadInt32(16596))
        Me.FlagOne = EmbeddedData.ReadInt32(16600) <> 0
        Me.FlagTwo = EmbeddedData.ReadInt32(16604) <> 0
        Me.FlagThree = EmbeddedData.ReadInt32(16608) <> 0
        Me.ExtraBits = CByte(EmbeddedData.ReadInt32(16612))
    End Sub

    ''' <summary>
    ''' ExtraBits is not a parameter of this overload, so it keeps the Byte default of 0 unless it
    ''' is assigned afterwards.
    ''' </summary>
    Public Sub New(ByVal Revision As UInt32, ByVal FlagOne As Boolean, ByVal FlagTwo As Boolean, ByVal FlagThree As Boolean)
        Me.Revision = Revision
        Me.FlagOne = FlagOne
        Me.FlagTwo = FlagTwo
        Me.FlagThree = FlagThree
    End Sub

    ''' <summary>
    ''' Hands the reader to the inherited Deserialize, so the reader must already be positioned at
    ''' this message's data.
    ''' </summary>
    Protected Friend Sub New(ByVal Data As BigEndianReader)
        Me.Deserialize(Data)
    End Sub

#End Region

#Region " Methods "

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(33716)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId() As UInt32
        Get
            ' The value is read from EmbeddedData on every access rather than cached; the CUShort
            ' in ContentLength below throws if the stored value lies outside 0 to 65535.
            Return CUInt(EmbeddedData.ReadInt32(16544))
        End Get
    End Property

    Public Overrides ReadOnly Property ContentLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(16548))
        End Get
    End Property

    Protected Overrides Sub DecodeBody( _
        ByVal Data As BigEndianReader, _
        ByVal ParamTypeID As UInt16)

        ' The field order must mirror EncodeBody, with the 4-byte Revision first and then the flag
        ' byte; reordering would shift every later field.
        Me.Revision = Data.ReadUInt32()
        Dim B As Byte = Data.ReadByte()
        ' All three flags and ExtraBits are taken from the same byte B, and each flag tests the
        ' single bit whose position is stored in EmbeddedData.
        Me.FlagOne = SerializationHelper.IsBitSet(B, EmbeddedData.ReadInt32(16552))
        Me.FlagTwo = SerializationHelper.IsBitSet(B, EmbeddedData.ReadInt32(16556))
        Me.FlagThree = SerializationHelper.IsBitSet(B, EmbeddedData.ReadInt32(16560))
        ' B is shifted right and then masked. If the shift were 5 and the mask 7, the byte &HA3
        ' (1010 0011) would give 101, so ExtraBits would be 5.
        Me.ExtraBits = CType((B >> EmbeddedData.ReadInt32(16564)) And EmbeddedData.ReadInt32(16568), Byte)
    End Sub

    Protected Overrides Sub EncodeBody( _
        ByVal Data As PacketWriter)

        Data.Write(Me.Revision)
        ' Temp starts from an embedded base value, and SetBit is then called for each flag's
        ' configured bit position.
        Dim Temp As Byte = CByte(EmbeddedData.ReadInt32(16572))
        SerializationHelper.SetBit(Temp, EmbeddedData.ReadInt32(16576), Me.FlagOne)
        SerializationHelper.SetBit(Temp, EmbeddedData.ReadInt32(16580), Me.FlagTwo)
        SerializationHelper.SetBit(Temp, EmbeddedData.ReadInt32(16584), Me.FlagThree)
        ' ExtraBits is masked before the left shift so that it cannot reach the flag bits, and the
        ' result is OR-ed in. CType to Byte throws OverflowException if the shifted value exceeds
        ' 255; with a mask of 7 and a shift of 5, the value 5 becomes 160.
        Temp = CType(Temp Or CType((Me.ExtraBits And EmbeddedData.ReadInt32(16588)) << EmbeddedData.ReadInt32(16592), Byte), Byte)
        Data.Write(Temp)
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal Document As XmlWriter)
        ' CObj passes Revision as an Object; the three flags are written as Boolean values, and
        ' ExtraBits is not written as an element.
        SerializationHelper.WriteElement(Document, StringResources.ReadString(490), CObj(Me.Revision))
        SerializationHelper.WriteElement(Document, StringResources.ReadString(35653), Me.FlagOne)
        SerializationHelper.WriteElement(Document, StringResources.ReadString(35702), Me.FlagTwo)
        SerializationHelper.WriteElement(Document, StringResources.ReadString(35767), Me.FlagThree)
    End Sub

#End Region

End Class

#End Region

#Region " PersistenceCapabilities "

''' <summary>
''' The wire layout, decode and encode are the same as in FilterCapabilities, but every offset,
''' default and element name is separate.
''' </summary>
Friend NotInheritable Class PersistenceCapabilities
    Inherits CommandMessage

#Region " Constants "

    Protected Friend Const TypeTag As String = "MotoPersistenceCapabilities"
    Protected Friend Const MessageId As UInt32 = 300

#End Region

#Region " Properties "

    Public Revision As UInt32                                               'UINT32
    Public FlagOne As Boolean                                               'BOOLEAN
    Public FlagTwo As Boolean                                               'BOOLEAN
    Public FlagThree As Boolean                                             'BOOLEAN
    Public ExtraBits As Byte                                                'BYTE

#End Region

#Region " Constructors "

    Public Sub New()
        ' These defaults come from offsets of their own, so this class can default differently
        ' from FilterCapabilities.
        Me.Revision = CUInt(EmbeddedData.ReadInt32(16668))
        Me.FlagOne = EmbeddedData.ReadInt32(16672) <> 0
        Me.FlagTwo = EmbeddedData.ReadInt32(16676) <> 0
        Me.FlagThree = EmbeddedData.ReadInt32(16680) <> 0
        Me.ExtraBits = CByte(EmbeddedData.ReadInt32(16684))
    End Sub

    Public Sub New(ByVal Revision As UInt32, ByVal FlagOne As Boolean, ByVal FlagTwo As Boolean, ByVal FlagThree As Boolean)
        Me.Revision = Revision
        Me.FlagOne = FlagOne
        Me.FlagTwo = FlagTwo
        Me.FlagThree = FlagThree
    End Sub

    Protected Friend Sub New(ByVal Data As BigEndianReader)
        Me.Deserialize(Data)
    End Sub

#End Region

#Region " Methods "

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(33761)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId() As UInt32
        Get
            Return CUInt(EmbeddedData.ReadInt32(16616))
        End Get
    End Property

    Public Overrides ReadOnly Property ContentLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(16620))
        End Get
    End Property

    Protected Overrides Sub DecodeBody( _
        ByVal Data As BigEndianReader, _
        ByVal ParamTypeID As UInt16)

        ' The order must match EncodeBody: the 4-byte Revision, then the one flag byte.
        Me.Revision = Data.ReadUInt32()
        Dim B As Byte = Data.ReadByte()
        Me.FlagOne = SerializationHelper.IsBitSet(B, EmbeddedData.ReadInt32(16624))
        Me.FlagTwo = SerializationHelper.IsBitSet(B, EmbeddedData.ReadInt32(16628))
        Me.FlagThree = SerializationHelper.IsBitSet(B, EmbeddedData.ReadInt32(16632))
        ' ExtraBits is the remainder of B after a right shift and a mask, both read from
        ' EmbeddedData.
        Me.ExtraBits = CType((B >> EmbeddedData.ReadInt32(16636)) And EmbeddedData.ReadInt32(16640), Byte)
    End Sub

    Protected Overrides Sub EncodeBody( _
        ByVal Data As PacketWriter)

        Data.Write(Me.Revision)
        Dim Temp As Byte = CByte(EmbeddedData.ReadInt32(16644))
        SerializationHelper.SetBit(Temp, EmbeddedData.ReadInt32(16648), Me.FlagOne)
        SerializationHelper.SetBit(Temp, EmbeddedData.ReadInt32(16652), Me.FlagTwo)
        SerializationHelper.SetBit(Temp, EmbeddedData.ReadInt32(16656), Me.FlagThree)
        ' The mask is applied before the left shift so that ExtraBits cannot overwrite the flag
        ' bits; a shifted value above 255 makes CType throw.
        Temp = CType(Temp Or CType((Me.ExtraBits And EmbeddedData.ReadInt32(16660)) << EmbeddedData.ReadInt32(16664), Byte), Byte)
        Data.Write(Temp)
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal Document As XmlWriter)
        SerializationHelper.WriteElement(Document, StringResources.ReadString(490), CObj(Me.Revision))
        SerializationHelper.WriteElement(Document, StringResources.ReadString(35862), Me.FlagOne)
        SerializationHelper.WriteElement(Document, StringResources.ReadString(35915), Me.FlagTwo)
        SerializationHelper.WriteElement(Document, StringResources.ReadString(35946), Me.FlagThree)
    End Sub

#End Region

End Class

#End Region

#Region " GeneralGetParams "

''' <summary>
''' The body is a single byte carrying a BeepPattern value.
''' </summary>
Friend NotInheritable Class GeneralGetParams
    Inherits CommandMessage

#Region " Constants "

    Protected Friend Const TypeTag As String = "MotoGeneralGetParams"
    Protected Friend Const MessageId As UInt32 = 51

#End Region

#Region " Properties "

    Public Parameter As BeepPattern

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Parameter stays at the zero value of BeepPattern.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal Parameter As BeepPattern)
        Me.Parameter = Parameter
    End Sub

    Protected Friend Sub New(ByVal Data As BigEndianReader)
        Me.Deserialize(Data)
    End Sub

#End Region

#Region " Methods "

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(33816)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId() As UInt32
        Get
            Return CUInt(EmbeddedData.ReadInt32(16688))
        End Get
    End Property

    Public Overrides ReadOnly Property ContentLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(16692))
        End Get
    End Property

    Protected Overrides Sub DecodeBody( _
        ByVal Data As BigEndianReader, _
        ByVal ParamTypeID As UInt16)

        ' Converting a Byte to an enum with CType does no range check, so a byte that matches no
        ' named BeepPattern member is kept as its raw number instead of being rejected.
        Me.Parameter = CType(Data.ReadByte(), BeepPattern)
    End Sub

    Protected Overrides Sub EncodeBody( _
        ByVal Data As PacketWriter)

        ' Writes the numeric value of the enum as one byte, the reverse of DecodeBody.
        Data.Write(CType(Me.Parameter, Byte))
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal Document As XmlWriter)
        ' Passes Parameter as System.Enum, so the element receives the enum value with its type
        ' rather than a plain number.
        SerializationHelper.WriteElement(Document, StringResources.ReadString(11030), CType(Me.Parameter, [Enum]))
    End Sub

#End Region

End Class

#End Region

#Region " RadioPowerState "

''' <summary>
''' The whole body is one byte, with IsOn in one configured bit and ExtraBits taken from the
''' remaining bits by a shift and a mask.
''' </summary>
Friend NotInheritable Class RadioPowerState
    Inherits CommandMessage

#Region " Constants "

    Protected Friend Const TypeTag As String = "MotoRadioPowerState"
    Protected Friend Const MessageId As UInt32 = 500

#End Region

#Region " Properties "

    Public IsOn As Boolean                                                  'BOOLEAN
    Public ExtraBits As Byte                                                'BYTE

#End Region

#Region " Constructors "

    Public Sub New()
        ' Only IsOn gets an embedded default; ExtraBits stays at 0.
        Me.IsOn = EmbeddedData.ReadInt32(16732) <> 0
    End Sub

    Public Sub New(ByVal IsOn As Boolean)
        Me.IsOn = IsOn
    End Sub

    Protected Friend Sub New(ByVal Data As BigEndianReader)
        Me.Deserialize(Data)
    End Sub

#End Region

#Region " Methods "

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(33857)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId() As UInt32
        Get
            Return CUInt(EmbeddedData.ReadInt32(16696))
        End Get
    End Property

    Public Overrides ReadOnly Property ContentLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(16700))
        End Get
    End Property

    Protected Overrides Sub DecodeBody( _
        ByVal Data As BigEndianReader, _
        ByVal ParamTypeID As UInt16)

        Dim B As Byte = Data.ReadByte()
        ' IsOn tests one bit of B, and the same byte then supplies ExtraBits on the next line.
        Me.IsOn = SerializationHelper.IsBitSet(B, EmbeddedData.ReadInt32(16704))
        Me.ExtraBits = CType((B >> EmbeddedData.ReadInt32(16708)) And EmbeddedData.ReadInt32(16712), Byte)
    End Sub

    Protected Overrides Sub EncodeBody( _
        ByVal Data As PacketWriter)

        ' Temp starts from an embedded base value, and IsOn's bit is then set on it.
        Dim Temp As Byte = CByte(EmbeddedData.ReadInt32(16716))
        SerializationHelper.SetBit(Temp, EmbeddedData.ReadInt32(16720), Me.IsOn)
        ' ExtraBits is masked, shifted and OR-ed in, and CType to Byte throws if the shifted value
        ' exceeds 255.
        Temp = CType(Temp Or CType((Me.ExtraBits And EmbeddedData.ReadInt32(16724)) << EmbeddedData.ReadInt32(16728), Byte), Byte)
        Data.Write(Temp)
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal Document As XmlWriter)
        SerializationHelper.WriteElement(Document, StringResources.ReadString(36009), Me.IsOn)
    End Sub

#End Region

End Class

#End Region

#Region " RadioUpdateStatusInfo "

''' <summary>
''' The body is two plain bytes with no bit packing.
''' </summary>
Friend NotInheritable Class RadioUpdateStatusInfo
    Inherits CommandMessage

#Region " Constants "

    Protected Friend Const TypeTag As String = "MotoRadioUpdateStatusInfo"
    Protected Friend Const MessageId As UInt32 = 501

#End Region

#Region " Properties "

    Public StatusCode As Byte                                               'BYTE
    Public UpdateCount As Byte                                              'BYTE

#End Region

#Region " Constructors "

    Public Sub New()
        ' CByte throws OverflowException if either embedded default lies outside 0 to 255.
        Me.StatusCode = CByte(EmbeddedData.ReadInt32(16744))
        Me.UpdateCount = CByte(EmbeddedData.ReadInt32(16748))
    End Sub

    Public Sub New(ByVal StatusCode As Byte, ByVal UpdateCount As Byte)
        Me.StatusCode = StatusCode
        Me.UpdateCount = UpdateCount
    End Sub

    Protected Friend Sub New(ByVal Data As BigEndianReader)
        Me.Deserialize(Data)
    End Sub

#End Region

#Region " Methods "

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(33896)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId() As UInt32
        Get
            Return CUInt(EmbeddedData.ReadInt32(16736))
        End Get
    End Property

    Public Overrides ReadOnly Property ContentLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(16740))
        End Get
    End Property

    Protected Overrides Sub DecodeBody( _
        ByVal Data As BigEndianReader, _
        ByVal ParamTypeID As UInt16)

        ' StatusCode is read first and UpdateCount second, which is the same order EncodeBody
        ' writes them.
        Me.StatusCode = Data.ReadByte()
        Me.UpdateCount = Data.ReadByte()
    End Sub

    Protected Overrides Sub EncodeBody( _
        ByVal Data As PacketWriter)

        Data.Write(Me.StatusCode)
        Data.Write(Me.UpdateCount)
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal Document As XmlWriter)
        ' CObj passes each Byte as an Object, as the capability classes do for Revision.
        SerializationHelper.WriteElement(Document, StringResources.ReadString(36040), CObj(Me.StatusCode))
        SerializationHelper.WriteElement(Document, StringResources.ReadString(36077), CObj(Me.UpdateCount))
    End Sub

#End Region

End Class

#End Region
