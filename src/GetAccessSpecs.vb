''' <summary>
''' The GET_ACCESSSPEC message is an Application-to-Reader command, used to
''' returns a list of all access specifications (operations) on the Reader.
''' 
''' AccessSpecs (operations) should be set up on tag(s) prior to inventorying
''' the tags. AccessSpecs (operations) may be bound to ROSpecs (Inventory),
''' in which case they will be automatically executed when the corresponding
''' tags are inventoried, backscattering the desired information.
''' </summary>
Friend NotInheritable Class GetAccessSpecs
    Inherits Epc.ProtocolMessage

    ''' <summary>
    ''' The matching response, GET_ACCESSSPECS_RESPONSE, uses 54.
    ''' </summary>
    Protected Friend Const OperationCode As System.UInt16 = 44US
    Protected Friend Const OperationName As System.String = "GET_ACCESSSPECS"


    ''' <summary>
    ''' The command carries no fields, so the length is all it needs.
    ''' </summary>
    Sub New(ByVal length As System.UInt32)
        MyBase.New(length)
    End Sub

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
    ''' This command has no body. Its size is zero, and the three body methods below read, write and
    ''' emit nothing; adding a field means changing all four together.
    ''' </summary>
    Public Overrides ReadOnly Property PayloadSize As UInt32
        Get
            Return 0
        End Get
    End Property

    ' Construct message field by field.  We need to know message length
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal bodyLength As System.UInt32)

    End Sub

    ' Marshals message field by field.
    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)

    End Sub

    ' Convert message to XML.

    Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As System.Xml.XmlWriter)

    End Sub

End Class
