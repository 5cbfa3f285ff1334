' Defines three messages on top of ProtocolMessage: a version request, its response, and a
' capabilities query. Each one supplies Name, ProtocolCode and PayloadSize, and implements the
' body hooks that the base ReadFrom, WriteTo and WriteXml call after the header. Each reader
' constructor calls no base constructor explicitly, so the parameterless base constructor sets the
' header defaults first, and ReadFrom then overwrites them.
Imports System.Xml

Friend NotInheritable Class GetSupportedVersionRequest
	Inherits ProtocolMessage

#Region " Class Data "
	Protected Friend Const CommandName As String = "GET_SUPPORTED_VERSION"
	Protected Friend Const CommandId As UShort = 46
#End Region

#Region " Constructors "
	Public Sub New(ByVal messageID As UInteger)
		MyBase.New(messageID)
		' Runs after the base constructor has set the default command code, so this request's
		' embedded value replaces it.
		CommandCode = CByte(EmbeddedData.ReadInt32(5420))
	End Sub

	Protected Friend Sub New(ByVal reader As BigEndianReader)
		ReadFrom(reader)
	End Sub
#End Region

#Region " Public Properties "
	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(10843)
		End Get
	End Property

	Public Overrides ReadOnly Property ProtocolCode() As UShort
		Get
			Return CUShort(EmbeddedData.ReadInt32(5412))
		End Get
	End Property

	Public Overrides ReadOnly Property PayloadSize() As UInteger
		Get
			' The request writes no body fields, so its payload size is a fixed embedded amount.
			Return CUInt(EmbeddedData.ReadInt32(5416))
		End Get
	End Property
#End Region

	''' <summary>
	''' With no body fields, all three body hooks do nothing and the size argument is ignored.
	''' </summary>
	Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal size As UInteger)

	End Sub
	Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)

	End Sub
	Protected Overrides Sub WriteXmlBody(ByVal xml As XmlWriter)

	End Sub

End Class

Friend NotInheritable Class GetSupportedVersionResponse
	Inherits ProtocolMessage

#Region " Class Data "
	Protected Friend Const CommandName As String = "GET_SUPPORTED_VERSION_RESPONSE"
	Protected Friend Const CommandId As UShort = 56
#End Region

#Region " Public Fields "
	Public MajorVersion As UShort
	Public MinorVersion As UShort
	Public Versions As LlrpStatus
#End Region

#Region " Constructors "
	Public Sub New(ByVal messageID As UInteger)
		MyBase.New(messageID)
	End Sub

	Protected Friend Sub New(ByVal reader As BigEndianReader)
		ReadFrom(reader)
	End Sub
#End Region

#Region " Public Properties "
	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(10886)
		End Get
	End Property

	Public Overrides ReadOnly Property ProtocolCode() As UShort
		Get
			Return CUShort(EmbeddedData.ReadInt32(5424))
		End Get
	End Property

	Public Overrides ReadOnly Property PayloadSize() As UInteger
		Get
			' Adds the serialized length of the Versions element to a fixed part, so the result
			' follows the element's current content.
			Return CUInt(EmbeddedData.ReadInt32(5428) + SerializationHelper.GetSerializedLength(CType(Versions, ProtocolElement)))
		End Get
	End Property
#End Region

	''' <summary>
	''' Reads the fields in the same order WriteBody writes them; reordering only one side would
	''' misalign every field after the first change.
	''' </summary>
	Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal size As UInteger)
		Me.MajorVersion = reader.ReadUInt16()
		Me.MinorVersion = reader.ReadUInt16()
		Me.Versions = New LlrpStatus(reader)
	End Sub
	Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
		writer.Write(Me.MajorVersion)
		writer.Write(Me.MinorVersion)
		writer.Write(CType(Me.Versions, ProtocolElement))
	End Sub
	Protected Overrides Sub WriteXmlBody(ByVal xml As XmlWriter)
		SerializationHelper.WriteElement(xml, StringResources.ReadString(10947), CObj(Me.MajorVersion))
		SerializationHelper.WriteElement(xml, StringResources.ReadString(10976), CObj(Me.MinorVersion))
		SerializationHelper.WriteElement(Of LlrpStatus)(xml, StringResources.ReadString(11009), Me.Versions)
	End Sub

End Class

Friend NotInheritable Class GetReaderCapabilities
	Inherits ProtocolMessage

#Region " Class Data "
	Protected Friend Const CommandName As String = "GET_READER_CAPABILITIES"
	Protected Friend Const CommandId As UShort = 1
#End Region

#Region " Public Fields "
	Public Category As TagOperation
	Public Capabilities As List(Of ProtocolElement)
#End Region

#Region " Constructors "
	''' <summary>
	''' Both public constructors create an empty Capabilities list, so PayloadSize and WriteBody
	''' always have a list to measure and write; this one leaves Category at the enum's zero value.
	''' </summary>
	Public Sub New(ByVal messageID As UInteger)
		MyBase.New(messageID)
		Capabilities = New List(Of ProtocolElement)()
	End Sub

	Public Sub New(ByVal messageID As UInteger, ByVal category As TagOperation)
		MyBase.New(messageID)
		Me.Category = category
		Capabilities = New List(Of ProtocolElement)()
	End Sub

	''' <summary>
	''' Capabilities is not created here because ReadBody assigns the list read from the stream.
	''' </summary>
	Protected Friend Sub New(ByVal reader As BigEndianReader)
		ReadFrom(reader)
	End Sub
#End Region

#Region " Public Properties "
	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(8590)
		End Get
	End Property

	Public Overrides ReadOnly Property ProtocolCode() As UShort
		Get
			Return CUShort(EmbeddedData.ReadInt32(5432))
		End Get
	End Property

	Public Overrides ReadOnly Property PayloadSize() As UInteger
		Get
			Return CUInt(EmbeddedData.ReadInt32(5436) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(Capabilities))
		End Get
	End Property
#End Region

	Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal size As UInteger)
		Dim startPosition As Long = reader.Position
		Category = CType(reader.ReadByte(), TagOperation)
		' The category byte counts against the body size, so the capabilities get size minus the
		' bytes consumed since startPosition. For example, size 25 with the position going from
		' 100 to 101 leaves 24. Under VB's default overflow checking, a size smaller than the
		' bytes consumed throws instead of wrapping.
		Dim remaining As UInteger = size - CUInt(reader.Position - startPosition)
		Capabilities = CollectionReader.ReadElements(reader, remaining)
	End Sub
	Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)
		' One byte, matching the single ReadByte in ReadBody.
		writer.Write(CByte(Category))
		writer.Write(Of ProtocolElement)(Capabilities)
	End Sub
	Protected Overrides Sub WriteXmlBody(ByVal xml As XmlWriter)
		SerializationHelper.WriteElement(xml, StringResources.ReadString(11030), CType(Category, [Enum]))
		SerializationHelper.WriteElement(Of ProtocolElement)(xml, StringResources.ReadString(11057), Capabilities)
	End Sub

End Class
