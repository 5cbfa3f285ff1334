''' <summary>
''' Holds an action byte and a list of nested protocol elements, and moves them between a binary
''' body and XML. EncodeBody and DecodeBody use the same order, the byte first and the list second,
''' and ContentLength has to match what EncodeBody writes.
''' </summary>
Friend NotInheritable Class FilterRule
	Inherits CommandMessage

#Region "Fields"
	Protected Friend Const ElementName As String = "MotoFilterRule"
	Protected Friend Const ElementId As UInteger = 254
	Public Action As BuzzerMode
	''' <summary>
	''' Empty after the parameterless constructor; DecodeBody replaces it with a freshly parsed
	''' list.
	''' </summary>
	Public Conditions As System.Collections.Generic.List(Of ProtocolElement)
#End Region

#Region "Constructors"
	Public Sub New()
		Me.Conditions = New System.Collections.Generic.List(Of ProtocolElement)
	End Sub

	Protected Friend Sub New(ByVal reader As BigEndianReader)
		Me.Deserialize(reader)
	End Sub
#End Region

#Region "Properties"
	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(34085)
		End Get
	End Property

	Public Overrides ReadOnly Property SubtypeId() As UInteger
		Get
			Return CUInt(EmbeddedData.ReadInt32(16776))
		End Get
	End Property

	Public Overrides ReadOnly Property ContentLength() As UShort
		Get
			' A fixed part read from EmbeddedData plus the list's serialized length, so adding a
			' condition grows the declared length.
			Return CUShort(EmbeddedData.ReadInt32(16780) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(Me.Conditions))
		End Get
	End Property
#End Region

#Region "Methods"
	Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
		Dim start As Long = reader.Position
		Me.Action = CType(reader.ReadByte(), BuzzerMode)
		' These are the bytes left for the conditions: with a length of 10, the action byte is
		' consumed and 9 bytes go to ParseElements.
		Dim remaining As UShort = length - CType(reader.Position - start, UShort)
		Me.Conditions = ProtocolElement.ParseElements(reader, remaining)
	End Sub

	Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
		writer.Write(CType(Me.Action, Byte))
		writer.Write(Of ProtocolElement)(Me.Conditions)
	End Sub

	Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As Xml.XmlWriter)
		SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(36236), CType(Me.Action, System.Enum))
		SerializationHelper.WriteElement(Of ProtocolElement)(xmlWriter, StringResources.ReadString(11057), Me.Conditions)
	End Sub
#End Region

End Class
