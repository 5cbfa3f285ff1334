''' <summary>
''' Carries a country code and a regulatory standard, followed by a variable list of nested
''' parameters, and converts them to and from the byte stream and XML. ReadValue reads two 16-bit
''' values and hands the octets of lengthSent that remain to CollectionReader, and WriteValue emits
''' them in the same order. ValueLength adds a fixed part to the serialized size of Entries.
''' </summary>
Friend NotInheritable Class RegulatoryCapabilities
    Inherits WideElement

    Protected Friend Const TypeName As String = "RegulatoryCapabilities"
    Protected Friend Const TypeNumber As UShort = 143 '-- TYPE = 143 

    Public CountryCode As UShort
    Public RegulatoryStandard As RegulatoryStandard
    Public Entries As List(Of ProtocolElement)

    Sub New()
        Entries = New List(Of ProtocolElement)
    End Sub
    ''' <summary>
    ''' Entries is not created here; ReadValue assigns it from CollectionReader.
    ''' </summary>
    Protected Friend Sub New(ByVal objBF As BigEndianReader)
        Me.Deserialize(objBF)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12393)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6756))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6760) + SerializationHelper.GetSerializedLength(Entries))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal objBF As BigEndianReader, ByVal lengthSent As UShort)
        Dim bitLengthSent As Long = objBF.Position
        CountryCode = objBF.ReadUInt16()
        ' CType to the enumeration does not check that the number is a defined member, so any
        ' value read is kept as is.
        RegulatoryStandard = CType(objBF.ReadUInt16(), RegulatoryStandard)
        ' Four octets have been consumed here; for example, lengthSent 12 leaves 8 for Entries.
        Dim remainingOctets As UShort = lengthSent - CUShort(objBF.Position - bitLengthSent)
        Entries = CollectionReader.ReadElements(objBF, remainingOctets)
    End Sub

    Protected Overrides Sub WriteValue(ByVal objOP As PacketWriter)
        objOP.Write(CountryCode)
        objOP.Write(CUShort(RegulatoryStandard))
        objOP.Write(Entries)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XW As System.Xml.XmlWriter)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(18558), CountryCode)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(18581), RegulatoryStandard)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(11057), Entries)
    End Sub

End Class
