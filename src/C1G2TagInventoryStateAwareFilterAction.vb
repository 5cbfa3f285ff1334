' Holds a Target and an Action, each an enum stored as a single byte, and converts them between
' binary and XML form. ReadValue and WriteValue both handle Target before Action. ValueLength is
' fixed and does not depend on the field values. In XML, both fields are written as enums rather
' than as raw bytes.
Imports System.Xml

Friend NotInheritable Class C1G2TagInventoryStateAwareFilterAction
    Inherits WideElement

#Region " Constructors "
    Public Sub New()
    End Sub

    Public Sub New(ByVal targetState As LedState, _
                   ByVal filterAction As AntennaNumber)
        MyClass.New()
        Me.Target = targetState
        Me.Action = filterAction
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub
#End Region

#Region " Overridden members "
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14784)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8000))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8004))
        End Get
    End Property

    ''' <summary>
    ''' The length argument is not used; exactly two bytes are read. Any byte value becomes the enum
    ''' value as it stands, since CType does not check that the value is a defined member.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        Target = CType(reader.ReadByte(), LedState)
        Action = CType(reader.ReadByte(), AntennaNumber)
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(CByte(Target))
        writer.Write(CByte(Action))
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21510), CType(Target, [Enum]))
        ' The element name comes from the same string resource that the state-unaware action class
        ' uses for its Action element.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21523), CType(Action, [Enum]))
    End Sub
#End Region

#Region " Fields "
    Protected Friend Const ParameterName As String = "C1G2TagInventoryStateAwareFilterAction"
    Protected Friend Const TypeId As UShort = 333

    Public Target As LedState
    Public Action As AntennaNumber
#End Region
End Class
