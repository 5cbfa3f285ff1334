'-- Frequency Information Parameter Custom Object

Friend NotInheritable Class FrequencyInformation
    Inherits WideElement

    Protected Friend Const TypeName As String = "FrequencyInformation"
    Protected Friend Const TypeNumber As UShort = 146 '-- TYPE = 146

    ''' <summary>
    ''' Set from a single bit of the leading byte; ReservedBits holds other bits of that same byte.
    ''' </summary>
    Public Hopping As Boolean
    Public ReservedBits As Byte
    ''' <summary>
    ''' Nested parameters that follow the bit-field byte. The parameterless constructor creates it
    ''' so ValueLength and WriteValue have a list to measure and write.
    ''' </summary>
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
            Return StringResources.ReadString(12534)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6776))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' Fixed part plus the serialized size of the nested entries; the sum has to fit in a
            ' UShort.
            Return CUShort(EmbeddedData.ReadInt32(6780) + SerializationHelper.GetSerializedLength(Entries))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal objBF As BigEndianReader, ByVal lengthSent As UShort)
        ' The start position is kept so the octets taken by the bit-field byte can be subtracted
        ' from lengthSent.
        Dim bitLengthSent As Long = objBF.Position

        Dim value As Byte = objBF.ReadByte()
        Hopping = SerializationHelper.IsBitSet(value, EmbeddedData.ReadInt32(6784))
        ' Shift right, then mask; WriteValue masks and shifts left, so the read and write
        ' constants must stay paired for a round trip.
        ReservedBits = CByte((value >> EmbeddedData.ReadInt32(6788)) And EmbeddedData.ReadInt32(6792))

        ' For example, lengthSent 10 with one byte read leaves 9 octets for the entries;
        ' lengthSent must be at least the bytes already consumed.
        Dim remainingOctets As UShort = lengthSent - CUShort(objBF.Position - bitLengthSent)
        Entries = CollectionReader.ReadElements(objBF, remainingOctets)
    End Sub

    Protected Overrides Sub WriteValue(ByVal objOP As PacketWriter)
        '-- Bit Fields
        Dim value As Byte = CByte(EmbeddedData.ReadInt32(6796))
        SerializationHelper.SetBit(value, EmbeddedData.ReadInt32(6800), Hopping)
        value = value Or CByte((ReservedBits And EmbeddedData.ReadInt32(6804)) << EmbeddedData.ReadInt32(6808))
        '-- Send Buffer Data
        objOP.Write(value)
        ' Entries follow the bit-field byte, the same order ReadValue expects.
        Call objOP.Write(Entries)
    End Sub

    ''' <summary>
    ''' ReservedBits is not included in the XML output.
    ''' </summary>
    Protected Overrides Sub WriteXmlValue(ByVal XW As System.Xml.XmlWriter)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(18663), Hopping)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(11057), Entries)
    End Sub

End Class
