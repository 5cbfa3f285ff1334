' Models a stop condition made of a one-byte stop type, a 32-bit duration and trailing custom
' elements, with binary reading and writing in that field order plus an XML rendering. ReadValue
' hands whatever bytes remain of the declared length to the custom-element reader, while
' ValueLength adds a fixed count from embedded data to the custom elements' size.
Option Explicit On
Option Strict On

Imports System.Xml

Friend NotInheritable Class AiSpecStopTrigger
    Inherits WideElement

    Protected Friend Const XmlElementName As String = "AISpecStopTrigger"
    Protected Friend Const NumericTypeId As UShort = 184
    Public StopType As AiSpecStopTriggerType
    Public DurationMilliseconds As UInteger
    Public CustomParameters As List(Of ProtocolElement)

    Public Sub New()
        Me.CustomParameters = New List(Of ProtocolElement)()
    End Sub

    Public Sub New(ByVal StopType As AiSpecStopTriggerType, ByVal DurationMilliseconds As UInteger)
        Me.New()
        Me.StopType = StopType
        Me.DurationMilliseconds = DurationMilliseconds
    End Sub

    Protected Friend Sub New(ByVal rdr As BigEndianReader)
        ' Skips the default constructor, so CustomParameters is Nothing until deserialization
        ' assigns it.
        Deserialize(rdr)
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return StringResources.ReadString(12835)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6900))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength As UShort
        Get
            ' The custom elements' size is added to a fixed count read from embedded data; the
            ' total must fit in a UShort for the conversion to succeed.
            Return CUShort(EmbeddedData.ReadInt32(6904) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(CustomParameters))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal rdr As BigEndianReader, ByVal length As UShort)
        Dim StartPos As Long = rdr.Position 'point to the StartPos and check against the length to compute where the next parameter should begin.
        StopType = CType(rdr.ReadByte(), AiSpecStopTriggerType)
        DurationMilliseconds = rdr.ReadUInt32()

        ' The stop type and duration take 5 bytes, so a declared length of 9 leaves 4 bytes for
        ' custom elements.
        Dim rem_len As UShort = CUShort(length - CUShort(rdr.Position - StartPos))
        CustomParameters = CollectionReader.ReadElements(rdr, CLng(rem_len))
    End Sub

    Protected Overrides Sub WriteValue(ByVal wtr As PacketWriter)
        ' The enum is narrowed to one byte to match the ReadByte in ReadValue.
        wtr.Write(CByte(Me.StopType))
        wtr.Write(Me.DurationMilliseconds)
        wtr.Write(Of ProtocolElement)(Me.CustomParameters)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal wtr As XmlWriter)
        SerializationHelper.WriteElement(wtr, StringResources.ReadString(18955), CType(StopType, [Enum]))
        SerializationHelper.WriteElement(wtr, StringResources.ReadString(18998), CObj(DurationMilliseconds))
        SerializationHelper.WriteElement(Of ProtocolElement)(wtr, StringResources.ReadString(11057), CustomParameters)
    End Sub

End Class
