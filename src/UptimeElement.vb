' Implements a wide element holding one unsigned 64-bit number. Reading and writing go through
' WideElement, which handles the header, while this class moves only the 8-byte value. Its XML
' form is the raw number inside a child element.
Imports System.Xml

Friend NotInheritable Class UptimeElement : Inherits WideElement

    Protected Friend Const UptimeName As String = "Uptime"

    Protected Friend Const TypeId As UShort = &H81

    ''' <summary>
    ''' Read and written as is, with no unit conversion in this class.
    ''' </summary>
    Public Value As ULong


#Region "Constructors"
    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' Deserializes at once, so the reader must be positioned at this element's header.
    ''' </summary>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        MyBase.New()
        Deserialize(reader)
    End Sub
#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Name As String
        Get
            Return StringResources.ReadString(12096)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6600))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6604))
        End Get
    End Property

#End Region

#Region "Protected Friend Method"
    ''' <summary>
    ''' contentLength is ignored: exactly one 64-bit value is read whatever the header's length
    ''' field said.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal contentLength As UShort)
        Value = reader.ReadUInt64()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(Me.Value)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As XmlWriter)
        ' The raw number is boxed and passed on, unlike the timestamp element, which converts
        ' before writing.
        SerializationHelper.WriteElement(writer, StringResources.ReadString(17477), CObj(Me.Value))
    End Sub

#End Region

End Class
