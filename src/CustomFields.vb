Option Strict On
Option Explicit On

''' <summary>
''' Extended "ChannelIndex" field.
''' </summary>
Friend NotInheritable Class ChannelIndexField
    Inherits CompactElement

    Protected Friend Const ChannelIndex As String = "ChannelIndex"

    Protected Friend Const FieldId As UInt16 = 7

    ' The value of the field
    Public Index As UInt16

    ''' <summary>
    ''' Construct a ChannelIndexField instance.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Construct a ChannelIndexField instance.
    ''' </summary>
    Protected Friend Sub New(ByVal binaryReader As BigEndianReader)
        ' Base construction runs before Deserialize. The field value is taken only from the
        ' stream.
        MyBase.New()

        Deserialize(binaryReader)
    End Sub

    ''' <summary>
    ''' Return type name.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13674)
        End Get
    End Property

    ''' <summary>
    ''' Return type code.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            ' TypeCode is read from embedded data, not from FieldId. Changing one does not
            ' change the other.
            Return CUShort(EmbeddedData.ReadInt32(7480))
        End Get
    End Property

    ''' <summary>
    ''' Return value byte count.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' The value length comes from embedded data, not from the field's type. It has to
            ' equal the two bytes ReadValue reads and WriteValue writes, or every field after
            ' this one is read from the wrong offset.
            Return CUShort(EmbeddedData.ReadInt32(7484))
        End Get
    End Property

    ''' <summary>
    ''' byteCount is not consulted. Exactly two bytes are read, whatever length the stream
    ''' announced.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal binaryReader As BigEndianReader, ByVal byteCount As UInt16)

        Index = binaryReader.ReadUInt16()

    End Sub

    Protected Overrides Sub WriteValue(ByVal binaryWriter As PacketWriter)

        binaryWriter.Write(Index)

    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)

        ' The XML element name comes from the same resource as Name.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(13674), Index)
    End Sub

End Class

''' <summary>
''' Extended "FirstSeenTimestampUTC" field.
''' </summary>
Friend NotInheritable Class FirstSeenUtcField
    Inherits CompactElement

    Protected Friend Const FirstSeenTimestampUTC As String = "FirstSeenTimestampUTC"

    Protected Friend Const FieldId As UInt16 = 2

    ' The value of the field
    Public RawTimestamp As UInt64

    ''' <summary>
    ''' Construct a FirstSeenUtcField instance.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Construct a FirstSeenUtcField instance.
    ''' </summary>
    Protected Friend Sub New(ByVal binaryReader As BigEndianReader)
        MyBase.New()

        Deserialize(binaryReader)
    End Sub

    ''' <summary>
    ''' Return type name.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13699)
        End Get
    End Property

    ''' <summary>
    ''' Return type code.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7488))
        End Get
    End Property

    ''' <summary>
    ''' Return value byte count.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' Must agree with the eight bytes read and written for RawTimestamp.
            Return CUShort(EmbeddedData.ReadInt32(7492))
        End Get
    End Property

    ''' <summary>
    ''' Return the timestamp value.
    ''' </summary>
    Public ReadOnly Property Timestamp() As DateTime
        Get
            ' RawTimestamp is handed to FromUnixMicroseconds, so it is treated as
            ' microseconds. A raw value of 1500 is 1.5 milliseconds after the epoch that helper
            ' uses.
            Return SerializationHelper.FromUnixMicroseconds(RawTimestamp)
        End Get
    End Property

    ''' <summary>
    ''' byteCount is not consulted. Exactly eight bytes are read, matching the UInt64 that
    ''' WriteValue writes.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal binaryReader As BigEndianReader, ByVal byteCount As UInt16)

        RawTimestamp = binaryReader.ReadUInt64()

    End Sub

    Protected Overrides Sub WriteValue(ByVal binaryWriter As PacketWriter)

        binaryWriter.Write(RawTimestamp)

    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)

        ' The XML gets the converted DateTime, not RawTimestamp. The element name comes from
        ' resource 17477, the one all four seen-timestamp fields use, not from Name.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(17477), Timestamp)
    End Sub

End Class

''' <summary>
''' Extended "FirstSeenTimestampUptime" field.
''' </summary>
Friend NotInheritable Class FirstSeenUptimeField
    Inherits CompactElement

    Protected Friend Const FirstSeenTimestampUptime As String = "FirstSeenTimestampUptime"

    Protected Friend Const FieldId As UInt16 = 3

    ' The value of the field
    Public RawUptime As UInt64

    ''' <summary>
    ''' Construct a FirstSeenUptimeField instance.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Construct a FirstSeenUptimeField instance.
    ''' </summary>
    Protected Friend Sub New(ByVal binaryReader As BigEndianReader)
        MyBase.New()

        Deserialize(binaryReader)
    End Sub

    ''' <summary>
    ''' Return type name.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13742)
        End Get
    End Property

    ''' <summary>
    ''' Return type code.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7496))
        End Get
    End Property

    ''' <summary>
    ''' Return value byte count.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' Must agree with the eight bytes read and written for RawUptime.
            Return CUShort(EmbeddedData.ReadInt32(7500))
        End Get
    End Property

    ''' <summary>
    ''' byteCount is not consulted. Exactly eight bytes are read.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal binaryReader As BigEndianReader, ByVal byteCount As UInt16)

        RawUptime = binaryReader.ReadUInt64()

    End Sub

    Protected Overrides Sub WriteValue(ByVal binaryWriter As PacketWriter)

        binaryWriter.Write(RawUptime)

    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)

        ' Uptime goes to XML as the raw UInt64 with no conversion, unlike the UTC fields,
        ' which go through Timestamp.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(17477), RawUptime)
    End Sub

End Class

''' <summary>
''' Extended "LastSeenTimestampUTC" field.
''' </summary>
Friend NotInheritable Class LastSeenUtcField
    Inherits CompactElement

    Protected Friend Const LastSeenTimestampUTC As String = "LastSeenTimestampUTC"

    Protected Friend Const FieldId As UInt16 = 4

    ' The value of the field
    Public RawTimestamp As UInt64

    ''' <summary>
    ''' Construct a LastSeenUtcField instance.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Construct a LastSeenUtcField instance.
    ''' </summary>
    Protected Friend Sub New(ByVal binaryReader As BigEndianReader)
        MyBase.New()

        Deserialize(binaryReader)
    End Sub

    ''' <summary>
    ''' Return type name.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13791)
        End Get
    End Property

    ''' <summary>
    ''' Return type code.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7504))
        End Get
    End Property

    ''' <summary>
    ''' Return value byte count.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' Must agree with the eight bytes read and written for RawTimestamp.
            Return CUShort(EmbeddedData.ReadInt32(7508))
        End Get
    End Property

    ''' <summary>
    ''' Return the timestamp value.
    ''' </summary>
    Public ReadOnly Property Timestamp() As DateTime
        Get
            Return SerializationHelper.FromUnixMicroseconds(RawTimestamp)
        End Get
    End Property

    ''' <summary>
    ''' byteCount is not consulted. Exactly eight bytes are read.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal binaryReader As BigEndianReader, ByVal byteCount As UInt16)

        RawTimestamp = binaryReader.ReadUInt64()

    End Sub

    Protected Overrides Sub WriteValue(ByVal binaryWriter As PacketWriter)

        binaryWriter.Write(RawTimestamp)

    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)

        ' As with the first-seen field, the XML holds the converted DateTime under the shared
        ' resource 17477 name.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(17477), Timestamp)
    End Sub

End Class

''' <summary>
''' Extended "LastSeenTimestampUptime" field.
''' </summary>
Friend NotInheritable Class LastSeenUptimeField
    Inherits CompactElement

    Protected Friend Const LastSeenTimestampUptime As String = "LastSeenTimestampUptime"

    Protected Friend Const FieldId As UInt16 = 5

    ' The value of the field
    Public RawUptime As UInt64

    ''' <summary>
    ''' Construct a LastSeenUptimeField instance.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Construct a LastSeenUptimeField instance.
    ''' </summary>
    Protected Friend Sub New(ByVal binaryReader As BigEndianReader)
        MyBase.New()

        Deserialize(binaryReader)
    End Sub

    ''' <summary>
    ''' Return type name.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13832)
        End Get
    End Property

    ''' <summary>
    ''' Return type code.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7512))
        End Get
    End Property

    ''' <summary>
    ''' Return value byte count.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' Must agree with the eight bytes read and written for RawUptime.
            Return CUShort(EmbeddedData.ReadInt32(7516))
        End Get
    End Property

    ''' <summary>
    ''' byteCount is not consulted. Exactly eight bytes are read.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal binaryReader As BigEndianReader, ByVal byteCount As UInt16)

        RawUptime = binaryReader.ReadUInt64()

    End Sub

    Protected Overrides Sub WriteValue(ByVal binaryWriter As PacketWriter)

        binaryWriter.Write(RawUptime)

    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)

        ' Written raw under the shared resource 17477 element name, like the first-seen
        ' uptime.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(17477), RawUptime)
    End Sub

End Class

''' <summary>
''' Extended "TagSeenCount" field.
''' </summary>
Friend NotInheritable Class TagSeenCountField
    Inherits CompactElement

    Protected Friend Const TagSeenCount As String = "TagSeenCount"

    Protected Friend Const FieldId As UInt16 = 8

    ' The value of the field
    Public Count As UInt16

    ''' <summary>
    ''' Construct a TagSeenCountField instance.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Construct a TagSeenCountField instance.
    ''' </summary>
    Protected Friend Sub New(ByVal binaryReader As BigEndianReader)
        MyBase.New()

        Deserialize(binaryReader)
    End Sub

    ''' <summary>
    ''' Return type name.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13879)
        End Get
    End Property

    ''' <summary>
    ''' Return type code.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7520))
        End Get
    End Property

    ''' <summary>
    ''' Return value byte count.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' Must agree with the two bytes read and written for Count.
            Return CUShort(EmbeddedData.ReadInt32(7524))
        End Get
    End Property

    ''' <summary>
    ''' byteCount is not consulted. Two bytes are read, so the count this field can carry is at
    ''' most 65535.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal binaryReader As BigEndianReader, ByVal byteCount As UInt16)

        Count = binaryReader.ReadUInt16()

    End Sub

    Protected Overrides Sub WriteValue(ByVal binaryWriter As PacketWriter)

        binaryWriter.Write(Count)

    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)

        ' The XML element name comes from resource 20246, not from the resource Name uses.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20246), Count)
    End Sub

End Class

''' <summary>
''' Extended "ClientRequestOpSpecResult" field.
''' </summary>
Friend NotInheritable Class ClientRequestOpSpecResultField
    Inherits CompactElement

    Protected Friend Const ClientRequestOpSpecResult As String = "ClientRequestOpSpecResult"

    Protected Friend Const FieldId As UInt16 = 15

    ' The value of the field
    Public OpSpecResult As UInt16

    ''' <summary>
    ''' Construct a ClientRequestOpSpecResultField instance.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Construct a ClientRequestOpSpecResultField instance.
    ''' </summary>
    Protected Friend Sub New(ByVal binaryReader As BigEndianReader)
        MyBase.New()

        Deserialize(binaryReader)
    End Sub

    ''' <summary>
    ''' Return type name.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13904)
        End Get
    End Property

    ''' <summary>
    ''' Return type code.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7528))
        End Get
    End Property

    ''' <summary>
    ''' Return value byte count.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' Must agree with the two bytes read and written for OpSpecResult.
            Return CUShort(EmbeddedData.ReadInt32(7532))
        End Get
    End Property

    ''' <summary>
    ''' byteCount is not consulted. Exactly two bytes are read.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal binaryReader As BigEndianReader, ByVal byteCount As UInt16)

        OpSpecResult = binaryReader.ReadUInt16()

    End Sub

    Protected Overrides Sub WriteValue(ByVal binaryWriter As PacketWriter)

        binaryWriter.Write(OpSpecResult)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)

        ' The XML element name comes from resource 14328, not from the resource Name uses.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(14328), OpSpecResult)

    End Sub

End Class

''' <summary>
''' Extended "AccessSpecID" field.
''' </summary>
Friend NotInheritable Class AccessSpecIdField
    Inherits CompactElement

    Protected Friend Const AccessSpecID As String = "AccessSpecID"

    Protected Friend Const FieldId As UInt16 = 16

    ' The value of the field
    Public SpecId As UInt32

    ''' <summary>
    ''' Construct an AccessSpecIdField instance.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Construct an AccessSpecIdField instance.
    ''' </summary>
    Protected Friend Sub New(ByVal binaryReader As BigEndianReader)
        MyBase.New()

        Deserialize(binaryReader)
    End Sub

    ''' <summary>
    ''' Return type name.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(11135)
        End Get
    End Property

    ''' <summary>
    ''' Return type code.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7536))
        End Get
    End Property

    ''' <summary>
    ''' Return value byte count.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' Must agree with the four bytes read and written for SpecId.
            Return CUShort(EmbeddedData.ReadInt32(7540))
        End Get
    End Property

    ''' <summary>
    ''' byteCount is not consulted. Exactly four bytes are read for the UInt32 SpecId.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal binaryReader As BigEndianReader, ByVal byteCount As UInt16)

        SpecId = binaryReader.ReadUInt32()

    End Sub

    Protected Overrides Sub WriteValue(ByVal binaryWriter As PacketWriter)

        binaryWriter.Write(SpecId)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)

        ' The XML element name comes from the same resource as Name.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(11135), SpecId)
    End Sub

End Class

''' <summary>
''' Extended "RFSurveyReportData" field.
''' </summary>
Friend NotInheritable Class SurveyReportDataField
    Inherits WideElement

    Protected Friend Const RFSurveyReportData As String = "RFSurveyReportData"

    Protected Friend Const FieldId As UInt16 = 242

    ' Variable byte count
    ' The value of the field
    Public Reports As List(Of ProtocolElement)

    ''' <summary>
    ''' Construct a SurveyReportDataField instance.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' The parameterless constructor creates an empty list so ValueLength, WriteValue and
        ' WriteXmlValue have a list to work on before any report is added.
        Reports = New List(Of ProtocolElement)
    End Sub

    ''' <summary>
    ''' Construct a SurveyReportDataField instance.
    ''' </summary>
    Protected Friend Sub New(ByVal binaryReader As BigEndianReader)
        ' Reports is not created here. It is assigned in ReadValue when Deserialize runs.
        MyBase.New()

        Deserialize(binaryReader)
    End Sub

    ''' <summary>
    ''' Return type name.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(11334)
        End Get
    End Property

    ''' <summary>
    ''' Return type code.
    ''' </summary>
    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7544))
        End Get
    End Property

    ''' <summary>
    ''' Return value byte count.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' Unlike the fixed-size fields, this length is computed from the current Reports.
            ' Adding or removing a report changes the length written, and the total has to fit
            ' in UInt16.
            Return SerializationHelper.GetSerializedLength(Of ProtocolElement)(Reports)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal binaryReader As BigEndianReader, ByVal byteCount As UInt16)
        Dim startCount As Int64

        ' Position is taken before any of the value is read, so remaining below equals the
        ' whole byteCount. Any fixed-size read added later must go between these two
        ' statements so that its bytes are subtracted from what the collection reader is
        ' given.
        startCount = binaryReader.Position

        Dim remaining As UInt16 = byteCount - CUShort(binaryReader.Position - startCount)
        ' remaining is the byte count handed to the collection reader. Reports is replaced by
        ' the list it returns, not appended to.
        Reports = CollectionReader.ReadElements(binaryReader, remaining)

    End Sub

    Protected Overrides Sub WriteValue(ByVal binaryWriter As PacketWriter)

        ' Reports are written in list order. ValueLength counts the same list, so both must
        ' see the same elements between measuring and writing.
        binaryWriter.Write(Of ProtocolElement)(Reports)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)

        ' The XML element name comes from resource 11057, not from the resource Name uses.
        ' Each report is written through the helper in list order.
        SerializationHelper.WriteElement(Of ProtocolElement)(xmlWriter, StringResources.ReadString(11057), Reports)
    End Sub

End Class
