' Defines tag-related protocol messages, each a sealed CommandMessage subclass with a constant
' element name and message id, a display name taken from StringResources, and a subtype id and
' fixed length base read from EmbeddedData. DecodeBody fills the public fields from a
' BigEndianReader, EncodeBody writes the same fields in the same order to a PacketWriter, and
' WriteXmlBody emits them as XML elements. A message is built either empty or with values for
' sending, or from a reader through the base Deserialize. Because encode and decode walk the
' fields in one fixed order, changing a field's position means changing both methods together.
Imports System.Xml

#Region "TAG Filter - 0xFD"
Friend NotInheritable Class RssiFilterRangeMessage
    Inherits CommandMessage

    ''' <summary>
    ''' ElementName and MessageId are compile-time constants, while Name and SubtypeId are looked up
    ''' at run time from resources.
    ''' </summary>
    Protected Friend Const ElementName As String = "MotoFilterRSSIRange"
    Protected Friend Const MessageId As UInteger = &HFD

    Public Mode As FrameType
    Public [Option] As Byte
    Public Ranges As List(Of ProtocolElement)

    ''' <summary>
    ''' Creating the empty list here lets ContentLength and EncodeBody run on a new message without
    ''' a null Ranges.
    ''' </summary>
    Public Sub New()
        Ranges = New List(Of ProtocolElement)()
    End Sub

    ''' <summary>
    ''' Unlike the parameterless constructor, this one does not create Ranges, so its value is
    ''' whatever Deserialize leaves there.
    ''' </summary>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Call Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(34227)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(16808))
        End Get
    End Property

    Public Overrides ReadOnly Property ContentLength As UShort
        Get
            ' The fixed part from EmbeddedData is added to the serialized size of the range
            ' elements, and the total must fit in 16 bits.
            Return CUShort(EmbeddedData.ReadInt32(16812) + SerializationHelper.GetSerializedLength(Ranges))
        End Get
    End Property

    Protected Overrides Sub DecodeBody(reader As BigEndianReader, length As UShort)
        ' The start position is captured so the bytes consumed by the two header fields can be
        ' measured rather than assumed.
        Dim StartPosition As Int64 = reader.Position

        Me.Mode = CType(reader.ReadByte(), FrameType)
        Me.[Option] = reader.ReadByte()

        ' The range list gets whatever remains of ValueLength after Mode and Option, e.g. a
        ' ValueLength of 10 leaves 8 bytes for the ranges.
        Dim remaining As UShort = ValueLength - CUShort(reader.Position - StartPosition)

        ' ParseElements is bounded by the remaining count, so it stops at the end of this
        ' message's body instead of reading into the next one.
        Me.Ranges = ProtocolElement.ParseElements(reader, remaining)
    End Sub

    Protected Overrides Sub EncodeBody(writer As PacketWriter)
        ' The enum is narrowed to one byte, matching the single ReadByte used to decode it.
        writer.Write(CByte(Mode))
        writer.Write([Option])
        writer.Write(Ranges)
    End Sub

    Protected Overrides Sub WriteXmlBody(xml As XmlWriter)
        SerializationHelper.WriteElement(xml, StringResources.ReadString(21673), CType(Mode, [Enum]))
        SerializationHelper.WriteElement(xml, StringResources.ReadString(11057), Ranges)
    End Sub

End Class

#End Region  ' TAG Filters

#Region "TAG Response"

Friend NotInheritable Class FindItemMessage
    Inherits CommandMessage

    Protected Friend Const ElementName As String = "MotoFindItem"
    Protected Friend Const MessageId As UInteger = &H10E

    Public FirstItemId As UShort
    Public LastItemId As UShort
    Public ItemIds As List(Of UShort)

    Public Sub New()
        ' Defaults for the first and last ids come from EmbeddedData, so a message built without
        ' arguments still carries these values.
        FirstItemId = CUShort(EmbeddedData.ReadInt32(16824))
        LastItemId = CUShort(EmbeddedData.ReadInt32(16828))
        ItemIds = New List(Of UShort)()
    End Sub

    Public Sub New(ByVal itemId As UShort)
        ' Chaining to the parameterless constructor sets the defaults and creates the list,
        ' without which the Add below would fail on a null list.
        Me.New()
        ItemIds.Add(itemId)
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Call Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(34266)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(16816))
        End Get
    End Property

    Public Overrides ReadOnly Property ContentLength As UShort
        Get
            ' Only ItemIds varies in size, so the length is the EmbeddedData base plus the list's
            ' serialized size.
            Return CUShort(EmbeddedData.ReadInt32(16820) + SerializationHelper.GetSerializedLength(ItemIds))
        End Get
    End Property

    Protected Overrides Sub DecodeBody(reader As BigEndianReader, length As UShort)
        ' The two 16-bit ids come before the list, the same order EncodeBody writes them.
        FirstItemId = reader.ReadUInt16()
        LastItemId = reader.ReadUInt16()
        ItemIds = reader.ReadUInt16List()
    End Sub

    Protected Overrides Sub EncodeBody(writer As PacketWriter)
        writer.Write(FirstItemId)
        writer.Write(LastItemId)
        writer.Write(ItemIds)
    End Sub

    Protected Overrides Sub WriteXmlBody(xml As XmlWriter)
        SerializationHelper.WriteElement(xml, StringResources.ReadString(36274), CObj(FirstItemId))
        SerializationHelper.WriteElement(xml, StringResources.ReadString(36283), CObj(LastItemId))
        SerializationHelper.WriteElement(xml, StringResources.ReadString(36302), ItemIds, CStr(Nothing))
    End Sub

End Class

Friend NotInheritable Class LocationResultMessage
    Inherits CommandMessage

    Protected Friend Const ElementName As String = "MotoLocationResult"
    Protected Friend Const MessageId As UInteger = &H10F

    ''' <summary>
    ''' Signed 16-bit value, decoded with ReadInt16 so negative codes survive the round trip.
    ''' </summary>
    Public ResultCode As Short

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Call Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(34291)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(16832))
        End Get
    End Property

    Public Overrides ReadOnly Property ContentLength As UShort
        Get
            ' The length comes only from EmbeddedData and does not depend on ResultCode.
            Return CUShort(EmbeddedData.ReadInt32(16836))
        End Get
    End Property

    Protected Overrides Sub DecodeBody(reader As BigEndianReader, length As UShort)
        ResultCode = reader.ReadInt16()
    End Sub

    Protected Overrides Sub EncodeBody(writer As PacketWriter)
        writer.Write(ResultCode)
    End Sub

    Protected Overrides Sub WriteXmlBody(xml As XmlWriter)
        SerializationHelper.WriteElement(xml, StringResources.ReadString(36323), CObj(ResultCode))
    End Sub

End Class

Friend NotInheritable Class AutonomousStateMessage
    Inherits CommandMessage

    Protected Friend Const ElementName As String = "MotoAutonomousState"
    Protected Friend Const MessageId As UInteger = &H65

    Public IsAutonomous As Boolean
    ''' <summary>
    ''' Holds a two-bit value carried in bits 3 and 4 of the same byte as the autonomy flag.
    ''' </summary>
    Public StateFlags As Byte

    Public Sub New()
    End Sub

    Public Sub New(ByVal autonomous As Boolean)
        Me.IsAutonomous = autonomous
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Call Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(34328)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(16840))
        End Get
    End Property

    Public Overrides ReadOnly Property ContentLength As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(16844))
        End Get
    End Property

    Protected Overrides Sub DecodeBody(reader As BigEndianReader, length As UShort)
        ' One byte carries both fields, for example a byte of &H18 yields StateFlags (24 >> 3) And
        ' 3 = 3, and bits outside the autonomy mask and bits 3 to 4 are dropped.
        Dim value As Byte = reader.ReadByte
        IsAutonomous = SerializationHelper.IsBitSet(value, &H1)
        StateFlags = CByte(((value >> &H3) And &H3))
    End Sub

    Protected Overrides Sub EncodeBody(writer As PacketWriter)
        ' Starting from zero means every bit not set below goes out cleared.
        Dim value As Byte = &H0
        SerializationHelper.SetBit(value, &H1, IsAutonomous)
        ' Masking to two bits keeps larger values from spilling into other bits, for example
        ' StateFlags 6 becomes 2 and is shifted to &H10.
        value = CType(value Or (((StateFlags And &H3) << &H3)), Byte)
        writer.Write(value)
    End Sub

    Protected Overrides Sub WriteXmlBody(xml As XmlWriter)
        SerializationHelper.WriteElement(xml, StringResources.ReadString(36356), IsAutonomous)
    End Sub

End Class

Friend NotInheritable Class TagEventSelectorMessage
    Inherits CommandMessage

    Protected Friend Const ElementName As String = "MotoTagEventSelector"
    Protected Friend Const MessageId As UInteger = &H79

    ''' <summary>
    ''' The body is three pairs of a one-byte ScanMode and a 16-bit id, kept in first, second, third
    ''' order on the wire.
    ''' </summary>
    Public FirstEventType As ScanMode
    Public FirstEventId As UShort
    Public SecondEventType As ScanMode
    Public SecondEventId As UShort
    Public ThirdEventType As ScanMode
    Public ThirdEventId As UShort

    Public Sub New()
    End Sub

    Public Sub New(ByVal firstType As ScanMode, ByVal firstId As UShort, ByVal secondType As ScanMode, ByVal secondId As UShort,
                   ByVal thirdType As ScanMode, ByVal thirdId As UShort)
        Me.FirstEventType = firstType
        Me.FirstEventId = firstId
        Me.SecondEventType = secondType
        Me.SecondEventId = secondId
        Me.ThirdEventType = thirdType
        Me.ThirdEventId = thirdId
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Call Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(34367)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(16876))
        End Get
    End Property

    Public Overrides ReadOnly Property ContentLength As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(16880))
        End Get
    End Property

    Protected Overrides Sub DecodeBody(reader As BigEndianReader, length As UShort)
        ' Each byte is cast straight to ScanMode, so a value with no named member is kept as a raw
        ' enum value rather than rejected.
        FirstEventType = CType(reader.ReadByte(), ScanMode)
        FirstEventId = reader.ReadUInt16()
        SecondEventType = CType(reader.ReadByte(), ScanMode)
        SecondEventId = reader.ReadUInt16()
        ThirdEventType = CType(reader.ReadByte(), ScanMode)
        ThirdEventId = reader.ReadUInt16()
    End Sub

    Protected Overrides Sub EncodeBody(writer As PacketWriter)
        ' Writes type then id for each pair, mirroring DecodeBody; reordering one side without the
        ' other shifts every later field.
        writer.Write(CByte(FirstEventType))
        writer.Write(FirstEventId)
        writer.Write(CByte(SecondEventType))
        writer.Write(SecondEventId)
        writer.Write(CByte(ThirdEventType))
        writer.Write(ThirdEventId)
    End Sub

    Protected Overrides Sub WriteXmlBody(xml As XmlWriter)
        SerializationHelper.WriteElement(xml, StringResources.ReadString(36395), CType(FirstEventType, [Enum]))
        SerializationHelper.WriteElement(xml, StringResources.ReadString(36430), CObj(FirstEventId))
        SerializationHelper.WriteElement(xml, StringResources.ReadString(36485), CType(SecondEventType, [Enum]))
        SerializationHelper.WriteElement(xml, StringResources.ReadString(36532), CObj(SecondEventId))
        SerializationHelper.WriteElement(xml, StringResources.ReadString(36599), CType(ThirdEventType, [Enum]))
        SerializationHelper.WriteElement(xml, StringResources.ReadString(36660), CObj(ThirdEventId))
    End Sub

End Class

Friend NotInheritable Class TagReportModeMessage
    Inherits CommandMessage

    Protected Friend Const ElementName As String = "MotoTagReportMode"
    Protected Friend Const MessageId As UInteger = &H7A

    ''' <summary>
    ''' Sent and received as a single byte on the wire.
    ''' </summary>
    Public Mode As AuthMode

    Public Sub New()
    End Sub

    Public Sub New(ByVal reportMode As AuthMode)
        Me.Mode = reportMode
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Call Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(34408)
        End Get
    End Property

    Public Overrides ReadOnly Property SubtypeId As UInteger
        Get
            Return CUInt(EmbeddedData.ReadInt32(16884))
        End Get
    End Property

    Public Overrides ReadOnly Property ContentLength As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(16888))
        End Get
    End Property

    Protected Overrides Sub DecodeBody(reader As BigEndianReader, length As UShort)
        ' A byte with no matching AuthMode member still decodes, since casting to an enum does not
        ' check that the value is defined.
        Mode = CType(reader.ReadByte(), AuthMode)
    End Sub

    Protected Overrides Sub EncodeBody(writer As PacketWriter)
        ' CByte narrows the enum to the single byte that DecodeBody reads back.
        writer.Write(CByte(Mode))
    End Sub

    Protected Overrides Sub WriteXmlBody(xml As XmlWriter)
        SerializationHelper.WriteElement(xml, StringResources.ReadString(36729), CType(Mode, [Enum]))
    End Sub

End Class

#End Region  ' TAG Response
