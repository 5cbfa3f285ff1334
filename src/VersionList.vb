''' <summary>
''' Carries only a list of nested protocol elements and no fixed fields, so the whole binary body is
''' that list and ContentLength is just the list's serialized length.
''' </summary>
Friend NotInheritable Class VersionList
	Inherits CommandMessage

#Region "Fields"
	Protected Friend Const ElementName As String = "MotoVersionList"
	Protected Friend Const ElementId As UInteger = 504
	''' <summary>
	''' Empty after the parameterless constructor; DecodeBody replaces it with a freshly parsed
	''' list.
	''' </summary>
	Public Versions As System.Collections.Generic.List(Of ProtocolElement)
#End Region

#Region "Constructors"
	Public Sub New()
		Me.Versions = New System.Collections.Generic.List(Of ProtocolElement)
	End Sub

	Protected Friend Sub New(ByVal reader As BigEndianReader)
		Me.Deserialize(reader)
	End Sub
#End Region

#Region "Properties"
	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(34054)
		End Get
	End Property

	Public Overrides ReadOnly Property SubtypeId() As UInteger
		Get
			Return CUInt(EmbeddedData.ReadInt32(16772))
		End Get
	End Property

	Public Overrides ReadOnly Property ContentLength() As UShort
		Get
			Return SerializationHelper.GetSerializedLength(Of ProtocolElement)(Me.Versions)
		End Get
	End Property
#End Region

#Region "Methods"
	Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
		' Nothing comes before the list, so all of length is available to it: a 20-byte body gives
		' ParseElements all 20 bytes.
		Dim remaining As UShort = length
		Me.Versions = ProtocolElement.ParseElements(reader, remaining)
	End Sub

	Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
		writer.Write(Of ProtocolElement)(Me.Versions)
	End Sub

	Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As Xml.XmlWriter)
		SerializationHelper.WriteElement(Of ProtocolElement)(xmlWriter, StringResources.ReadString(11057), Me.Versions)
	End Sub
#End Region

End Class
