''' <summary>
''' Encodes a keepalive setting as a one-byte kind followed by a 32-bit interval, with a fixed value
''' length. The same two fields are written to XML.
''' </summary>
Friend NotInheritable Class KeepaliveMessage
    Inherits WideElement

    Protected Friend Const ElementNameText As String = "KeepaliveSpec"
    Protected Friend Const MessageTypeCode As UShort = &HDC

    Public Kind As ActiveFlag
    Public Interval As UInteger

    Public Sub New()
    End Sub

    Public Sub New(kindValue As ActiveFlag, intervalValue As UInteger)
        Me.New()
        Me.Kind = kindValue
        Me.Interval = intervalValue
    End Sub

    Protected Friend Sub New(messageBin As BigEndianReader)
        Deserialize(messageBin)
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return StringResources.ReadString(13248)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7076))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength As UShort
        Get
            ' The length is constant because both fields have a fixed size.
            Return CUShort(EmbeddedData.ReadInt32(7080))
        End Get
    End Property

    Protected Overrides Sub ReadValue(messageBin As BigEndianReader, mslen As UShort)
        ' The byte is cast straight to ActiveFlag with no range check, so an undefined value is
        ' kept as it is.
        Kind = CType(messageBin.ReadByte, ActiveFlag)
        Interval = messageBin.ReadUInt32
    End Sub

    ''' <summary>
    ''' The fields are written in the order ReadValue reads them: the kind byte first, then the
    ''' interval.
    ''' </summary>
    Protected Overrides Sub WriteValue(cBin As PacketWriter)
        cBin.Write(CByte(Kind))
        cBin.Write(Interval)
    End Sub

    Protected Overrides Sub WriteXmlValue(xw As Xml.XmlWriter)
        SerializationHelper.WriteElement(xw, StringResources.ReadString(19419), Kind)
        SerializationHelper.WriteElement(xw, StringResources.ReadString(19460), Interval)
    End Sub

End Class
