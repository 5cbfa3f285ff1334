''' <summary>
''' Holds one index and power value pair as a fixed four-byte parameter, read and written as two
''' 16-bit values in the same order and mirrored into XML. ValueLength returns a value read from
''' EmbeddedData rather than computing it from the fields.
''' </summary>
Friend NotInheritable Class TransmitPowerLevelTableEntry
    Inherits WideElement

    Protected Friend Const TypeName As String = "TransmitPowerLevelTableEntry"
    Protected Friend Const TypeNumber As UShort = 145 '-- TYPE = 145

    Public TransmitPowerIndex As UShort
    Public TransmitPowerValue As UShort

    Sub New()
        'Nothing
    End Sub
    Protected Friend Sub New(ByVal objBF As BigEndianReader)
        Me.Deserialize(objBF)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12477)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6768))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6772))
        End Get
    End Property

    ''' <summary>
    ''' lengthSent is not checked; two 16-bit values are consumed whatever the header declared.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal objBF As BigEndianReader, ByVal lengthSent As UShort)
        TransmitPowerIndex = objBF.ReadUInt16()
        TransmitPowerValue = objBF.ReadUInt16()
    End Sub

    ''' <summary>
    ''' Index first, then value, matching ReadValue.
    ''' </summary>
    Protected Overrides Sub WriteValue(ByVal objOP As PacketWriter)
        objOP.Write(TransmitPowerIndex)
        objOP.Write(TransmitPowerValue)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XW As System.Xml.XmlWriter)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(17754), TransmitPowerIndex)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(18626), TransmitPowerValue)
    End Sub

End Class
