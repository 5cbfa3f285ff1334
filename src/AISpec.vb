' Models a parameter made of a list of 16-bit antenna IDs followed by nested custom elements, and
' converts it to and from a big-endian stream and to XML. ValueLength, WriteValue and ReadValue
' all treat the value as the antenna list immediately followed by the custom elements, so the
' three must stay in step.
Option Explicit On
Option Strict On

Imports System.Xml

Friend NotInheritable Class AiSpec
    Inherits WideElement

    Protected Friend Const XmlElementName As String = "AISpec"
    Protected Friend Const NumericTypeId As UShort = 183
    Public AntennaIds As List(Of UShort)
    Public CustomParameters As List(Of ProtocolElement)

    Public Sub New()
        Me.AntennaIds = New List(Of UShort)()
        Me.CustomParameters = New List(Of ProtocolElement)()
    End Sub

    Public Sub New(ByVal AntennaIds As List(Of UShort))
        ' Chains to the default constructor so both lists exist before the caller's IDs are copied
        ' in; the passed list itself is not kept.
        Me.New()
        Me.AntennaIds.AddRange(AntennaIds)
    End Sub

    Protected Friend Sub New(ByVal rdr As BigEndianReader)
        ' Does not chain to New(), so both lists stay Nothing unless deserialization assigns them.
        Deserialize(rdr)
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return StringResources.ReadString(12822)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6896))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength As UShort
        Get
            Return CUShort(SerializationHelper.GetSerializedLength(AntennaIds) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(CustomParameters))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal rdr As BigEndianReader, ByVal length As UShort)
        Dim StartPos As Long = rdr.Position 'point to the StartPos and check against the length to compute where the next parameter should begin.
        AntennaIds = rdr.ReadUInt16List()

        ' Whatever the antenna list left unused of the declared length belongs to the custom
        ' elements: with length 12 and the list consuming 8 bytes, rem_len is 4.
        Dim rem_len As UShort = CUShort(length - CUShort(rdr.Position - StartPos))
        CustomParameters = CollectionReader.ReadElements(rdr, CLng(rem_len))
    End Sub

    Protected Overrides Sub WriteValue(ByVal wtr As PacketWriter)
        wtr.Write(Me.AntennaIds)
        wtr.Write(Of ProtocolElement)(Me.CustomParameters)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal wtr As XmlWriter)
        SerializationHelper.WriteElement(wtr, StringResources.ReadString(18934), Me.AntennaIds, Nothing)
        SerializationHelper.WriteElement(Of ProtocolElement)(wtr, StringResources.ReadString(11057), Me.CustomParameters)
    End Sub

End Class
