''' <summary>
''' RFSurveySpec
''' </summary>
Friend NotInheritable Class RFSurveySpec
    Inherits WideElement

    Protected Friend Const ParameterName As String = "RFSurveySpec"
    Protected Friend Const TypeId As UInt16 = 187

    Public AntennaId As UInt16
    ''' <summary>
    ''' Both frequency bounds are four-byte values; this class does not check that StartFrequency is
    ''' at most EndFrequency.
    ''' </summary>
    Public StartFrequency As UInt32
    Public EndFrequency As UInt32
    Public ChildParameters As List(Of ProtocolElement)

    Public Sub New()
        ' An empty list lets a value-built instance report a length and write itself without
        ' children.
        ChildParameters = New List(Of ProtocolElement)
    End Sub

    Public Sub New(ByVal antennaIdValue As UInt16, ByVal startFrequencyValue As UInt32, ByVal endFrequencyValue As UInt32)
        MyClass.New()
        Me.AntennaId = antennaIdValue
        Me.StartFrequency = startFrequencyValue
        Me.EndFrequency = endFrequencyValue
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12958)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CType(EmbeddedData.ReadInt32(6924), UInt16)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' The fixed part read from embedded data plus the size of all children, converted to
            ' UInt16 with an overflow check.
            Return CType(EmbeddedData.ReadInt32(6928) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(ChildParameters), UInt16)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UInt16)
        Dim startByte As Int64 = reader.Position
        Me.AntennaId = reader.ReadUInt16()
        Me.StartFrequency = reader.ReadUInt32()
        Me.EndFrequency = reader.ReadUInt32()
        ' The fixed fields use 2 + 4 + 4 = 10 bytes, so a length of 18 leaves 8 bytes for the
        ' nested parameters.
        Dim parameterLength As UInt16 = CType((length - CType((reader.Position - startByte), UInt16)), UInt16)
        Me.ChildParameters = CollectionReader.ReadElements(reader, parameterLength)
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(Me.AntennaId)
        writer.Write(Me.StartFrequency)
        writer.Write(Me.EndFrequency)
        ' Children are written last, after the three fixed fields, in the same order ReadValue
        ' reads them.
        writer.Write(Of ProtocolElement)(Me.ChildParameters)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)
        ' XML elements follow the wire order, and children are written under one collection
        ' element.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(11230), CObj(Me.AntennaId))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19134), CObj(Me.StartFrequency))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19163), CObj(Me.EndFrequency))
        SerializationHelper.WriteElement(Of ProtocolElement)(xmlWriter, StringResources.ReadString(11057), Me.ChildParameters)
    End Sub
End Class
