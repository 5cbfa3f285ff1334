#Region " LLRPMessage - ReaderExceptionEvent "
''' <summary>
''' This message is sent from LLRP Reader to  LLRP Client for reader failure.
''' </summary>
Friend NotInheritable Class ReaderExceptionEventParameter
    Inherits WideElement
    Protected Friend Const ElementName As String = "ReaderExceptionEvent"
    Protected Friend Const TypeNumber As UShort = 252

#Region "PublicFields  "
    ''' <summary>
    ''' Variable-length text, so ValueLength and ReadValue both have to measure it rather than use a
    ''' fixed size.
    ''' </summary>
    Public Message As String
    '<field Type="Array" Name="Parameter" Type="Parameter" minCount="0" maxCount="n" />
    Public Details As System.Collections.Generic.List(Of ProtocolElement)
#End Region

#Region "Public Overrides Properties  "
#End Region

    Public Sub New()
        ' The empty list here exists only for instances built in code. The reader constructor
        ' leaves Details to ReadValue.
        Details = New System.Collections.Generic.List(Of ProtocolElement)
    End Sub

    Protected Friend Sub New(ByVal msg As BigEndianReader)
        Call Deserialize(msg)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(14287)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7680))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' No fixed part is added. The length is the serialized size of Message plus that of
            ' Details, converted with CUShort, which raises an overflow above 65535.
            Return CUShort(SerializationHelper.GetSerializedLength(Me.Message) + SerializationHelper.GetSerializedLength(Me.Details))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal msg As BigEndianReader, ByVal nDataLength As UShort)
        ' Start position, saved so the variable number of bytes used by Message can be subtracted
        ' from nDataLength afterwards.
        Dim nBytesRead As Long = msg.Position

        Me.Message = msg.ReadString()
        ' If Message took 12 bytes of a 30-byte value, the collection reader is given the
        ' remaining 18 bytes for nested elements. nDataLength must cover what Message used, since
        ' the subtraction is unsigned.
        Details = CollectionReader.ReadElements(msg, nDataLength - CUShort(msg.Position - nBytesRead))
    End Sub

    Protected Overrides Sub WriteValue(ByVal msg As PacketWriter)
        msg.Write(Message)
        ' Message first, then Details, matching the order ReadValue reads them.
        msg.Write(Details)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XmlWriter As System.Xml.XmlWriter)
        Call SerializationHelper.WriteElement(XmlWriter, StringResources.ReadString(7935), Me.Message)
        Call SerializationHelper.WriteElement(XmlWriter, StringResources.ReadString(11057), Me.Details)
    End Sub
End Class
#End Region
