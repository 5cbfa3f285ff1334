' Models a trigger tied to a GPI port: a 16-bit port number, one packed byte carrying an
' event-active bit and a flags field, and a 32-bit timeout. ReadValue and WriteValue unpack and
' pack that byte with bit positions, shifts and masks read from embedded data, so those values
' must agree between the two methods for a value to round-trip.
Option Explicit On
Option Strict On

Imports System.Xml

#Region "GPITriggerValue"
Friend NotInheritable Class GpiTriggerValue
    Inherits WideElement

    Protected Friend Const XmlElementName As String = "GPITriggerValue"
    Protected Friend Const NumericTypeId As UShort = 181
    Public GpiPortNumber As UShort
    Public GpiEventActive As Boolean
    ''' <summary>
    ''' Stored in the packed byte beside the event bit; neither constructor sets it, so it is zero
    ''' unless read from a stream.
    ''' </summary>
    Public GpiFlags As Byte
    Public TimeoutMilliseconds As UInteger

    Public Sub New()

    End Sub

    Public Sub New(ByVal GpiPortNumber As UShort, ByVal GpiEventActive As Boolean, ByVal TimeoutMilliseconds As UInteger)
        Me.New()
        Me.GpiPortNumber = GpiPortNumber
        Me.GpiEventActive = GpiEventActive
        Me.TimeoutMilliseconds = TimeoutMilliseconds
    End Sub

    Protected Friend Sub New(ByVal rdr As BigEndianReader)
        Deserialize(rdr)
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return StringResources.ReadString(12756)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6852))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6856))
        End Get
    End Property

    ''' <summary>
    ''' Ignores length, since the layout is fixed at seven bytes: two for the port, one packed byte
    ''' and four for the timeout.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal rdr As BigEndianReader, ByVal length As UShort)
        GpiPortNumber = rdr.ReadUInt16()
        Dim V As Byte = rdr.ReadByte()
        GpiEventActive = SerializationHelper.IsBitSet(V, EmbeddedData.ReadInt32(6860))
        ' Shifts the packed byte right and masks it to isolate the flags; WriteValue reverses this
        ' by masking first, then shifting left.
        GpiFlags = CByte((V >> EmbeddedData.ReadInt32(6864)) And EmbeddedData.ReadInt32(6868))
        TimeoutMilliseconds = rdr.ReadUInt32()

    End Sub

    Protected Overrides Sub WriteValue(ByVal wtr As PacketWriter)
        wtr.Write(Me.GpiPortNumber)
        ' Starts from a base value in embedded data before the event bit and flags are merged in,
        ' so any bits outside both come from that base.
        Dim V As Byte = CByte(EmbeddedData.ReadInt32(6872))
        SerializationHelper.SetBit(V, EmbeddedData.ReadInt32(6876), Me.GpiEventActive)
        V = V Or CByte((Me.GpiFlags And EmbeddedData.ReadInt32(6880)) << EmbeddedData.ReadInt32(6884))
        wtr.Write(V)
        wtr.Write(Me.TimeoutMilliseconds)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal wtr As XmlWriter)
        SerializationHelper.WriteElement(wtr, StringResources.ReadString(11249), CObj(Me.GpiPortNumber))
        SerializationHelper.WriteElement(wtr, StringResources.ReadString(14127), Me.GpiEventActive)
        SerializationHelper.WriteElement(wtr, StringResources.ReadString(18835), CObj(Me.TimeoutMilliseconds))
    End Sub

End Class
#End Region
