' Represents a request for reader configuration: four fixed fields followed by a variable list of
' ProtocolElement parameters. ReadBody and WriteBody handle the fields in the same order:
' AntennaId, RequestedData as a single byte, GpiPortNum, GpoPortNum, then the list. WriteXmlBody
' emits them in that same order. PayloadSize adds a stored fixed size to the measured size of
' Parameters, so adding elements to the list changes the size reported for the message.
Imports System.Xml

Friend NotInheritable Class GetReaderConfigMessage
    Inherits ProtocolMessage

    Protected Friend Const MessageName As String = "GET_READER_CONFIG"
    Protected Friend Const TypeCode As UInt16 = 2

#Region "Parameters"
    '  Fields
    Public AntennaId As UInt16
    Public RequestedData As ReaderSetting
    Public GpiPortNum As UInt16
    Public GpoPortNum As UInt16
    Public Parameters As List(Of ProtocolElement)

    '  Constructors
    Public Sub New(ByVal messageId As UInt32)
        MyBase.New(messageId)
        Parameters = New List(Of ProtocolElement)
    End Sub

    Public Sub New(ByVal messageId As UInt32, ByVal antenna As UInt16, ByVal setting As ReaderSetting, ByVal gpiPort As UInt16, ByVal gpoPort As UInt16)
        MyBase.New(messageId)
        AntennaId = antenna
        RequestedData = setting
        GpiPortNum = gpiPort
        GpoPortNum = gpoPort
        Parameters = New List(Of ProtocolElement)
    End Sub

    '  Parse constructor
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        MyBase.New()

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
            Return CUShort(EmbeddedData.ReadInt32(5588))
        End Get
    End Property

    Public Overrides ReadOnly Property PayloadSize() As UInt32
        Get
            Return CUInt(EmbeddedData.ReadInt32(5592) _
                    + SerializationHelper.GetSerializedLength(Of ProtocolElement)(Parameters))
        End Get
    End Property

    '  Implementation
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal bodyLength As UInt32)
        ' The start position is recorded so the bytes used by the fixed fields can be subtracted
        ' from bodyLength.
        Dim start As Long = reader.Position
        AntennaId = reader.ReadUInt16()
        RequestedData = CType(reader.ReadByte(), ReaderSetting)
        GpiPortNum = reader.ReadUInt16()
        GpoPortNum = reader.ReadUInt16()

        ' Whatever follows the fixed fields is read as parameters. For example, with a bodyLength
        ' of 20, the 2+1+2+2 = 7 bytes just read leave 13 bytes for ReadElements.
        Dim remaining As UInt32 = bodyLength - CUInt(reader.Position - start)
        Parameters = CollectionReader.ReadElements(reader, CLng(remaining))
    End Sub

    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
        writer.Write(AntennaId)
        ' RequestedData goes on the wire as one byte, matching the ReadByte in ReadBody.
        writer.Write(CByte(RequestedData))
        writer.Write(GpiPortNum)
        writer.Write(GpoPortNum)

        writer.Write(Of ProtocolElement)(Parameters)
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal xmlOut As XmlWriter)
        SerializationHelper.WriteElement(xmlOut, "AntennaID", CObj(AntennaId))
        SerializationHelper.WriteElement(xmlOut, "RequestedData", CType(RequestedData, [Enum]))
        SerializationHelper.WriteElement(xmlOut, "GPIPortNum", CObj(GpiPortNum))
        SerializationHelper.WriteElement(xmlOut, "GPOPortNum", CObj(GpoPortNum))

        SerializationHelper.WriteElement(Of ProtocolElement)(xmlOut, StringResources.ReadString(11057), Parameters)
    End Sub

End Class
