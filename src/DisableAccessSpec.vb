''' <summary>
''' The DISABLE_ACCESSSPEC message is an Application-to-Reader command, used to
''' disable an AccessSpec on the Reader. AccessSpecs may act as listen-only 
''' monitors on a ROSpec. AccessSpecs that are enabled and bound to a ROSpec will
''' monitor the air (listen to the communication) between the Reader and the tag
''' population for events. When tags singulate, the TagReportData parameters are 
''' returned and a ROAccessReport is sent from the Reader.
''' 
''' AccessSpecs (operations) should be set up on tag(s) prior to inventorying
''' the tags. AccessSpecs (operations) may be bound to ROSpecs (Inventory),
''' in which case they will be automatically executed when the corresponding
''' tags are inventoried, backscattering the desired information.
''' </summary>

Friend NotInheritable Class DisableAccessSpec
    Inherits Epc.ProtocolMessage
    ''' <summary>
    ''' The matching response, DISABLE_ACCESSSPEC_RESPONSE, uses 53, ten above this code.
    ''' </summary>
    Protected Friend Const OperationCode As System.UInt16 = 43US
    Protected Friend Const OperationName As System.String = "DISABLE_ACCESSSPEC"


    Sub New(ByVal length As System.UInt32)
        MyBase.New(length)
    End Sub

    ''' <summary>
    ''' Builds an outgoing command for one AccessSpec. The length is passed to the base unchanged.
    ''' </summary>
    Sub New(ByVal length As System.UInt32, ByVal specId As UInt32)
        MyBase.New(length)

        Me.AccessSpecId = specId
    End Sub
    Public AccessSpecId As UInt32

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
            ' The body is a fixed 4 bytes: the single UInt32 AccessSpecId that WriteBody writes
            ' and ReadBody reads.
            Return 4
        End Get
    End Property

    ' Construct message field by field.  We need to know message length
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal bodyLength As System.UInt32)
        ' Reads exactly four bytes whatever bodyLength says, in the reader's big-endian order.
        AccessSpecId = reader.ReadUInt32()
    End Sub

    ' Marshals message field by field.
    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
        writer.Write(AccessSpecId)
    End Sub

    ' Convert message to XML.

    Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As System.Xml.XmlWriter)
        ' CObj passes the id to WriteElement boxed as Object.
        SerializationHelper.WriteElement(xmlWriter, "AccessSpecId", CObj(AccessSpecId))
    End Sub

End Class
