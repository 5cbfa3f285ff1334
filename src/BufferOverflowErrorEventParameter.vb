#Region " LLRPMessage - ReportBufferOverflowErrorEvent "
''' <summary>
''' This message is sent from LLRP Reader to  LLRP Client indicating that the reader lost one or more reports due to no available memory.
''' </summary>
Friend NotInheritable Class BufferOverflowErrorEventParameter
    Inherits WideElement
    Protected Friend Const ElementName As String = "ReportBufferOverflowErrorEvent"
    Protected Friend Const TypeNumber As UShort = 251

#Region "PublicFields  "
#End Region

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal msg As BigEndianReader)
        Call Deserialize(msg)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14226)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7672))
        End Get
    End Property

    ''' <summary>
    ''' This event has no fields, so its value length is a stored constant.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7676))
        End Get
    End Property

    ''' <summary>
    ''' Nothing is read. The event carries no fields, and its presence alone is the signal.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal msg As BigEndianReader, ByVal nDataLength As UShort)
    End Sub

    ''' <summary>
    ''' No value bytes are written, which matches the empty read.
    ''' </summary>
    Protected Overrides Sub WriteValue(ByVal msg As PacketWriter)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XmlWriter As System.Xml.XmlWriter)
    End Sub
End Class
#End Region
