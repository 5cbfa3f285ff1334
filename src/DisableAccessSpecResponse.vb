''' <summary>
''' The DISABLE_ACCESSSPEC_RESPONSE message is a Reader-to-Application response
''' to a DISABLE_ACCESSSPEC message.
''' 
''' AccessSpecs (operations) should be set up on tag(s) prior to inventorying
''' the tags. AccessSpecs (operations) may be bound to ROSpecs (Inventory),
''' in which case they will be automatically executed when the corresponding
''' tags are inventoried, backscattering the desired information.
''' </summary>

Friend NotInheritable Class DisableAccessSpecResponse
    Inherits Epc.ProtocolMessage
    ''' <summary>
    ''' Code 53 is DISABLE_ACCESSSPEC's 43 plus ten. Name and ProtocolCode return these constants.
    ''' </summary>
    Protected Friend Const OperationCode As System.UInt16 = 53US
    Protected Friend Const OperationName As System.String = "DISABLE_ACCESSSPEC_RESPONSE"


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
    ''' The size is whatever the status parameter serializes to, matching WriteBody, which writes
    ''' only Payload.
    ''' </summary>
    Public Overrides ReadOnly Property PayloadSize As UInt32
        Get
            Return SerializationHelper.GetSerializedLength(Payload)
        End Get
    End Property

    ' Construct message field by field.  We need to know message length
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal bodyLength As System.UInt32)
        ' bodyLength is not consulted; the LlrpStatus constructor reads the whole body.
        Payload = New LlrpStatus(reader)
    End Sub

    ' Marshals message field by field.
    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
        writer.Write(Payload)
    End Sub

    ' Convert message to XML.
    Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As System.Xml.XmlWriter)
        ' The status is emitted under "StatusCode", so readers of this XML depend on that name.
        SerializationHelper.WriteElement(Of LlrpStatus)(xmlWriter, "StatusCode", Payload)
    End Sub
End Class
