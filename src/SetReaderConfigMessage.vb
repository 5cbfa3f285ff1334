' Represents a configuration change request whose body is one packed flag byte followed by a list
' of ProtocolElement parameters. ReadBody unpacks that byte into two fields:
' ResetToFactoryDefaults from a single bit, and ConfigFlags from a shifted and masked range.
' WriteBody packs the two back the same way before writing the list. The bit position, shift, mask
' and starting byte all come from EmbeddedData rather than from the fields.
Imports System.Xml

Friend NotInheritable Class SetReaderConfigMessage
    Inherits ProtocolMessage

    Protected Friend Const MessageName As String = "SET_READER_CONFIG"
    Protected Friend Const TypeCode As UInt16 = 3

#Region "Parameters"
    '  Fields
    Public ResetToFactoryDefaults As Boolean
    Public ConfigFlags As Byte
    Public Parameters As List(Of ProtocolElement)

    '  Constructors
    Public Sub New(ByVal messageId As UInt32)
        MyBase.New(messageId)
        ' Each constructor gives ConfigFlags its starting value from EmbeddedData before anything
        ' else sets it.
        ConfigFlags = CByte(EmbeddedData.ReadInt32(5636))
        Parameters = New List(Of ProtocolElement)
    End Sub

    Public Sub New(ByVal messageId As UInt32, ByVal resetToDefaults As Boolean)
        MyBase.New(messageId)
        ConfigFlags = CByte(EmbeddedData.ReadInt32(5640))
        ResetToFactoryDefaults = resetToDefaults
        Parameters = New List(Of ProtocolElement)
    End Sub

    '  Parse constructor
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        MyBase.New()
        ' ConfigFlags gets its initial value here, and ReadBody assigns it again from the flag
        ' byte it reads.
        ConfigFlags = CByte(EmbeddedData.ReadInt32(5644))

        ReadFrom(reader)
    End Sub

#End Region

    '  Public properties
    Public Overrides ReadOnly Property Name() As String
        Get
            Return MessageName
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(5600))
        End Get
    End Property

    Public Overrides ReadOnly Property PayloadSize() As UInt32
        Get
            Return CUInt(EmbeddedData.ReadInt32(5604) _
                    + SerializationHelper.GetSerializedLength(Of ProtocolElement)(Parameters))
        End Get
    End Property

    '  Implementation
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal bodyLength As UInt32)
        Dim currByte As Byte
        Dim start As Long = reader.Position
        ' The flag byte is read once, and both fields are taken from it.
        currByte = reader.ReadByte()
        ResetToFactoryDefaults = SerializationHelper.IsBitSet(currByte, EmbeddedData.ReadInt32(5608))
        ConfigFlags = CByte((currByte >> EmbeddedData.ReadInt32(5612)) And EmbeddedData.ReadInt32(5616))

        Dim remaining As UInt32 = bodyLength - CUInt(reader.Position - start)
        Parameters = CollectionReader.ReadElements(reader, CLng(remaining))
    End Sub

    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
        ' Starts from a stored base byte and sets or clears the reset bit. It then ORs in
        ' ConfigFlags, masked and shifted, so any bits outside the mask are dropped.
        Dim outByte As Byte = CByte(EmbeddedData.ReadInt32(5620))
        SerializationHelper.SetBit(outByte, EmbeddedData.ReadInt32(5624), ResetToFactoryDefaults)
        outByte = outByte Or CByte((ConfigFlags And EmbeddedData.ReadInt32(5628)) << EmbeddedData.ReadInt32(5632))
        writer.Write(outByte)

        writer.Write(Of ProtocolElement)(Parameters)
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal xmlOut As XmlWriter)
        SerializationHelper.WriteElement(xmlOut, "ResetToFactoryDefault", ResetToFactoryDefaults)
        ' ConfigFlags is written under the PersistOnPowerLoss element name.
        SerializationHelper.WriteElement(xmlOut, "PersistOnPowerLoss", CObj(ConfigFlags))

        SerializationHelper.WriteElement(Of ProtocolElement)(xmlOut, StringResources.ReadString(11057), Parameters)
    End Sub

End Class
