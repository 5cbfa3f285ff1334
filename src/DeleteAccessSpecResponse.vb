''' <summary>
''' The DELETE_ACCESSSPEC_RESPONSE message is a Reader-to-Application response
''' to a DELETE_ACCESSSPEC message.
''' 
''' AccessSpecs (operations) should be set up on tag(s) prior to inventorying
''' the tags. AccessSpecs (operations) may be bound to ROSpecs (Inventory),
''' in which case they will be automatically executed when the corresponding
''' tags are inventoried, backscattering the desired information.
''' </summary>
Friend NotInheritable Class DeleteAccessSpecResponse
    Inherits Epc.ProtocolMessage

    ''' <summary>
    ''' Name and ProtocolCode return these two constants, so editing either changes how this message
    ''' identifies itself.
    ''' </summary>
    Protected Friend Const OperationCode As System.UInt16 = 51US
    Protected Friend Const OperationName As System.String = "DELETE_ACCESSSPEC_RESPONSE"


    Sub New(ByVal length As System.UInt32)
        MyBase.New(length)
    End Sub

    Public Payload As Epc.LlrpStatus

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

    ''' <summary>
    ''' The size is whatever the status parameter serializes to. It must stay in step with
    ''' WriteBody, which writes only Payload.
    ''' </summary>
    Public Overrides ReadOnly Property PayloadSize As UInt32
        Get
            Return SerializationHelper.GetSerializedLength(Payload)
        End Get
    End Property

    ' Construct message field by field.  We need to know message length
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal bodyLength As System.UInt32)
        ' bodyLength is not consulted here; the whole body is read by the LlrpStatus constructor.
        Payload = New LlrpStatus(reader)
    End Sub

    ' Marshals message field by field.
    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
        writer.Write(Payload)
    End Sub

    ' Convert message to XML.
    Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As System.Xml.XmlWriter)
        ' The status is emitted under the element name "StatusCode", so anything reading this XML
        ' depends on that name.
        SerializationHelper.WriteElement(Of LlrpStatus)(xmlWriter, "StatusCode", Payload)
    End Sub
End Class
