''' <summary>
''' Holds a stop-trigger setting made of a PollingState value and a 16-bit operation count, and
''' converts it to and from binary and XML form. ReadValue casts one byte to PollingState and then
''' reads a UInt16 count, ignoring its length argument. WriteValue narrows the enum to a byte and
''' writes the same two fields in the same order, so the two methods must change together.
''' ValueLength comes from a stored value rather than from the fields, so any change to the layout
''' also means revisiting that value. The parameterless constructor leaves both fields at zero.
''' </summary>
Friend NotInheritable Class AccessSpecStopTrigger
    Inherits WideElement
    Protected Friend Const ElementName As String = "AccessSpecStopTrigger"
    Protected Friend Const TypeNumber As UInt16 = 208

    Public StopTriggerType As PollingState
    Public OperationCountValue As UInt16

    Public Sub New()
    End Sub

    Public Sub New(ByVal StopTriggerType As PollingState, ByVal OperationCountValue As UInt16)
        Me.New()
        Me.StopTriggerType = StopTriggerType
        Me.OperationCountValue = OperationCountValue
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13030)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6996))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(7000))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UInt16)
        StopTriggerType = CType(reader.ReadByte(), PollingState)
        OperationCountValue = reader.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(CByte(StopTriggerType))
        writer.Write(OperationCountValue)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(writer, StringResources.ReadString(13030), CType(StopTriggerType, [Enum]))
        SerializationHelper.WriteElement(writer, StringResources.ReadString(19275), CObj(OperationCountValue))
    End Sub
End Class
