' Defines parameter objects that carry a result code and an OpSpecId per operation, plus a list of
' UInt16 counts and a holder for parameters of any type kept as raw bytes. Each class follows the
' same cycle from its base classes: the reader constructor hands the buffer to Deserialize,
' ReadValue pulls the fields from the big-endian stream, WriteValue emits them in the same order,
' and WriteXmlValue renders them as child elements. TypeCode and ValueLength supply header values,
' taken from embedded tables or from the serialized size of list and byte fields. Display and
' element names come from numbered string resources.
Option Explicit On
Option Strict On

#Region "C1G2OpSpecResults"

''' <summary>
''' Carries only a list of 16-bit counts, so its value length is the serialized size of that list.
''' </summary>
Friend NotInheritable Class SingulationDetails
    Inherits C1G2OpSpecParameterBase

    ''' <summary>
    ''' ElementName and TypeId are fixed compile-time values, while TypeCode reads its value from
    ''' EmbeddedData at run time.
    ''' </summary>
    Protected Friend Const ElementName As String = "C1G2SingulationDetails"
    Protected Friend Const TypeId As UShort = 18

    ''' <summary>
    ''' Public and replaceable; ReadValue swaps in a new list, so a reference held from before a
    ''' Deserialize call no longer tracks the object.
    ''' </summary>
    Public Counts As System.Collections.Generic.List(Of UShort)

    ''' <summary>
    ''' Starts with an empty list so that ValueLength, WriteValue and WriteXmlValue have a list to
    ''' work with on a freshly built object.
    ''' </summary>
    Public Sub New()
        Counts = New List(Of UShort)
    End Sub

    ''' <summary>
    ''' Leaves Counts to be filled by ReadValue during Deserialize; the list is not pre-allocated
    ''' here.
    ''' </summary>
    Protected Friend Sub New(ByVal buffer As BigEndianReader)
        Deserialize(buffer)
    End Sub

    ''' <summary>
    ''' Human-friendly description of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15381)
        End Get
    End Property

    ''' <summary>
    ''' Real type of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8428))
        End Get
    End Property

    ''' <summary>
    ''' Real length of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' Derived from the current list contents, so it changes whenever Counts is modified
            ' and must be read after the list is final.
            Return SerializationHelper.GetSerializedLength(Counts)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal buffer As BigEndianReader, ByVal length As UShort)
        ' Reads the list in the same format that PacketWriter.Write(List(Of UShort)) emits in
        ' WriteValue, which keeps read and write symmetric.
        Counts = buffer.ReadUInt16List()
    End Sub

    Protected Overrides Sub WriteValue(ByVal buffer As PacketWriter)
        buffer.Write(Counts)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        ' Passes Nothing as the fourth argument, whereas ReadOpSpecResult passes a resource string
        ' for its word list.
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21916), Counts, Nothing)
    End Sub

End Class

''' <summary>
''' The only result class here with a variable-length part: a result byte and OpSpecId are followed
''' by a list of data words.
''' </summary>
Friend NotInheritable Class ReadOpSpecResult
    Inherits C1G2AccessParameterBase

    Protected Friend Const ElementName As String = "C1G2ReadOpSpecResult"
    Protected Friend Const TypeId As UShort = 349

    ''' <summary> Result of the Read Operation. </summary>
    Public Result As ReadResultCode
    ''' <summary> Operation Specification ID originally passed in to the operation. </summary>
    Public OpSpecId As UShort
    ''' <summary> Read Data Words from the tag. Present only if the Read was successful. </summary>
    Public ReadData As System.Collections.Generic.List(Of UShort)

    Public Sub New()
        ReadData = New List(Of UShort)
    End Sub

    Protected Friend Sub New(ByVal buffer As BigEndianReader)
        Deserialize(buffer)
    End Sub

    ''' <summary>
    ''' Human-friendly description of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15426)
        End Get
    End Property

    ''' <summary>
    ''' Real type of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8432))
        End Get
    End Property

    ''' <summary>
    ''' Real length of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' Adds a fixed part from EmbeddedData to the serialized size of ReadData. CUShort is
            ' checked in Visual Basic, so a sum above 65535 throws OverflowException instead of
            ' wrapping.
            Return CUShort(EmbeddedData.ReadInt32(8436) + SerializationHelper.GetSerializedLength(ReadData))
        End Get
    End Property

    ''' <summary>
    ''' Formats every word of ReadData into one string, passing the same resource string that
    ''' WriteXmlValue gives for the ReadData element, with an empty string as the last argument; an
    ''' empty list goes to JoinFormatted as an empty array.
    ''' </summary>
    Public ReadOnly Property DataString() As String
        Get
            Return ArrayOps.JoinFormatted(ReadData.ToArray(), StringResources.ReadString(2234), "")
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal buffer As BigEndianReader, ByVal length As UShort)
        ' CType does not validate the enum, so any byte read from the stream is stored in Result,
        ' whether or not ReadResultCode names it.
        Result = CType(buffer.ReadByte(), ReadResultCode)
        OpSpecId = buffer.ReadUInt16()
        ' Fields must be read in the order WriteValue writes them: one byte, one UInt16, then the
        ' word list; reordering either method breaks round trips.
        ReadData = buffer.ReadUInt16List()
    End Sub

    Protected Overrides Sub WriteValue(ByVal buffer As PacketWriter)
        ' Result is written as a single byte; an enum value above 255 would make CByte throw
        ' OverflowException.
        buffer.Write(CByte(Result))
        buffer.Write(OpSpecId)
        buffer.Write(ReadData)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21945), Result)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(14328), CObj(OpSpecId))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21958), ReadData, StringResources.ReadString(2234))
    End Sub

End Class

''' <summary>
''' Reports a result byte, the OpSpecId and a count of words written, all fixed-size, so its length
''' needs no list measurement.
''' </summary>
Friend NotInheritable Class WriteOpSpecResult
    Inherits C1G2AccessParameterBase

    Protected Friend Const ElementName As String = "C1G2WriteOpSpecResult"
    Protected Friend Const TypeId As UShort = 350

    Public Result As WriteResultCode

    Public OpSpecId As UShort
    Public WordsWritten As UShort

    ''' <summary>
    ''' Leaves every field at its default of zero, which is what gets serialized if nothing is
    ''' assigned.
    ''' </summary>
    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal buffer As BigEndianReader)
        Deserialize(buffer)
    End Sub

    ''' <summary>
    ''' Human-friendly description of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15467)
        End Get
    End Property

    ''' <summary>
    ''' Real type of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8440))
        End Get
    End Property

    ''' <summary>
    ''' Real length of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' The length is a constant from EmbeddedData because all three fields have fixed
            ' sizes; adding a field here means this value no longer matches what WriteValue emits.
            Return CUShort(EmbeddedData.ReadInt32(8444))
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Appends the three fields to the base text through a resource format string that takes
        ' them as arguments 0, 1 and 2.
        Return MyBase.ToString() + String.Format(StringResources.ReadString(21975), Result, OpSpecId, WordsWritten)
    End Function

    Protected Overrides Sub ReadValue(ByVal buffer As BigEndianReader, ByVal length As UShort)
        ' Same byte, UInt16, UInt16 order that WriteValue uses; the enum cast accepts any byte.
        Result = CType(buffer.ReadByte(), WriteResultCode)
        OpSpecId = buffer.ReadUInt16()
        WordsWritten = buffer.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal buffer As PacketWriter)
        buffer.Write(CByte(Result))
        buffer.Write(OpSpecId)
        buffer.Write(WordsWritten)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21945), Result)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(14328), CObj(OpSpecId))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(22080), CObj(WordsWritten))
    End Sub

End Class

''' <summary>
''' Holds only a result byte and the OpSpecId, so both the read and write paths cover just those two
''' fields.
''' </summary>
Friend NotInheritable Class KillOpSpecResult
    Inherits C1G2AccessParameterBase

    Protected Friend Const ElementName As String = "C1G2KillOpSpecResult"
    Protected Friend Const TypeId As UShort = 351

    Public Result As KillResultCode

    Public OpSpecId As UShort

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal buffer As BigEndianReader)
        Deserialize(buffer)
    End Sub

    ''' <summary>
    ''' Human-friendly description of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15510)
        End Get
    End Property

    ''' <summary>
    ''' Real type of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8452))
        End Get
    End Property

    ''' <summary>
    ''' Real length of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' A fixed length from EmbeddedData, matching the byte plus UInt16 written by
            ' WriteValue.
            Return CUShort(EmbeddedData.ReadInt32(8456))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal buffer As BigEndianReader, ByVal length As UShort)
        Result = CType(buffer.ReadByte(), KillResultCode)
        OpSpecId = buffer.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal buffer As PacketWriter)
        buffer.Write(CByte(Result))
        buffer.Write(OpSpecId)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21945), Result)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(14328), CObj(OpSpecId))
    End Sub

End Class

''' <summary>
''' Same two-field layout as KillOpSpecResult, with LockResultCode as the result type.
''' </summary>
Friend NotInheritable Class LockOpSpecResult
    Inherits C1G2AccessParameterBase

    Protected Friend Const ElementName As String = "C1G2LockOpSpecResult"
    Protected Friend Const TypeId As UShort = 352

    Public Result As LockResultCode

    Public OpSpecId As UShort

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal buffer As BigEndianReader)
        Deserialize(buffer)
    End Sub

    ''' <summary>
    ''' Human-friendly description of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15551)
        End Get
    End Property

    ''' <summary>
    ''' Real type of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8460))
        End Get
    End Property

    ''' <summary>
    ''' Real length of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' A fixed length from EmbeddedData; WriteValue must keep emitting exactly the byte and
            ' UInt16 this covers.
            Return CUShort(EmbeddedData.ReadInt32(8464))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal buffer As BigEndianReader, ByVal length As UShort)
        Result = CType(buffer.ReadByte(), LockResultCode)
        OpSpecId = buffer.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal buffer As PacketWriter)
        buffer.Write(CByte(Result))
        buffer.Write(OpSpecId)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21945), Result)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(14328), CObj(OpSpecId))
    End Sub

End Class

''' <summary>
''' Same two-field layout as KillOpSpecResult, with BlockEraseResultCode as the result type.
''' </summary>
Friend NotInheritable Class BlockEraseOpSpecResult
    Inherits C1G2AccessParameterBase

    Protected Friend Const ElementName As String = "C1G2BlockEraseOpSpecResult"
    Protected Friend Const TypeId As UShort = 353

    Public Result As BlockEraseResultCode

    Public OpSpecId As UShort

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal buffer As BigEndianReader)
        Deserialize(buffer)
    End Sub

    ''' <summary>
    ''' Human-friendly description of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15592)
        End Get
    End Property

    ''' <summary>
    ''' Real type of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8468))
        End Get
    End Property

    ''' <summary>
    ''' Real length of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8472))
        End Get
    End Property

    ''' <summary>
    ''' An unrecognised byte is still stored, because the enum cast does not check it.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal buffer As BigEndianReader, ByVal length As UShort)
        Result = CType(buffer.ReadByte(), BlockEraseResultCode)
        OpSpecId = buffer.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal buffer As PacketWriter)
        buffer.Write(CByte(Result))
        buffer.Write(OpSpecId)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21945), Result)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(14328), CObj(OpSpecId))
    End Sub

End Class

''' <summary>
''' Shares its field layout and WriteResultCode type with WriteOpSpecResult but has its own type
''' code and length entries and no ToString override.
''' </summary>
Friend NotInheritable Class BlockWriteOpSpecResult
    Inherits C1G2AccessParameterBase

    Protected Friend Const ElementName As String = "C1G2BlockWriteOpSpecResult"
    Protected Friend Const TypeId As UShort = 354

    Public Result As WriteResultCode

    Public OpSpecId As UShort
    Public WordsWritten As UShort

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal buffer As BigEndianReader)
        Deserialize(buffer)
    End Sub

    ''' <summary>
    ''' Human-friendly description of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15645)
        End Get
    End Property

    ''' <summary>
    ''' Real type of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8476))
        End Get
    End Property

    ''' <summary>
    ''' Real length of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' Fixed because the three fields have fixed sizes; it must equal one byte plus two
            ' UInt16 values as written below.
            Return CUShort(EmbeddedData.ReadInt32(8480))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal buffer As BigEndianReader, ByVal length As UShort)
        Result = CType(buffer.ReadByte(), WriteResultCode)
        OpSpecId = buffer.ReadUInt16()
        WordsWritten = buffer.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal buffer As PacketWriter)
        buffer.Write(CByte(Result))
        buffer.Write(OpSpecId)
        buffer.Write(WordsWritten)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21945), Result)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(14328), CObj(OpSpecId))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(22080), CObj(WordsWritten))
    End Sub

End Class

#End Region ' C1G2OpSpecResults

#Region "RawData Parameters"

''' <summary>
''' Keeps a parameter of any type code as opaque bytes, so it can be read, written back and shown as
''' XML without knowing its layout.
''' </summary>
Friend NotInheritable Class UnknownTlv
    Inherits WideElement

    Protected Friend Const ElementName As String = "UnknownTLV"

    ''' <summary>
    ''' ReadOnly, so it can be set only in a constructor; TypeCode returns it directly instead of a
    ''' table value.
    ''' </summary>
    Protected ReadOnly TlvType As UShort

    ''' <summary>Returns the payload data for this parameter.</summary>
    Public Value As Byte()

    Public Sub New()
        ' Allocates an array whose element count is the EmbeddedData value, since the bound given
        ' is that value minus one; TlvType stays zero on this path.
        Value = New Byte(EmbeddedData.ReadInt32(8488) - 1) {}
    End Sub

    ''' <summary>
    ''' This constructor and the reader one set TlvType, and because the field is ReadOnly it
    ''' cannot change after construction.
    ''' </summary>
    Protected Sub New(ByVal elementType As UShort)
        ' Sets only the type; Value remains Nothing until a caller assigns it, and ValueLength and
        ' WriteValue use it.
        TlvType = elementType
    End Sub

    Protected Friend Sub New(ByVal buffer As BigEndianReader)
        ' The type is captured from the reader before Deserialize runs, so the object reports the
        ' type that arrived instead of a fixed one.
        TlvType = ReadId(buffer)
        Deserialize(buffer)
    End Sub

    ''' <summary>
    ''' Human-friendly description of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(22111)
        End Get
    End Property

    ''' <summary>
    ''' Real type of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return TlvType
        End Get
    End Property

    ''' <summary>
    ''' Real length of this TLV object.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' Derived from the current Value array, so replacing Value changes the length written
            ' in the header.
            Return SerializationHelper.GetSerializedLength(Value)
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Appends TotalLength from the base class, so the text shows the whole size of the object
        ' rather than the value size alone.
        Return MyBase.ToString() + String.Format(StringResources.ReadString(22132), TotalLength)
    End Function

    Protected Overrides Sub ReadValue(ByVal buffer As BigEndianReader, ByVal length As UShort)
        ' Takes exactly the length the header declared, whatever the type; for example a declared
        ' length of 6 stores 6 bytes, and WriteValue later emits those same 6 bytes.
        Value = buffer.ReadBytes(length)
    End Sub

    Protected Overrides Sub WriteValue(ByVal buffer As PacketWriter)
        ' The bytes go out unchanged, which is what lets a parameter of an unrecognised type pass
        ' through intact.
        buffer.Write(Value)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        ' The whole payload is rendered as one element; no field-level structure is produced.
        SerializationHelper.WriteElement(writer, StringResources.ReadString(11614), Value)
    End Sub

End Class

#End Region ' RawData Parameters
