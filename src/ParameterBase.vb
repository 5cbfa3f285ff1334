''' <summary>
''' Supplies shared framing for parameter-style messages. Each of them writes Identifier and Flags
''' ahead of a subclass body, and reports its size as a base amount from EmbeddedData plus
''' BodyLength. Subclasses provide those values and the ParameterBody/ParameterXml hooks, which run
''' after the shared fields. ReadHeader lets a caller peek at id and flags without consuming the
''' stream.
''' </summary>
Friend MustInherit Class ParameterBase
    Inherits ProtocolMessage

#Region "Properties and Fields"

    Protected Friend Const TypeMask As UShort = 1023US

    ''' <summary>
    ''' Five bytes: the 4-byte UInteger Identifier plus the 1-byte Flags that WriteBody emits before
    ''' the parameter body.
    ''' </summary>
    Protected Friend Const HeaderSize As UShort = 5US

    Public MustOverride ReadOnly Property Identifier() As UInteger

    Public MustOverride ReadOnly Property Flags() As Byte

    Public MustOverride ReadOnly Property BodyLength() As UShort

    Public MustOverride ReadOnly Property Title() As String

    Public MustOverride ReadOnly Property Summary() As String

    Protected MustOverride Sub ReadParameterBody(ByVal msg As BigEndianReader, ByVal len As UInteger)

    Protected MustOverride Sub WriteParameterBody(ByVal msg As PacketWriter)

    Protected MustOverride Sub WriteParameterXml(ByVal w As Xml.XmlWriter)

#End Region

#Region "Constructors"

    Public Sub New(ByVal id As UInteger)
        MyBase.New(id)
    End Sub

    Protected Friend Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property ProtocolCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(5732))
        End Get
    End Property

    Public Overrides ReadOnly Property PayloadSize() As UInteger
        Get
            ' The Integer plus UShort sum goes through CUInt, which throws OverflowException if
            ' the sum is negative.
            Return CUInt(EmbeddedData.ReadInt32(5736) + BodyLength)
        End Get
    End Property

    Public Shared Sub ReadHeader(ByVal msg As BigEndianReader, ByRef id As UInteger, ByRef flags As Byte)

        ' Reads 15 bytes (2+4+4+4+1) and then rewinds to start_pos, so the reader is unchanged on
        ' return. Within those bytes, id starts at offset 10 and flags at offset 14.
        Dim start_pos As Long = msg.Position
        Dim type As UShort = msg.ReadUInt16()
        Dim length, len As UInteger
        length = msg.ReadUInt32()
        len = msg.ReadUInt32()
        id = msg.ReadUInt32()
        flags = msg.ReadByte()

        msg.Position = start_pos

    End Sub

    Public Overrides Function ToString() As String

        Return MyBase.ToString() & String.Format(StringResources.ReadString(11459), Identifier, Flags)

    End Function

    Protected Shared Function ReadErrorDetail(ByVal msg As BigEndianReader) As LlrpStatus
        Return New LlrpStatus(msg)
    End Function

#End Region

#Region "Subroutines"

    ''' <summary>
    ''' Identifier comes before Flags here, the same order in which ReadHeader takes them after the
    ''' length fields.
    ''' </summary>
    Protected Overrides Sub WriteBody(ByVal msg As PacketWriter)
        msg.Write(Identifier)
        msg.Write(Flags)
        WriteParameterBody(msg)
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal w As Xml.XmlWriter)
        w.WriteElementString(StringResources.ReadString(11552), Identifier.ToString())
        w.WriteElementString(StringResources.ReadString(11585), Flags.ToString())

        WriteParameterXml(w)

    End Sub

#End Region

End Class
