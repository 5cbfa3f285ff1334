''' <summary>
''' Carries a client operation request as a single TagReportData parameter. Its response,
''' CLIENT_REQUEST_OP_RESPONSE, uses code 55.
''' </summary>
Friend NotInheritable Class ClientRequestOp
    Inherits Epc.ProtocolMessage
    Protected Friend Const OperationCode As System.UInt16 = 45US
    Protected Friend Const OperationName As System.String = "CLIENT_REQUEST_OP"


    Sub New(ByVal length As System.UInt32)
        MyBase.New(length)
    End Sub

    Sub New(ByVal length As System.UInt32, ByVal requestSpec As Epc.TagReportData)
        MyBase.New(length)

        Me.Request = requestSpec
    End Sub
    Public Request As Epc.TagReportData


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
    ''' The size comes from Request alone, the only thing WriteBody writes.
    ''' </summary>
    Public Overrides ReadOnly Property PayloadSize As UInt32
        Get
            Return SerializationHelper.GetSerializedLength(Request)
        End Get
    End Property

    ' Construct message field by field.  We need to know message length
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal bodyLength As System.UInt32)
        ' bodyLength is not consulted; the TagReportData constructor reads the whole request.
        Request = New TagReportData(reader)
    End Sub

    ' Marshals message field by field.
    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
        writer.Write(Request)
    End Sub

    ' Convert message to XML.
    Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As System.Xml.XmlWriter)
        ' The element name is "ClientOpSpec" even though the field is a TagReportData.
        SerializationHelper.WriteElement(Of TagReportData)(xmlWriter, "ClientOpSpec", Request)
    End Sub
End Class
