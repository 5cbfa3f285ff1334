''' <summary>
''' Carries one duty-cycle byte, written and read as a single byte in the binary body and as one XML
''' element.
''' </summary>
Friend NotInheritable Class RadioDutyCycle
	Inherits CommandMessage

#Region "Fields"
	Protected Friend Const ElementName As String = "MotoRadioDutyCycle"
	Protected Friend Const ElementId As UInteger = 502
	Public DutyCycle As Byte
#End Region

#Region "Constructors"
	Public Sub New()
		' The default duty cycle comes from EmbeddedData and is narrowed to a byte with CByte.
		Me.DutyCycle = CByte(EmbeddedData.ReadInt32(16760))
	End Sub

	Public Sub New(ByVal dutyCycleValue As Byte)
		Me.DutyCycle = dutyCycleValue
	End Sub

	Protected Friend Sub New(ByVal reader As BigEndianReader)
		Me.Deserialize(reader)
	End Sub
#End Region

#Region "Properties"
	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(33947)
		End Get
	End Property

	Public Overrides ReadOnly Property SubtypeId() As UInteger
		Get
			Return CUInt(EmbeddedData.ReadInt32(16752))
		End Get
	End Property

	Public Overrides ReadOnly Property ContentLength() As UShort
		Get
			' The body size is a fixed value from EmbeddedData, since the body is always the
			' single byte that EncodeBody writes.
			Return CUShort(EmbeddedData.ReadInt32(16756))
		End Get
	End Property
#End Region

#Region "Methods"
	Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
		' Reads one byte whatever length says, mirroring EncodeBody.
		Me.DutyCycle = reader.ReadByte()
	End Sub

	Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
		writer.Write(Me.DutyCycle)
	End Sub

	Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As Xml.XmlWriter)
		' CObj passes the byte to WriteElement as an Object.
		SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(36120), CObj(Me.DutyCycle))
	End Sub
#End Region

End Class
