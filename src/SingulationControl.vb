''' <summary>
''' Serializes a singulation-control parameter as one packed byte holding Session and Flags, then
''' TagPopulation (16-bit), then TagTransitTime (32-bit), then a list of nested ProtocolElement
''' parameters. ValueLength adds a fixed size loaded from EmbeddedData to the serialized length of
''' Parameters, so adding to the list changes the written length. ReadValue splits the packed byte
''' by shifting and masking with EmbeddedData constants. Every value byte left after the fixed
''' fields is parsed as nested elements. WriteValue masks each field, shifts it into place and ORs
''' it onto a base byte from EmbeddedData, so bits outside a field's mask are dropped.
''' </summary>
Friend NotInheritable Class SingulationControl
    Inherits WideElement

    Protected Friend Const ParameterName As String = "C1G2SingulationControl"
    Protected Friend Const TypeNumber As UInt16 = 336

    Public Session As Byte
    Public Flags As Byte
    Public TagPopulation As UInt16
    Public TagTransitTime As UInt32
    Public Parameters As System.Collections.Generic.List(Of ProtocolElement)

    Public Sub New()
        MyBase.New()
        Parameters = New System.Collections.Generic.List(Of ProtocolElement)
    End Sub

    Public Sub New( _
        ByVal Session As Byte, _
        ByVal TagPopulation As UInt16, _
        ByVal TagTransitTime As UInt32 _
    )
        Me.New()
        Me.Session = Session
        Me.TagPopulation = TagPopulation
        Me.TagTransitTime = TagTransitTime
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        MyBase.New()
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14969)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(8024))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(8028) + SerializationHelper.GetSerializedLength(Me.Parameters))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UInt16)

        Dim packed As Byte
        Dim startPosition As Int64 = reader.Position

        packed = reader.ReadByte()
        Me.Session = CByte(packed >> EmbeddedData.ReadInt32(8032)) And EmbeddedData.ReadInt32(8036)
        Me.Flags = CByte(packed >> EmbeddedData.ReadInt32(8040)) And EmbeddedData.ReadInt32(8044)
        Me.TagPopulation = reader.ReadUInt16()
        Me.TagTransitTime = reader.ReadUInt32()

        Dim remaining As UInt16 = length - CUShort(reader.Position - startPosition)

        Me.Parameters = CollectionReader.ReadElements(reader, CLng(remaining))

    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)

        Dim packed As Byte = EmbeddedData.ReadInt32(8048)

        packed = CByte(packed Or ((Me.Session And EmbeddedData.ReadInt32(8052)) << EmbeddedData.ReadInt32(8056)))
        packed = CByte(packed Or ((Me.Flags And EmbeddedData.ReadInt32(8060)) << EmbeddedData.ReadInt32(8064)))

        writer.Write(packed)
        writer.Write(Me.TagPopulation)
        writer.Write(Me.TagTransitTime)
        writer.Write(Me.Parameters)

    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21564), CObj(Me.Session))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21579), CObj(Me.TagPopulation))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21606), CObj(Me.TagTransitTime))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(11057), Parameters)
    End Sub

End Class ' SingulationControl
