' Implements a wide element holding a 64-bit timestamp. It has the same layout as the uptime
' element but a different name and type code. The stored number is converted to a DateTime through
' SerializationHelper.FromUnixMicroseconds for the Timestamp property and for XML output. The
' binary form keeps the raw number unchanged.
Imports System.Xml

Friend NotInheritable Class UtcTimestampElement : Inherits WideElement

    Protected Friend Const TimestampName As String = "UTCTimestamp"

    Protected Friend Const TypeId As UShort = &H80    '0x80 is reserved for the Timestamp

    ''' <summary>
    ''' The raw stored number. Timestamp converts it on every read, so the two never disagree.
    ''' </summary>
    Public Value As ULong


#Region "Constructors"
    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' Deserializes immediately, so a header of another type or flag throws out of the constructor.
    ''' </summary>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        MyBase.New()
        Deserialize(reader)
    End Sub
#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Name As String
        Get
            Return StringResources.ReadString(12071)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6592))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6596))
        End Get
    End Property

    ''' <summary>
    ''' Recomputed from Value on each access rather than cached.
    ''' </summary>
    Public ReadOnly Property Timestamp As DateTime
        Get
            Return SerializationHelper.FromUnixMicroseconds(Me.Value)
        End Get
    End Property

#End Region

#Region "Protected Friend Method"
    ''' <summary>
    ''' Always reads exactly one 64-bit value and ignores contentLength.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal contentLength As UShort)
        Value = reader.ReadUInt64()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(Me.Value)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As XmlWriter)
        ' Writes the converted DateTime rather than the raw number, so the XML is not the same
        ' text as the binary value.
        SerializationHelper.WriteElement(writer, StringResources.ReadString(17477), Me.Timestamp)
    End Sub

#End Region

End Class
