#Region " LLRPMessage - ReportBufferLevelWarningEvent "
''' <summary>
''' This message is sent from LLRP Reader to  LLRP Client indicating how full the report buffer is.
''' </summary>
Friend NotInheritable Class BufferLevelWarningEventParameter
    Inherits WideElement
    Protected Friend Const ElementName As String = "ReportBufferLevelWarningEvent"
    Protected Friend Const TypeNumber As UShort = 250

#Region "PublicFields  "
    ''' <summary>
    ''' Read and written as a raw byte, so any value from 0 to 255 is kept as is.
    ''' </summary>
    Public BufferFillPercent As Byte
#End Region

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal msg As BigEndianReader)
        Call Deserialize(msg)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14167)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7664))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' Fixed value length taken from EmbeddedData, since the only content is one byte.
            Return CUShort(EmbeddedData.ReadInt32(7668))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal msg As BigEndianReader, ByVal nDataLength As UShort)
        ' Consumes exactly one byte, whatever nDataLength says.
        Me.BufferFillPercent = msg.ReadByte()
    End Sub

    Protected Overrides Sub WriteValue(ByVal msg As PacketWriter)
        ' Writes the same single byte that ReadValue consumes.
        msg.Write(BufferFillPercent)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XmlWriter As System.Xml.XmlWriter)
        ' The XML output carries only this one field, under the element name read from
        ' StringResources.
        Call SerializationHelper.WriteElement(XmlWriter, StringResources.ReadString(20475), Me.BufferFillPercent)
    End Sub
End Class
#End Region
