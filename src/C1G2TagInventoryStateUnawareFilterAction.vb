' Holds a single Action enum carried as one byte, and converts it between binary and XML form.
' ValueLength is fixed and does not depend on the value of Action.
Imports System.Xml

Friend NotInheritable Class C1G2TagInventoryStateUnawareFilterAction
    Inherits WideElement

#Region " Constructors "
    Public Sub New()
    End Sub

    Public Sub New(ByVal filterAction As TriggerSource)
        MyClass.New()
        Me.Action = filterAction
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub
#End Region

#Region " Overridden members "
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14861)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8008))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8012))
        End Get
    End Property

    ''' <summary>
    ''' The length argument is not used; one byte is read and cast to TriggerSource as it stands,
    ''' since CType does not check that the value is a defined member.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        Action = CType(reader.ReadByte(), TriggerSource)
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(CByte(Action))
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As XmlWriter)
        ' The element name comes from the same string resource that the state-aware action class
        ' uses for its Action element.
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21523), CType(Action, [Enum]))
    End Sub
#End Region

#Region " Fields "
    Protected Friend Const ParameterName As String = "C1G2TagInventoryStateUnawareFilterAction"
    Protected Friend Const TypeId As UShort = 334

    Public Action As TriggerSource
#End Region
End Class
