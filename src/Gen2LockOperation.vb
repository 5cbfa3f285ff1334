Imports System.Xml

''' @exclude
Friend NotInheritable Class Gen2LockOperation
    Inherits ParameterRecordBase
    Protected Friend Const OperationName As String = "C1G2Lock"
    Protected Friend Const TypeNumber As UShort = 344
    Public OperationSpecId As UShort
    Public AccessPassword As UInt32
    ''' <summary>
    ''' Nested lock payload records carried inside this operation; their combined serialized size is
    ''' part of ValueLength.
    ''' </summary>
    Public LockPayloads As List(Of ProtocolElement)
    Public Sub New()
        MyBase.New()
        ' The list is created here so callers can add payloads and ValueLength can measure it
        ' without first checking for Nothing.
        LockPayloads = New List(Of ProtocolElement)
    End Sub
    ''' <summary>
    ''' No payloads are passed in here; callers add them to LockPayloads after construction.
    ''' </summary>
    Public Sub New(ByVal opSpecId As UShort, ByVal password As UInt32)
        Me.New()
        Me.OperationSpecId = opSpecId
        Me.AccessPassword = password
    End Sub
    ''' <summary>
    ''' This path does not call Me.New, so LockPayloads is not created here; ReadValue assigns it
    ''' from the stream.
    ''' </summary>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

#Region "Implementation of ParameterRecordBase"
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(15204)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CType(EmbeddedData.ReadInt32(8264) And &HFFFF, UShort)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' Adds a stored fixed part to the serialized size of every payload record, so the
            ' result changes whenever LockPayloads is edited.
            Return CType(EmbeddedData.ReadInt32(8268) + SerializationHelper.GetSerializedLength(LockPayloads), UShort)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal elementLength As UShort)
        ' The start position is saved so that the bytes used by the fixed fields can be taken away
        ' from elementLength.
        Dim startPosition As Long = reader.Position
        OperationSpecId = reader.ReadUInt16()
        AccessPassword = reader.ReadUInt32()
        ' Whatever is left after the six bytes of spec id and password belongs to the payload
        ' list; for example, an elementLength of 18 leaves 12 bytes for ReadElements.
        Dim remaining As UShort = CType(elementLength - CType(reader.Position - startPosition, UShort), UShort)
        ' ReadElements is given a byte budget, not an element count, and the list it returns
        ' replaces any payloads already held.
        LockPayloads = CollectionReader.ReadElements(reader, CLng(remaining))
    End Sub
    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(OperationSpecId)
        writer.Write(AccessPassword)
        ' Payloads are written after the fixed fields, which is the order ReadValue expects when
        ' it measures the remaining bytes.
        writer.Write(LockPayloads)
    End Sub
    Protected Overrides Sub WriteXmlValue(ByVal output As XmlWriter)
        SerializationHelper.WriteElement(output, StringResources.ReadString(14328), CObj(OperationSpecId))
        SerializationHelper.WriteElement(output, StringResources.ReadString(21699), CObj(AccessPassword))
        SerializationHelper.WriteElement(output, StringResources.ReadString(11057), LockPayloads)
    End Sub
#End Region
End Class
