' Wraps a list of nested parameters with no fixed fields of its own, so its payload is just the
' serialized entries. ReadValue passes the whole declared length to CollectionReader, and
' ValueLength is the serialized size of Entries with nothing added.
Imports System.Xml

Friend NotInheritable Class UhfBandCapabilities
    Inherits WideElement

    Protected Friend Const TypeName As String = "UHFBandCapabilities"
    Protected Friend Const TypeNumber As UShort = 144 '-- TYPE = 144

    ''' <summary>
    ''' The parameterless constructor creates it empty; the reader constructor relies on ReadValue
    ''' to assign it.
    ''' </summary>
    Public Entries As List(Of ProtocolElement)

    Sub New()
        Entries = New List(Of ProtocolElement)
    End Sub
    Protected Friend Sub New(ByVal objBF As BigEndianReader)
        Me.Deserialize(objBF)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12438)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6764))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return SerializationHelper.GetSerializedLength(Entries)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal objBF As BigEndianReader, ByVal lengthSent As UShort)
        ' With no fixed fields, every octet of lengthSent belongs to the entries.
        Dim bitLengthSent As UInt16 = lengthSent
        Entries = CollectionReader.ReadElements(objBF, bitLengthSent)
    End Sub

    Protected Overrides Sub WriteValue(ByVal objOP As PacketWriter)
        objOP.Write(Entries)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XW As System.Xml.XmlWriter)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(11057), Entries)
    End Sub

End Class
