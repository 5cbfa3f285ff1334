''' <summary>
''' Serializes a tag-spec parameter whose value consists only of a list of nested ProtocolElement
''' parameters, so ValueLength is just their combined serialized length. ReadValue reads nothing
''' before the list, so the remaining count it computes equals the whole declared value length, and
''' that length goes to CollectionReader.ReadElements. The parameterless constructor starts
''' Parameters as an empty list, while the reader constructor relies on ReadValue to assign it.
''' </summary>
Friend NotInheritable Class TagSpec
    Inherits C1G2ParameterBase

    Protected Friend Const ParameterName As String = "C1G2TagSpec"
    Protected Friend Const TypeNumber As UInt16 = 338

    Public Parameters As System.Collections.Generic.List(Of ProtocolElement)

    Public Sub New()
        MyBase.New()
        Parameters = New System.Collections.Generic.List(Of ProtocolElement)
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        MyBase.New()
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15101)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(8112))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return SerializationHelper.GetSerializedLength(Me.Parameters)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UInt16)
        Dim startPosition As Int64 = reader.Position
        Dim remaining As UInt16 = length - CUShort(reader.Position - startPosition)
        Me.Parameters = CollectionReader.ReadElements(reader, CLng(remaining))
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(Me.Parameters)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(11057), Parameters)
    End Sub

End Class ' TagSpec
