' Models a stop condition made of a one-byte trigger type, a 32-bit duration and trailing custom
' elements, read from and written to a big-endian stream and rendered as XML. Its layout and
' length logic mirror AiSpecStopTrigger: an embedded fixed count plus the custom elements' size,
' with bytes left after the fixed fields read as custom elements.
Option Explicit On
Option Strict On

Imports System.Xml

Friend NotInheritable Class RoSpecStopTrigger
    Inherits WideElement

    Protected Friend Const XmlElementName As String = "ROSpecStopTrigger"
    Protected Friend Const NumericTypeId As UShort = 182
    Public TriggerType As AccessMode
    Public DurationMilliseconds As UInteger

    Public CustomParameters As List(Of ProtocolElement)

    Public Sub New()
        Me.CustomParameters = New List(Of ProtocolElement)()
    End Sub

    Public Sub New(ByVal TriggerType As AccessMode, ByVal DurationMilliseconds As UInteger)
        Me.New()
        Me.TriggerType = TriggerType
        Me.DurationMilliseconds = DurationMilliseconds
    End Sub

    Protected Friend Sub New(ByVal rdr As BigEndianReader)
        ' Does not chain to New(), so CustomParameters stays Nothing unless deserialization
        ' assigns it.
        Deserialize(rdr)
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return StringResources.ReadString(12787)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6888))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6892) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(Me.CustomParameters))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal rdr As BigEndianReader, ByVal length As UShort)

        Dim StartPos As Long = rdr.Position
        TriggerType = CType(rdr.ReadByte(), AccessMode)
        DurationMilliseconds = rdr.ReadUInt32()
        ' Bytes consumed by the two fixed fields (5) are subtracted from the declared length; a
        ' length of 5 leaves rem_len 0 for the custom-element reader.
        Dim rem_len As UShort = CUShort(length - CUShort(rdr.Position - StartPos))
        CustomParameters = CollectionReader.ReadElements(rdr, CLng(rem_len))
    End Sub

    Protected Overrides Sub WriteValue(ByVal wtr As PacketWriter)
        ' TriggerType goes out as a single byte, matching the ReadByte in ReadValue.
        wtr.Write(CByte(Me.TriggerType))
        wtr.Write(Me.DurationMilliseconds)
        wtr.Write(Of ProtocolElement)(Me.CustomParameters)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal wtr As XmlWriter)
        SerializationHelper.WriteElement(wtr, StringResources.ReadString(18850), CType(Me.TriggerType, [Enum]))
        SerializationHelper.WriteElement(wtr, StringResources.ReadString(18893), CObj(Me.DurationMilliseconds))
        SerializationHelper.WriteElement(Of ProtocolElement)(wtr, StringResources.ReadString(11057), Me.CustomParameters)
    End Sub

End Class
