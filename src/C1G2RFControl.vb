' Holds two 16-bit values, ModeIndex and Tari, and converts them between binary and XML form.
' ReadValue and WriteValue both handle ModeIndex first and Tari second, so changing the order in
' one requires the same change in the other.
Imports System.Xml

Friend NotInheritable Class C1G2RFControl
    Inherits WideElement

#Region " Constructors "
    Public Sub New()
    End Sub

    Public Sub New(ByVal mode As UShort, _
                   ByVal tariValue As UShort)
        MyClass.New()
        Me.ModeIndex = mode
        Me.Tari = tariValue
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub
#End Region

#Region " Overridden members "
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14942)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(8016))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' The size is fixed and does not depend on the field values, so it must be updated if
            ' a field is added to ReadValue and WriteValue.
            Return CUShort(EmbeddedData.ReadInt32(8020))
        End Get
    End Property

    ''' <summary>
    ''' The length argument is not used; exactly two UInt16 values are consumed whatever length
    ''' says.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
        ModeIndex = reader.ReadUInt16()
        Tari = reader.ReadUInt16()
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(ModeIndex)
        writer.Write(Tari)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21536), CObj(ModeIndex))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21555), CObj(Tari))
    End Sub
#End Region

#Region " Fields "
    Protected Friend Const ParameterName As String = "C1G2RFControl"
    Protected Friend Const TypeId As UShort = 335

    Public ModeIndex As UShort
    Public Tari As UShort
#End Region
End Class
