''' <summary>
''' Holds a record made of a 32-bit version, a one-byte flag field and a raw byte payload, read with
''' a big-endian reader. ReadBody takes the version and flags, then passes the remaining byte count
''' to ReadParameterBody, which replaces Payload as a whole. Writing emits only Payload, and the XML
''' form writes Payload as one element.
''' </summary>
Friend NotInheritable Class DataBlock
    Inherits ParameterBase

    Protected Const UnknownUpper As String = "UNKNOWN"
    Protected Const BaseOffset As UShort = 0
    Protected Const UnknownTitle As String = "Unknown"
    Protected Const UnknownLower As String = "Unknown"

#Region "Class Data"

    Public RecordVersion As UInteger
    Public RecordFlags As Byte
    Public Payload() As Byte

#End Region

    Public Sub New(ByVal length As UInteger)
        MyBase.New(length)
        ' Payload starts with a length taken from embedded data, so a new record has a
        ' preallocated buffer until it is assigned.
        ReDim Payload(EmbeddedData.ReadInt32(5752) - 1)
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        MyBase.New()
        ' Payload is allocated before ReadFrom is called.
        ReDim Payload(EmbeddedData.ReadInt32(5756) - 1)
        ReadFrom(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(1147)
        End Get
    End Property

    Public Overrides ReadOnly Property Identifier() As UInteger
        Get
            Return Me.RecordVersion
        End Get
    End Property

    Public Overrides ReadOnly Property Flags() As Byte
        Get
            Return Me.RecordFlags
        End Get
    End Property

    Public Overrides ReadOnly Property BodyLength() As UShort
        Get
            ' Adds the payload's serialized length to a fixed amount from embedded data. CUShort
            ' throws an OverflowException if the sum exceeds 65535.
            Return CUShort(EmbeddedData.ReadInt32(5748) + Checksum)
        End Get
    End Property

    Public Overrides ReadOnly Property Title() As String
        Get
            Return StringResources.ReadString(11623)
        End Get
    End Property

    Public Overrides ReadOnly Property Summary() As String
        Get
            Return StringResources.ReadString(11623)
        End Get
    End Property

    Public ReadOnly Property Checksum() As UShort
        Get
            Return SerializationHelper.GetSerializedLength(Payload)
        End Get
    End Property

    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal totalSize As UInteger)
        Dim remaining As UInteger
        ' The start position lets the code subtract the header bytes actually consumed from
        ' totalSize.
        Dim start As Long = reader.Position

        RecordVersion = reader.ReadUInt32()
        RecordFlags = reader.ReadByte()

        ' The version and flags consume 5 bytes, so a totalSize of 20 leaves 15 bytes for Payload.
        ' A totalSize under 5 makes this unsigned subtraction overflow.
        remaining = totalSize - CUShort(reader.Position - start)

        ReadParameterBody(reader, remaining)

    End Sub

    Protected Overrides Sub ReadParameterBody(ByVal reader As BigEndianReader, ByVal bodySize As UInteger)
        Payload = reader.ReadBytes(bodySize)

    End Sub

    Protected Overrides Sub WriteParameterBody(ByVal writer As PacketWriter)
        writer.Write(Payload)
    End Sub

    Protected Overrides Sub WriteParameterXml(ByVal xmlWriter As System.Xml.XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(11638), Payload)
    End Sub

End Class
