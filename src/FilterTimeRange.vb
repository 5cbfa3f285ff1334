''' <summary>
''' Holds a start-day byte, an end-day byte and a list of nested interval elements, converting them
''' to and from a binary body and to XML. Both EncodeBody and DecodeBody put the two bytes first and
''' the interval list after them. ContentLength adds the list's serialized length to a fixed part
''' from EmbeddedData, so it tracks every change to Intervals.
''' </summary>
Friend NotInheritable Class FilterTimeRange
	Inherits CommandMessage

#Region "Fields"
	Protected Friend Const ElementName As String = "MotoFilterTimeRange"
	Protected Friend Const ElementId As UInteger = 252
	Public StartDay As ChecksumMode
	Public EndDay As FrameType
	''' <summary>
	''' Both public constructors set this to an empty list, and DecodeBody replaces it wholesale.
	''' </summary>
	Public Intervals As System.Collections.Generic.List(Of ProtocolElement)
#End Region

#Region "Constructors"
	Public Sub New()
		Me.Intervals = New System.Collections.Generic.List(Of ProtocolElement)
	End Sub

	''' <summary>
	''' Leaves Intervals empty; intervals are added afterwards through the public field.
	''' </summary>
	Public Sub New(ByVal startDayValue As ChecksumMode, ByVal endDayValue As FrameType)
		Me.Intervals = New System.Collections.Generic.List(Of ProtocolElement)
		Me.StartDay = startDayValue
		Me.EndDay = endDayValue
	End Sub

	Protected Friend Sub New(ByVal reader As BigEndianReader)
		Me.Deserialize(reader)
	End Sub
#End Region

#Region "Properties"
	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(34153)
		End Get
	End Property

	Public Overrides ReadOnly Property SubtypeId() As UInteger
		Get
			Return CUInt(EmbeddedData.ReadInt32(16792))
		End Get
	End Property

	Public Overrides ReadOnly Property ContentLength() As UShort
		Get
			Return CUShort(EmbeddedData.ReadInt32(16796) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(Me.Intervals))
		End Get
	End Property
#End Region

#Region "Methods"
	Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
		Dim start As Long = reader.Position
		Me.StartDay = CType(reader.ReadByte(), ChecksumMode)
		Me.EndDay = CType(reader.ReadByte(), FrameType)
		' The budget comes from the inherited ValueLength minus the two day bytes: a ValueLength
		' of 14 leaves 12 bytes for ParseElements.
		Dim remaining As UShort = ValueLength - CType(reader.Position - start, UShort)
		Me.Intervals = ProtocolElement.ParseElements(reader, remaining)
	End Sub

	Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
		' Each enum field is narrowed to one byte, matching the two ReadByte calls in DecodeBody.
		writer.Write(CType(Me.StartDay, Byte))
		writer.Write(CType(Me.EndDay, Byte))
		writer.Write(Of ProtocolElement)(Me.Intervals)
	End Sub

	Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As Xml.XmlWriter)
		SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(36253), CType(Me.StartDay, System.Enum))
		SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(21673), CType(Me.EndDay, System.Enum))
		SerializationHelper.WriteElement(Of ProtocolElement)(xmlWriter, StringResources.ReadString(11057), Me.Intervals)
	End Sub
#End Region

End Class
