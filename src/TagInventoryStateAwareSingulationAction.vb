''' <summary>
''' Serializes a state-aware singulation action as a single packed byte holding State (typed
''' LogLevel) and Action (typed EnableState). ValueLength is a fixed size loaded from EmbeddedData,
''' because the value has no variable-length part. ReadValue shifts and masks the byte with
''' EmbeddedData constants and casts each result back to its enum type. WriteValue masks each enum's
''' byte value, shifts it into position and ORs it onto a base byte from EmbeddedData, so bits
''' beyond a field's mask are discarded. The only public constructor requires both fields, while the
''' reader constructor fills them through deserialization.
''' </summary>
Friend NotInheritable Class TagInventoryStateAwareSingulationAction
    Inherits WideElement

    Protected Friend Const ParameterName As String = "C1G2TagInventoryStateAwareSingulationAction"
    Protected Friend Const TypeNumber As UInt16 = 337

    Public State As LogLevel
    Public Action As EnableState

    Public Sub New(ByVal State As LogLevel, ByVal Action As EnableState)

        Me.State = State
        Me.Action = Action

    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)

        MyBase.New()

        Deserialize(reader)

    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15014)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(8068))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return EmbeddedData.ReadInt32(8072)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UInt16)

        Dim packed As Byte = reader.ReadByte()

        State = CType(CByte(packed >> EmbeddedData.ReadInt32(8076)) And EmbeddedData.ReadInt32(8080), LogLevel)

        Action = CType(CByte(packed >> EmbeddedData.ReadInt32(8084)) And EmbeddedData.ReadInt32(8088), EnableState)

    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)

        Dim packed As Byte = EmbeddedData.ReadInt32(8092)

        packed = CByte(packed Or ((CType(State, Byte) And EmbeddedData.ReadInt32(8096)) << EmbeddedData.ReadInt32(8100)))
        packed = CByte(packed Or ((CType(Action, Byte) And EmbeddedData.ReadInt32(8104)) << EmbeddedData.ReadInt32(8108)))

        writer.Write(packed)

    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21635), CType(State, System.Enum))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(21654), CType(Action, System.Enum))

    End Sub

End Class ' TagInventoryStateAwareSingulationAction
