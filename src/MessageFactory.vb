' Reads vendor-specific parameters from a big-endian stream and turns them into typed message
' objects. Register hooks ParseMessage into CollectionReader. ParseMessage decodes a parameter
' header, checks the vendor id and picks a message class by subtype id, whose constructor reads
' the rest. GetMessageName maps a subtype id to a display name through a separate table.
' CommandMessage checks the vendor and subtype ids again inside each message before handing the
' remaining bytes to the subclass's DecodeBody.
Option Explicit On
Option Strict On

Friend NotInheritable Class MessageFactory

	''' <summary>
	''' Must run before CollectionReader meets any vendor parameter; until then these subtypes are
	''' not passed to ParseMessage.
	''' </summary>
	Public Shared Sub Register()
		CollectionReader.RegisterVendorParser(New CollectionReader.VendorParser(AddressOf ParseMessage))
	End Sub

	''' <summary>
	''' The vendor and subtype locals start with values from the embedded data table and go to
	''' DecodeHeader, and the check and dispatch below use whatever they hold afterwards. The result
	''' is Nothing when the vendor does not match or the subtype is not listed; otherwise it is a
	''' message built from the same reader.
	''' </summary>
	Public Shared Function ParseMessage(ByVal reader As BigEndianReader) As VendorParameter
		Dim vendorId As UInteger = CUInt(EmbeddedData.ReadInt32(15988))
		Dim subtypeId As UInteger = CUInt(EmbeddedData.ReadInt32(15992))
		VendorParameter.DecodeHeader(reader, vendorId, subtypeId)
		If vendorId <> CUInt(EmbeddedData.ReadInt32(15996)) Then
			Return Nothing
		End If
		' Select Case takes the first matching entry, so if two table values were equal, the later
		' class could never be built. Adding a message type means adding a case here and a
		' matching name in GetMessageName.
		Select Case subtypeId
			Case CUInt(EmbeddedData.ReadInt32(16000))
				Return New CapabilitiesRequest(reader)
			Case CUInt(EmbeddedData.ReadInt32(16004))
				Return New GeneralCapabilities(reader)
			Case CUInt(EmbeddedData.ReadInt32(16008))
				Return New AutonomousCapabilities(reader)
			Case CUInt(EmbeddedData.ReadInt32(16012))
				Return New TagEventsGenerationCapabilities(reader)
			Case CUInt(EmbeddedData.ReadInt32(16016))
				Return New LocationCapabilities(reader)
			Case CUInt(EmbeddedData.ReadInt32(16020))
				Return New FilterCapabilities(reader)
			Case CUInt(EmbeddedData.ReadInt32(16024))
				Return New PersistenceCapabilities(reader)
			Case CUInt(EmbeddedData.ReadInt32(16028))
				Return New GeneralGetParams(reader)
			Case CUInt(EmbeddedData.ReadInt32(16032))
				Return New RadioPowerState(reader)
			Case CUInt(EmbeddedData.ReadInt32(16036))
				Return New RadioUpdateStatusInfo(reader)
			Case CUInt(EmbeddedData.ReadInt32(16040))
				Return New RadioDutyCycle(reader)
			Case CUInt(EmbeddedData.ReadInt32(16044))
				Return New RadioDutyCycleTable(reader)
			Case CUInt(EmbeddedData.ReadInt32(16048))
				Return New VersionInfo(reader)
			Case CUInt(EmbeddedData.ReadInt32(16052))
				Return New VersionList(reader)
			Case CUInt(EmbeddedData.ReadInt32(16056))
				Return New FilterRule(reader)
			Case CUInt(EmbeddedData.ReadInt32(16060))
				Return New FilterTimeOfDay(reader)
			Case CUInt(EmbeddedData.ReadInt32(16064))
				Return New FilterTimeRange(reader)
			Case CUInt(EmbeddedData.ReadInt32(16068))
				Return New UtcTimestamp(reader)
			Case CUInt(EmbeddedData.ReadInt32(16072))
				Return New RssiFilterRangeMessage(reader)
			Case CUInt(EmbeddedData.ReadInt32(16076))
				Return New FindItemMessage(reader)
			Case CUInt(EmbeddedData.ReadInt32(16080))
				Return New LocationResultMessage(reader)
			Case CUInt(EmbeddedData.ReadInt32(16084))
				Return New AutonomousStateMessage(reader)
			Case CUInt(EmbeddedData.ReadInt32(16088))
				Return New TagEventSelectorMessage(reader)
			Case CUInt(EmbeddedData.ReadInt32(16092))
				Return New TagReportModeMessage(reader)
			Case CUInt(EmbeddedData.ReadInt32(16096))
				Return New FilterList(reader)
			Case CUInt(EmbeddedData.ReadInt32(16100))
				Return New SaveParams(reader)
			Case CUInt(EmbeddedData.ReadInt32(16104))
				Return New DefaultSpec(reader)
			Case CUInt(EmbeddedData.ReadInt32(16108))
				Return New TagEventList(reader)
			Case CUInt(EmbeddedData.ReadInt32(16112))
				Return New TagEventEntry(reader)
			Case CUInt(EmbeddedData.ReadInt32(16116))
				Return New MotoC1G2LlrpCapabilities(reader)
			Case CUInt(EmbeddedData.ReadInt32(16120))
				Return New C1G2ExtendedPc(reader)
			Case CUInt(EmbeddedData.ReadInt32(16124))
				Return New C1G2Recommission(reader)
			Case CUInt(EmbeddedData.ReadInt32(16128))
				Return New C1G2RecommissionOpSpecResult(reader)
			Case CUInt(EmbeddedData.ReadInt32(16132))
				Return New BlockPermalockOpSpec(reader)
			Case CUInt(EmbeddedData.ReadInt32(16136))
				Return New BlockPermalockOpSpecResult(reader)
		End Select
		' Callers must treat Nothing as "not one of these messages" rather than as an error.
		Return Nothing
	End Function

	''' <summary>
	''' Uses its own block of table offsets, separate from ParseMessage. Its first entry returns the
	''' same resource string as CapabilitiesRequest.Name, so names here should track each class's
	''' Name property.
	''' </summary>
	Public Shared Function GetMessageName(ByVal subtypeId As UInteger) As String
		Select Case subtypeId
			Case CUInt(EmbeddedData.ReadInt32(16140))
				Return StringResources.ReadString(33433)
			Case CUInt(EmbeddedData.ReadInt32(16144))
				Return StringResources.ReadString(33494)
			Case CUInt(EmbeddedData.ReadInt32(16148))
				Return StringResources.ReadString(33541)
			Case CUInt(EmbeddedData.ReadInt32(16152))
				Return StringResources.ReadString(33596)
			Case CUInt(EmbeddedData.ReadInt32(16156))
				Return StringResources.ReadString(33667)
			Case CUInt(EmbeddedData.ReadInt32(16160))
				Return StringResources.ReadString(33716)
			Case CUInt(EmbeddedData.ReadInt32(16164))
				Return StringResources.ReadString(33761)
			Case CUInt(EmbeddedData.ReadInt32(16168))
				Return StringResources.ReadString(33816)
			Case CUInt(EmbeddedData.ReadInt32(16172))
				Return StringResources.ReadString(33857)
			Case CUInt(EmbeddedData.ReadInt32(16176))
				Return StringResources.ReadString(33896)
			Case CUInt(EmbeddedData.ReadInt32(16180))
				Return StringResources.ReadString(33947)
			Case CUInt(EmbeddedData.ReadInt32(16184))
				Return StringResources.ReadString(33984)
			Case CUInt(EmbeddedData.ReadInt32(16188))
				Return StringResources.ReadString(34031)
			Case CUInt(EmbeddedData.ReadInt32(16192))
				Return StringResources.ReadString(34054)
			Case CUInt(EmbeddedData.ReadInt32(16196))
				Return StringResources.ReadString(34085)
			Case CUInt(EmbeddedData.ReadInt32(16200))
				Return StringResources.ReadString(34114)
			Case CUInt(EmbeddedData.ReadInt32(16204))
				Return StringResources.ReadString(34153)
			Case CUInt(EmbeddedData.ReadInt32(16208))
				Return StringResources.ReadString(34194)
			Case CUInt(EmbeddedData.ReadInt32(16212))
				Return StringResources.ReadString(34227)
			Case CUInt(EmbeddedData.ReadInt32(16216))
				Return StringResources.ReadString(34266)
			Case CUInt(EmbeddedData.ReadInt32(16220))
				Return StringResources.ReadString(34291)
			Case CUInt(EmbeddedData.ReadInt32(16224))
				Return StringResources.ReadString(34328)
			Case CUInt(EmbeddedData.ReadInt32(16228))
				Return StringResources.ReadString(34367)
			Case CUInt(EmbeddedData.ReadInt32(16232))
				Return StringResources.ReadString(34408)
			Case CUInt(EmbeddedData.ReadInt32(16236))
				Return StringResources.ReadString(34443)
			Case CUInt(EmbeddedData.ReadInt32(16240))
				Return StringResources.ReadString(34472)
			Case CUInt(EmbeddedData.ReadInt32(16244))
				Return StringResources.ReadString(34523)
			Case CUInt(EmbeddedData.ReadInt32(16248))
				Return StringResources.ReadString(34554)
			Case CUInt(EmbeddedData.ReadInt32(16252))
				Return StringResources.ReadString(34587)
			Case CUInt(EmbeddedData.ReadInt32(16256))
				Return StringResources.ReadString(34622)
			Case CUInt(EmbeddedData.ReadInt32(16260))
				Return StringResources.ReadString(34671)
			Case CUInt(EmbeddedData.ReadInt32(16264))
				Return StringResources.ReadString(34708)
			Case CUInt(EmbeddedData.ReadInt32(16268))
				Return StringResources.ReadString(34749)
			Case CUInt(EmbeddedData.ReadInt32(16272))
				Return StringResources.ReadString(34814)
			Case CUInt(EmbeddedData.ReadInt32(16276))
				Return StringResources.ReadString(34859)
		End Select
		' Unknown subtypes give Nothing, not an empty string.
		Return Nothing
	End Function

End Class

''' <summary>
''' Base for vendor messages. Subclasses supply SubtypeId, ContentLength, DecodeBody, EncodeBody and
''' WriteXmlBody, and this class does the id checks shared by all of them.
''' </summary>
Friend MustInherit Class CommandMessage
	Inherits VendorParameter

	Protected Friend Const MessageCode As UInteger = 161UI
	Protected Friend Const VendorName As String = "Motorola"
	Protected Friend Const VendorTag As String = "Motorola"

	''' <summary>
	''' Read from the embedded table on each access. ReadValue compares the stream's vendor id
	''' against this value.
	''' </summary>
	Public Overrides ReadOnly Property VendorId As UInteger
		Get
			Return CUInt(EmbeddedData.ReadInt32(16280))
		End Get
	End Property

	Public Overrides ReadOnly Property DisplayName As String
		Get
			' DisplayName and Description return the same resource string.
			Return StringResources.ReadString(1175)
		End Get
	End Property

	Public Overrides ReadOnly Property Description As String
		Get
			Return StringResources.ReadString(1175)
		End Get
	End Property

	''' <summary>
	''' Expects the reader to sit at the vendor id. Here, length covers the two 32-bit ids plus the
	''' body.
	''' </summary>
	Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal length As UShort)
		Dim readSubtypeId As UInteger
		Dim readVendorId As UInteger
		Dim bodyLength As UShort
		' Saved so the bytes used by the id fields can be measured rather than assumed.
		Dim startPosition As Long = reader.Position
		readVendorId = reader.ReadUInt32()
		If readVendorId <> VendorId Then
			' The message reports the id found first and the expected id second.
			Dim message As String = String.Format(StringResources.ReadString(34928), readVendorId, VendorId)
			Throw New Exception(message)
		End If
		readSubtypeId = reader.ReadUInt32()
		If readSubtypeId <> SubtypeId Then
			Dim message As String = String.Format(StringResources.ReadString(35092), readSubtypeId, SubtypeId)
			Throw New Exception(message)
		End If
		' For example, length 9 with 8 bytes used by the two ids leaves a body of 1, which is the
		' single byte CapabilitiesRequest reads. If length is smaller than the bytes used, the
		' UShort subtraction overflows and throws.
		bodyLength = length - CUShort(reader.Position - startPosition)
		DecodeBody(reader, bodyLength)
	End Sub

End Class

''' <summary>
''' Message carrying one FilterMode value, encoded as one byte.
''' </summary>
Friend NotInheritable Class CapabilitiesRequest
	Inherits CommandMessage

	Protected Friend Const XmlName As String = "MotoGeneralRequestCapabilities"
	Protected Friend Const ResponseLength As UInteger = 50UI

	''' <summary>
	''' Public field, so it can be set directly before encoding or read after decoding.
	''' </summary>
	Public Capabilities As FilterMode

	Public Sub New()
	End Sub

	Public Sub New(ByVal mode As FilterMode)
		Me.Capabilities = mode
	End Sub

	''' <summary>
	''' Used by ParseMessage. Fills Capabilities from the reader through Deserialize instead of
	''' taking a value.
	''' </summary>
	Protected Friend Sub New(ByVal reader As BigEndianReader)
		Deserialize(reader)
	End Sub

	Public Overrides ReadOnly Property Name As String
		Get
			Return StringResources.ReadString(33433)
		End Get
	End Property

	Public Overrides ReadOnly Property SubtypeId As UInteger
		Get
			' Must match the value ParseMessage dispatches on for this class, or ReadValue will
			' throw on the subtype check.
			Return CUInt(EmbeddedData.ReadInt32(16284))
		End Get
	End Property

	Public Overrides ReadOnly Property ContentLength As UShort
		Get
			' Taken from the embedded table rather than worked out from the one-byte body.
			Return CUShort(EmbeddedData.ReadInt32(16288))
		End Get
	End Property

	Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
		' The byte is cast without checking it against the enum's members, so an unknown value is
		' kept as a plain number.
		Capabilities = CType(reader.ReadByte(), FilterMode)
	End Sub

	Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
		' Writes the same single byte that DecodeBody reads, so the two stay symmetric.
		writer.Write(CByte(Capabilities))
	End Sub

#Region " To XML "

	Protected Overrides Sub WriteXmlBody(ByVal writer As System.Xml.XmlWriter)
		' Writes Capabilities as an enum-typed element whose name comes from the string resources.
		SerializationHelper.WriteElement(writer, StringResources.ReadString(11030), CType(Capabilities, System.Enum))
	End Sub

#End Region

End Class
