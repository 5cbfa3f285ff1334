Imports System.Xml

''' @exclude
Friend NotInheritable Class Gen2KillOperation
    Inherits ParameterRecordBase
    Protected Friend Const OperationName As String = "C1G2Kill"
    Protected Friend Const TypeNumber As UShort = 343
    Public OperationSpecId As UShort
    Public KillPassword As UInt32
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Sets both fields in one step; the parameterless constructor leaves the spec id and password
    ''' at zero.
    ''' </summary>
    Public Sub New(ByVal opSpecId As UShort, ByVal killPwd As UInt32)
        Me.New()
        Me.OperationSpecId = opSpecId
        Me.KillPassword = killPwd
    End Sub
    ''' <summary>
    ''' Fills the record from a stream by passing the reader to the base class Deserialize; the
    ''' fields keep their default values until that fills them.
    ''' </summary>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

#Region "Implementation of ParameterRecordBase"
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15187)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            ' The stored 32-bit integer is cut to its low 16 bits, so the narrowing cast to UShort
            ' cannot go out of range.
            Return CType(EmbeddedData.ReadInt32(8256) And &HFFFF, UShort)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' The value length is a stored figure rather than a computed one, because both fields
            ' have fixed sizes.
            Return CType(EmbeddedData.ReadInt32(8260) And &HFFFF, UShort)
        End Get
    End Property

    ''' <summary>
    ''' Reads exactly six bytes, two for the spec id and then four for the password, in the order
    ''' WriteValue writes them; elementLength is ignored because the size never varies.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal elementLength As UShort)
        OperationSpecId = reader.ReadUInt16()
        KillPassword = reader.ReadUInt32()
    End Sub
    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(OperationSpecId)
        writer.Write(KillPassword)
    End Sub
    Protected Overrides Sub WriteXmlValue(ByVal output As XmlWriter)
        SerializationHelper.WriteElement(output, StringResources.ReadString(14328), CObj(OperationSpecId))
        SerializationHelper.WriteElement(output, StringResources.ReadString(21789), CObj(KillPassword))
    End Sub
#End Region
End Class
