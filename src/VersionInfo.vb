''' <summary>
''' Carries two strings in a fixed order, release first and build second, both in the binary body
''' and as two XML elements. ContentLength adds up each string's serialized size, so it changes
''' whenever either string changes.
''' </summary>
Friend NotInheritable Class VersionInfo
	Inherits CommandMessage

#Region "Fields"
	Protected Friend Const ElementName As String = "MotoVersion"
	Protected Friend Const ElementId As UInteger = 256
	''' <summary>
	''' Both strings stay Nothing after the parameterless constructor until they are set or decoded.
	''' </summary>
	Public ReleaseVersion As String
	Public BuildVersion As String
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
			Return StringResources.ReadString(34031)
		End Get
	End Property

	Public Overrides ReadOnly Property SubtypeId() As UInteger
		Get
			Return CUInt(EmbeddedData.ReadInt32(16768))
		End Get
	End Property

	Public Overrides ReadOnly Property ContentLength() As UShort
		Get
			' The sum is converted to UShort, so the two strings together must fit in that range.
			Return CType(SerializationHelper.GetSerializedLength(Me.ReleaseVersion) + SerializationHelper.GetSerializedLength(Me.BuildVersion), UShort)
		End Get
	End Property
#End Region

#Region "Methods"
	Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
		' The order must match EncodeBody; length is not used, because each ReadString decides how
		' much it consumes.
		Me.ReleaseVersion = reader.ReadString()
		Me.BuildVersion = reader.ReadString()
	End Sub

	Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
		writer.Write(Me.ReleaseVersion)
		writer.Write(Me.BuildVersion)
	End Sub

	Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As Xml.XmlWriter)
		SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(36188), Me.ReleaseVersion)
		SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(36209), Me.BuildVersion)
	End Sub
#End Region

End Class
