''' <summary>
''' LoopSpec
''' </summary>
Friend NotInheritable Class LoopSpec
    Inherits WideElement

    Protected Friend Const ParameterName As String = "LoopSpec"
    Protected Friend Const TypeId As UInt16 = 355

    ''' <summary>
    ''' The only field, so ValueLength is a fixed amount from embedded data with no child part.
    ''' </summary>
    Public LoopCount As UInt32

    Public Sub New()
        ' The default count comes from embedded data; the value constructor overwrites it after
        ' calling this one.
        Me.LoopCount = CType(EmbeddedData.ReadInt32(6948), UInt32)
    End Sub

    Public Sub New(ByVal loopCountValue As UInt32)
        MyClass.New()
        Me.LoopCount = loopCountValue
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(19239)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CType(EmbeddedData.ReadInt32(6940), UInt16)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return CType(EmbeddedData.ReadInt32(6944), UInt16)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UInt16)
        Dim startByte As Int64 = reader.Position
        ' Reads exactly four bytes, whatever length says.
        Me.LoopCount = reader.ReadUInt32()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        ' Written as a four-byte UInt32, the counterpart of ReadUInt32 in ReadValue.
        writer.Write(Me.LoopCount)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19256), CObj(Me.LoopCount))
    End Sub

End Class
