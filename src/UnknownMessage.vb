''' <summary>Describes an unknown message type received from an LLRP reader.</summary>
Friend NotInheritable Class UnknownMessage
    Inherits ProtocolMessage

#Region "Properties and Fields"

    Protected Friend Const MessageName As String = "UNKNOWN"
    Protected ReadOnly TypeValue As UShort

    ''' <summary>Contains the original, uninterpreted contents of the unknown message received.</summary>
    ''' <value>A byte array.</value>
    ''' <returns>A byte array containing the original, uninterpreted message contents.</returns>
    Public Payload() As Byte

#End Region

#Region "Constructors"

    Protected Friend Sub New(ByVal msg As BigEndianReader)
        ' Payload is sized before ReadFrom so that it is never Nothing. ReadBody replaces it
        ' with the bytes actually read.
        ReDim Payload(EmbeddedData.ReadInt32(5744) - 1)
        ' The type is peeked from the header first, so ReadHeader accepts it and the message is
        ' written back with the type it came with.
        Dim version, command As Byte
        Dim messageLength, messageId As UInteger
        ReadHeaderFields(msg, version, command, TypeValue, messageLength, messageId)
        ReadFrom(msg)
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(1147)
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolCode() As UShort
        Get
            Return TypeValue
        End Get
    End Property

#End Region

#Region "Subroutines"

    Public Overrides ReadOnly Property PayloadSize() As UInteger
        Get
            ' The size follows the stored bytes, so writing back gives the same length that
            ' was read.
            Return SerializationHelper.GetSerializedLength(Payload)
        End Get
    End Property

    Protected Overrides Sub ReadBody(ByVal msg As BigEndianReader, ByVal len As UInteger)

        ' Keeps exactly len bytes of the body uninterpreted. This lets an unrecognised message
        ' be written back and shown as XML unchanged.
        Payload = msg.ReadBytes(len)

    End Sub

    Protected Overrides Sub WriteBody(ByVal msg As PacketWriter)
        msg.Write(Payload)
    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal w As Xml.XmlWriter)
        ' The raw bytes are written as one element, because their structure is not known.
        SerializationHelper.WriteElement(w, StringResources.ReadString(11614), Payload)
    End Sub

#End Region

End Class
