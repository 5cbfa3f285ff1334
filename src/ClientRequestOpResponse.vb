''' <summary>
''' Reply to CLIENT_REQUEST_OP carrying one ClientRequestResponse result. Code 55 is the request's
''' 45 plus ten.
''' </summary>
Friend NotInheritable Class ClientRequestOpResponse
    Inherits Epc.ProtocolMessage
    Protected Friend Const OperationCode As System.UInt16 = 55US
    Protected Friend Const OperationName As System.String = "CLIENT_REQUEST_OP_RESPONSE"


    Sub New(ByVal length As System.UInt32)
        MyBase.New(length)
    End Sub

    Public Result As Epc.ClientRequestResponse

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
    ''' The size comes from Result alone, matching WriteBody.
    ''' </summary>
    Public Overrides ReadOnly Property PayloadSize As UInt32
        Get
            Return SerializationHelper.GetSerializedLength(Result)
        End Get
    End Property

    ' Construct message field by field.  We need to know message length
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal bodyLength As System.UInt32)
        ' bodyLength is not consulted; the ClientRequestResponse constructor consumes the body.
        Result = New ClientRequestResponse(reader)
    End Sub

    ' Marshals message field by field.
    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
        writer.Write(Result)
    End Sub

    ' Convert message to XML.
    Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As System.Xml.XmlWriter)
        ' The result is emitted under "ClientOpSpecResult", which XML readers rely on.
        SerializationHelper.WriteElement(Of ClientRequestResponse)(xmlWriter, "ClientOpSpecResult", Result)
    End Sub
End Class
