''' <summary>
''' Carries a single unsigned 64-bit value, written and read as eight bytes in the binary body and
''' as one XML element.
''' </summary>
Friend NotInheritable Class UtcTimestamp
	Inherits CommandMessage

#Region "Fields"
	Protected Friend Const ElementName As String = "MotoUTCTimestamp"
	Protected Friend Const ElementId As UInteger = 250
	Public EpochSeconds As ULong
#End Region

#Region "Constructors"
	Public Sub New()
	End Sub

	''' <summary>
	''' Sets the value directly; the parameterless constructor leaves it at zero.
	''' </summary>
	Public Sub New(ByVal epochSecondsValue As ULong)
		Me.EpochSeconds = epochSecondsValue
	End Sub

	Protected Friend Sub New(ByVal reader As BigEndianReader)
		Me.Deserialize(reader)
	End Sub
#End Region

#Region "Properties"
	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(34194)
		End Get
	End Property

	Public Overrides ReadOnly Property SubtypeId() As UInteger
		Get
			Return CUInt(EmbeddedData.ReadInt32(16800))
		End Get
	End Property

	Public Overrides ReadOnly Property ContentLength() As UShort
		Get
			' The body size is a fixed value from EmbeddedData, since EncodeBody always writes one
			' eight-byte value.
			Return CUShort(EmbeddedData.ReadInt32(16804))
		End Get
	End Property
#End Region

#Region "Methods"
	Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
		' Reads eight bytes through BigEndianReader whatever length says.
		Me.EpochSeconds = reader.ReadUInt64()
	End Sub

	Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
		writer.Write(Me.EpochSeconds)
	End Sub

	Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As Xml.XmlWriter)
		' Shares its XML element-name resource with FilterTimeOfDay.
		SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(17477), CObj(Me.EpochSeconds))
	End Sub
#End Region

End Class
