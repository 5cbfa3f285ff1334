''' <summary>
''' Carries a single unsigned 64-bit value, written and read as eight bytes in the binary body and
''' as one XML element.
''' </summary>
Friend NotInheritable Class FilterTimeOfDay
	Inherits CommandMessage

#Region "Fields"
	Protected Friend Const ElementName As String = "MotoFilterTimeOfDay"
	Protected Friend Const ElementId As UInteger = 251
	Public Time As ULong
#End Region

#Region "Constructors"
	Public Sub New()
	End Sub

	Protected Friend Sub New(ByVal reader As BigEndianReader)
		Me.Deserialize(reader)
	End Sub
#End Region

#Region "Properties"
	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(34114)
		End Get
	End Property

	Public Overrides ReadOnly Property SubtypeId() As UInteger
		Get
			Return CUInt(EmbeddedData.ReadInt32(16784))
		End Get
	End Property

	Public Overrides ReadOnly Property ContentLength() As UShort
		Get
			' The size is read from EmbeddedData as a fixed value, because EncodeBody writes
			' exactly one ULong every time.
			Return CUShort(EmbeddedData.ReadInt32(16788))
		End Get
	End Property
#End Region

#Region "Methods"
	Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
		' Reads exactly eight bytes whatever length says, mirroring the single Write in
		' EncodeBody.
		Me.Time = reader.ReadUInt64()
	End Sub

	Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
		writer.Write(Me.Time)
	End Sub

	Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As Xml.XmlWriter)
		' Uses the same element-name resource as UtcTimestamp, with the value passed as an Object
		' through CObj.
		SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(17477), CObj(Me.Time))
	End Sub
#End Region

End Class
