' Models a tag-observation trigger with a fixed twelve-byte binary layout: a one-byte trigger
' type, a reserved byte, three 16-bit fields for tag count, attempt count and tag timeout, and a
' 32-bit timeout. ReadValue and WriteValue walk the fields in the same order, and ValueLength
' returns a constant from embedded data rather than summing fields, since nothing variable-length
' follows.
Option Explicit On
Option Strict On

Imports System.Xml

Friend NotInheritable Class TagObservationTrigger
    Inherits WideElement

    Protected Friend Const XmlElementName As String = "TagObservationTrigger"
    Protected Friend Const NumericTypeId As UShort = 185
    Public TriggerType As TagObservationTriggerType
    ''' <summary>
    ''' Not set by the constructors, so it is zero unless read from a stream; it is written back as
    ''' read and left out of the XML.
    ''' </summary>
    Public Reserved As Byte
    Public NumberOfTags As UShort
    Public NumberOfAttempts As UShort
    Public TagTimeout As UShort
    Public TimeoutMilliseconds As UInteger

    Public Sub New()

    End Sub

    Public Sub New(ByVal TriggerType As TagObservationTriggerType, ByVal NumberOfTags As UShort, ByVal NumberOfAttempts As UShort, ByVal TagTimeout As UShort, ByVal TimeoutMilliseconds As UInteger)
        Me.New()
        Me.TriggerType = TriggerType
        Me.NumberOfTags = NumberOfTags
        Me.NumberOfAttempts = NumberOfAttempts
        Me.TagTimeout = TagTimeout
        Me.TimeoutMilliseconds = TimeoutMilliseconds
    End Sub

    Protected Friend Sub New(ByVal rdr As BigEndianReader)
        Deserialize(rdr)
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return StringResources.ReadString(12870)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6908))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6912))
        End Get
    End Property

    ''' <summary>
    ''' Ignores length and reads exactly twelve bytes; the order here must match WriteValue byte for
    ''' byte.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal rdr As BigEndianReader, ByVal length As UShort)

        TriggerType = CType(rdr.ReadByte(), TagObservationTriggerType)
        Reserved = rdr.ReadByte()
        NumberOfTags = rdr.ReadUInt16()
        NumberOfAttempts = rdr.ReadUInt16()
        TagTimeout = rdr.ReadUInt16()
        TimeoutMilliseconds = rdr.ReadUInt32()
    End Sub

    Protected Overrides Sub WriteValue(ByVal wtr As PacketWriter)
        wtr.Write(CByte(Me.TriggerType))
        ' Echoing the reserved byte lets a deserialized value be written back unchanged.
        wtr.Write(Me.Reserved)
        wtr.Write(Me.NumberOfTags)
        wtr.Write(Me.NumberOfAttempts)
        wtr.Write(Me.TagTimeout)
        wtr.Write(Me.TimeoutMilliseconds)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal wtr As XmlWriter)
        SerializationHelper.WriteElement(wtr, StringResources.ReadString(19029), CType(TriggerType, [Enum]))
        SerializationHelper.WriteElement(wtr, StringResources.ReadString(19052), CObj(NumberOfTags))
        SerializationHelper.WriteElement(wtr, StringResources.ReadString(19077), CObj(NumberOfAttempts))
        SerializationHelper.WriteElement(wtr, StringResources.ReadString(19110), CObj(TagTimeout))
        ' Uses the same string resource as GpiTriggerValue's timeout, so both emit the same XML
        ' element name.
        SerializationHelper.WriteElement(wtr, StringResources.ReadString(18835), CObj(TimeoutMilliseconds))
    End Sub

End Class
