' Carries a raw payload preceded by two big-endian 32-bit fields, which are exposed through the
' base class's VendorId and SubtypeId properties. On read, ReadValue takes the two fields and
' works out how many declared bytes remain, then DecodeBody takes exactly that many as the
' payload. EncodeBody writes only the payload bytes.
Imports System.Xml

''' <summary> A generic way of reading / writing raw payload data. </summary>
Friend NotInheritable Class FramePayload
    Inherits VendorParameter

    Protected Const DefaultName As String = "Unknown"
    Protected Const DefaultVersion As String = "Unknown"
    Protected Const DefaultLabel As String = "Unknown"
    Public Sequence As UInteger
    Public Timestamp As UInteger
    Public Payload() As Byte

    Public Sub New()
        ReDim Payload(EmbeddedData.ReadInt32(8492) - 1)
    End Sub 'New

    Protected Friend Sub New(ByVal cbArray As BigEndianReader)
        Deserialize(cbArray)
    End Sub 'New

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Unknown"
        End Get
    End Property 'Name

    Public Overrides ReadOnly Property VendorId() As UInteger
        Get
            Return Sequence
        End Get
    End Property 'VendorId

    Public Overrides ReadOnly Property SubtypeId() As UInteger
        Get
            Return Timestamp
        End Get
    End Property 'SubtypeId

    Public Overrides ReadOnly Property ContentLength() As UShort
        Get
            Return SerializationHelper.GetSerializedLength(Payload)
        End Get
    End Property 'ContentLength

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Return "Unknown"
        End Get
    End Property 'DisplayName

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Unknown"
        End Get
    End Property 'Description

    Protected Overrides Sub ReadValue(ByVal cbArray As BigEndianReader, _
     ByVal BytesRead As UShort)
        Dim bytesLeft As UShort
        ' The start position is saved so the eight bytes taken by the two fields are subtracted
        ' from the declared length.
        Dim ptrBefore As Long = cbArray.Position

        Sequence = cbArray.ReadUInt32()
        Timestamp = cbArray.ReadUInt32()
        ' For example, a BytesRead of 20 leaves 20 - 8 = 12 payload bytes. A BytesRead below 8
        ' goes negative and throws OverflowException under default overflow checking.
        bytesLeft = CUShort(BytesRead - CUShort(cbArray.Position - ptrBefore))
        DecodeBody(cbArray, bytesLeft)
    End Sub 'ReadValue

    Protected Overrides Sub DecodeBody(ByVal cbArray As BigEndianReader, _
     ByVal UserDataLen As UShort)
        ' Payload is replaced by a fresh array of UserDataLen bytes, so its size always follows
        ' the last read.
        Payload = cbArray.ReadBytes(UserDataLen)
    End Sub 'DecodeBody

    Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
        writer.Write(Payload)
    End Sub 'EncodeBody

    Protected Overrides Sub WriteXmlBody(ByVal wrtr As XmlWriter)
        SerializationHelper.WriteElement(wrtr, StringResources.ReadString(11638), Payload)
    End Sub 'WriteXmlBody

End Class 'FramePayload
