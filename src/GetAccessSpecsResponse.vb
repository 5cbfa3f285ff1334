''' <summary>
''' The GET_ACCESSSPEC_RESPONSE message is a Reader-to-Application response
''' to a GET_ACCESSSPEC message.
''' 
''' AccessSpecs (operations) should be set up on tag(s) prior to inventorying
''' the tags. AccessSpecs (operations) may be bound to ROSpecs (Inventory),
''' in which case they will be automatically executed when the corresponding
''' tags are inventoried, backscattering the desired information.
''' </summary>
Friend NotInheritable Class GetAccessSpecsResponse
    Inherits Epc.ProtocolMessage

    Protected Friend Const OperationCode As System.UInt16 = 54US
    Protected Friend Const OperationName As System.String = "GET_ACCESSSPECS_RESPONSE"

    Sub New(ByVal length As System.UInt32)
        MyBase.New(length)
        ' Starts with an empty list so PayloadSize, WriteBody and WriteXmlBody work when no specs
        ' are added. The stream constructor leaves the list to ReadBody.
        AccessSpecs = New List(Of Epc.ProtocolElement)
    End Sub

    ' Strongly typed fields of message:
 
    Public Payload As Epc.LlrpStatus

    Public AccessSpecs As List(Of Epc.ProtocolElement)

    ' Used to bind message class to specific message type
    Public Overrides ReadOnly Property Name As String
        Get
            Return OperationName
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolCode As UInt16
        Get
            Return OperationCode
        End Get

    End Property


    ' Unmarshalls raw byte array into its various parameter fields
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        ReadFrom(reader)
    End Sub

    Public Overrides ReadOnly Property PayloadSize As UInt32
        Get
            ' The total is the status size plus the summed size of every spec in the list.
            Return CUInt(SerializationHelper.GetSerializedLength(Payload) + _
            SerializationHelper.GetSerializedLength(Of ProtocolElement)(AccessSpecs))
        End Get
    End Property

    ' Construct message field by field.  We need to know message length
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal bodyLength As System.UInt32)
        Dim index As Long
        ' The position before the status is kept so the bytes the status consumed can be measured.
        index = reader.Position
        Payload = New LlrpStatus(reader)
        ' Whatever the status did not use belongs to the spec list. For example, bodyLength 40
        ' with 8 bytes of status leaves 32 for AccessSpecs.
        Dim slen As UInt32 = bodyLength - CUInt(reader.Position - index)
        ' Replaces any earlier list. slen tells the collection reader how many bytes of specs
        ' follow.
        AccessSpecs = CollectionReader.ReadElements(reader, slen)
    End Sub

    ' Marshals message field by field.
    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
        writer.Write(Payload)
        ' Order matters: status first, then specs, matching ReadBody.
        writer.Write(Of ProtocolElement)(AccessSpecs)
    End Sub

    ' Convert message to XML.
    Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(Of LlrpStatus)(xmlWriter, "StatusCode", Payload)
        ' The list is emitted under "ImpinjAccessSpecList".
        SerializationHelper.WriteElement(Of ProtocolElement)(xmlWriter, "ImpinjAccessSpecList", AccessSpecs)
    End Sub
End Class
