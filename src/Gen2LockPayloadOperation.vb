''' @exclude
Friend NotInheritable Class Gen2LockPayloadOperation
    Inherits ParameterRecordBase
    Protected Friend Const OperationName As String = "C1G2LockPayload"
    Protected Friend Const TypeNumber As UShort = 345
    ''' <summary>
    ''' Goes over the wire as a single byte; WriteValue narrows the enum value to Byte.
    ''' </summary>
    Public Privilege As OperatingMode
    Public DataField As LockDataField
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Sets both fields; the parameterless constructor leaves each enum at its zero value.
    ''' </summary>
    Public Sub New(ByVal lockPrivilege As OperatingMode, ByVal field As LockDataField)
        Me.New()
        Me.Privilege = lockPrivilege
        Me.DataField = field
    End Sub
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

#Region "Implementation of ParameterRecordBase"
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15221)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CType(EmbeddedData.ReadInt32(8272) And &HFFFF, UShort)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' The length is fixed because the value holds only two one-byte fields.
            Return CType(EmbeddedData.ReadInt32(8276) And &HFFFF, UShort)
        End Get
    End Property

    ''' <summary>
    ''' Reads two single bytes, the privilege first and then the data field, and casts each to its
    ''' enum without checking that the number is a defined member; elementLength is not used.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal elementLength As UShort)
        Privilege = CType(reader.ReadByte(), OperatingMode)
        DataField = CType(reader.ReadByte(), LockDataField)
    End Sub
    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        ' This order must match ReadValue: the privilege byte comes before the data field byte.
        writer.Write(CType(Privilege, Byte))
        writer.Write(CType(DataField, Byte))
    End Sub
    Protected Overrides Sub WriteXmlValue(ByVal output As System.Xml.XmlWriter)
        ' Both values are passed as [Enum], so WriteElement receives them typed as enums and not
        ' as raw bytes.
        SerializationHelper.WriteElement(output, StringResources.ReadString(21814), CType(Privilege, [Enum]))
        SerializationHelper.WriteElement(output, StringResources.ReadString(21833), CType(DataField, [Enum]))
    End Sub
#End Region
End Class
