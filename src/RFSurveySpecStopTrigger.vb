''' <summary>
''' RFSurveySpecStopTrigger
''' </summary>
Friend NotInheritable Class RFSurveySpecStopTrigger
    Inherits WideElement

    Protected Friend Const ParameterName As String = "RFSurveySpecStopTrigger"
    Protected Friend Const TypeId As UInt16 = 188

    Public TriggerType As IdentifyMode
    Public Timeout As UInt32
    ''' <summary>
    ''' With no child list, the value size is fixed and taken from embedded data in ValueLength.
    ''' </summary>
    Public TagCount As UInt32

    ''' <summary>
    ''' Leaves TriggerType, Timeout and TagCount at their default zero values.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal triggerTypeValue As IdentifyMode, ByVal timeoutValue As UInt32, ByVal tagCountValue As UInt32)
        MyClass.New()
        Me.TriggerType = triggerTypeValue
        Me.Timeout = timeoutValue
        Me.TagCount = tagCountValue
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12983)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CType(EmbeddedData.ReadInt32(6932), UInt16)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' Fixed length with no child part, since this parameter holds no nested elements.
            Return CType(EmbeddedData.ReadInt32(6936), UInt16)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UInt16)
        ' Reads 1 + 4 + 4 = 9 bytes in a fixed order and does not use length.
        Me.TriggerType = CType(reader.ReadByte(), IdentifyMode)
        Me.Timeout = reader.ReadUInt32()
        Me.TagCount = reader.ReadUInt32()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        ' The trigger type goes out as a single byte, matching the ReadByte in ReadValue, followed
        ' by two four-byte values.
        writer.Write(CType(Me.TriggerType, Byte))
        writer.Write(Me.Timeout)
        writer.Write(Me.TagCount)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As System.Xml.XmlWriter)
        ' TriggerType is written as an enum element, while the two counters are written as plain
        ' values.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19188), CType(Me.TriggerType, System.Enum))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19219), CObj(Me.Timeout))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19236), CObj(Me.TagCount))
    End Sub

End Class
