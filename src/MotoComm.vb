''' <summary>
''' Declares sealed message classes for event notification, radio firmware and configuration updates
''' and update-status queries, each with a string tag, a byte code from 5 to 11 and one shared base
''' class. Each class has two constructors: one passes a length to the base for an outgoing message,
''' and the other fills the instance from a BigEndianReader through the inherited ReadFrom. The
''' request classes have no body, so their read, write and XML hooks are empty and Flags and
''' BodyLength come from EmbeddedData. The response classes hold status elements, and their hooks
''' and BodyLength must handle them in the same order.
''' </summary>
Friend NotInheritable Class EventNotifyMessage
	Inherits MotorolaMessage

	''' <summary>
	''' The tag and code identify this message kind. The codes 5 to 11 are each used once across
	''' these classes, so a new message type needs a code that is not already taken.
	''' </summary>
	Protected Friend Const EventNotifyTag As String = "MOTO_TAG_EVENT_NOTIFY"
	Protected Friend Const EventNotifyCode As Byte = 5

	Public Sub New(ByVal messageLength As UInt32)
		MyBase.New(messageLength)
	End Sub

	''' <summary>
	''' Fills the message from reader through the inherited ReadFrom. No length is passed on this
	''' path, so the base class's parameterless constructor runs first.
	''' </summary>
	Protected Friend Sub New(ByVal reader As BigEndianReader)
		ReadFrom(reader)
	End Sub

	Public Overrides ReadOnly Property Name As String
		Get
			' The display name is looked up in the string resource table by index, not taken from
			' the tag constant.
			Return StringResources.ReadString(32624)
		End Get
	End Property

	Public Overrides ReadOnly Property Flags As Byte
		Get
			' The flags are a stored 32-bit value narrowed to a byte. CByte raises
			' OverflowException if the stored value is outside 0 to 255.
			Return CByte(EmbeddedData.ReadInt32(15944))
		End Get
	End Property

	Public Overrides ReadOnly Property BodyLength As UInt16
		Get
			' The body length is a fixed stored value rather than one computed from content, since
			' the body hooks below read and write nothing.
			Return CUShort(EmbeddedData.ReadInt32(15948))
		End Get
	End Property

	''' <summary>
	''' The request carries no parameters, so parameterLength is ignored and nothing is taken from
	''' reader.
	''' </summary>
	Protected Overrides Sub ReadParameterBody(ByVal reader As BigEndianReader, ByVal parameterLength As UInt32)
	End Sub

	Protected Overrides Sub WriteParameterBody(ByVal writer As PacketWriter)
	End Sub

	Protected Overrides Sub WriteParameterXml(ByVal xmlWriter As Xml.XmlWriter)
	End Sub

End Class

''' <summary>
''' The Obsolete attribute makes every use of this class produce a compiler warning.
''' </summary>
<Obsolete("Not Full Documented By Motorola: DO NOT USE!")> _
Friend NotInheritable Class FirmwareUpdateMessage
	Inherits MotorolaMessage

	Protected Friend Const FirmwareUpdateTag As String = "MOTO_UPDATE_RADIO_FIRMWARE"
	Protected Friend Const FirmwareUpdateCode As Byte = 6

	Public FirmwarePath As String

	Public Sub New(ByVal messageLength As UInt32)
		MyBase.New(messageLength)
	End Sub

	Protected Friend Sub New(ByVal reader As BigEndianReader)
		ReadFrom(reader)
	End Sub

	Public Overrides ReadOnly Property Name As String
		Get
			Return StringResources.ReadString(32667)
		End Get
	End Property

	Public Overrides ReadOnly Property Flags As Byte
		Get
			Return CByte(EmbeddedData.ReadInt32(15952))
		End Get
	End Property

	Public Overrides ReadOnly Property BodyLength As UInt16
		Get
			Return CUShort(EmbeddedData.ReadInt32(15956))
		End Get
	End Property

	Protected Overrides Sub ReadParameterBody(ByVal reader As BigEndianReader, ByVal parameterLength As UInt32)
	End Sub

	Protected Overrides Sub WriteParameterBody(ByVal writer As PacketWriter)
	End Sub

	Protected Overrides Sub WriteParameterXml(ByVal xmlWriter As Xml.XmlWriter)
	End Sub

End Class

Friend NotInheritable Class FirmwareUpdateResponse
	Inherits MotorolaMessage

	Protected Friend Const FirmwareUpdateResponseTag As String = "MOTO_UPDATE_RADIO_FIRMWARE_RESPONSE"
	Protected Friend Const FirmwareUpdateResponseCode As Byte = 7

	''' <summary>
	''' This is the status element returned for a firmware update. It stays Nothing until
	''' ReadParameterBody runs or a caller assigns it, and WriteParameterBody calls a method on it,
	''' so it must be set before writing.
	''' </summary>
	Public UpdateInfo As LlrpStatus

	Public Sub New(ByVal messageLength As UInt32)
		MyBase.New(messageLength)
	End Sub

	Protected Friend Sub New(ByVal reader As BigEndianReader)
		ReadFrom(reader)
	End Sub

	Public Overrides ReadOnly Property Name As String
		Get
			Return StringResources.ReadString(32720)
		End Get
	End Property

	Public Overrides ReadOnly Property Flags As Byte
		Get
			Return CByte(EmbeddedData.ReadInt32(15960))
		End Get
	End Property

	Public Overrides ReadOnly Property BodyLength As UInt16
		Get
			' The length is computed from the status element's serialized size, so it follows the
			' contents. The result is converted to UInt16, so a size above 65535 does not fit.
			Return CType(SerializationHelper.GetSerializedLength(CType(UpdateInfo, ProtocolElement)), UInt16)
		End Get
	End Property

	Protected Overrides Sub ReadParameterBody(ByVal reader As BigEndianReader, ByVal parameterLength As UInt32)
		' A new LlrpStatus is created on each read so earlier data does not carry over.
		' Deserialize decides how many bytes to take, and parameterLength is not used.
		UpdateInfo = New LlrpStatus
		UpdateInfo.Deserialize(reader)
	End Sub

	Protected Overrides Sub WriteParameterBody(ByVal writer As PacketWriter)
		UpdateInfo.WriteTo(writer)
	End Sub

	Protected Overrides Sub WriteParameterXml(ByVal xmlWriter As Xml.XmlWriter)
		' The XML element name comes from string resource 11009, the same index the other response
		' classes use for their LlrpStatus field.
		SerializationHelper.WriteElement(Of LlrpStatus)(xmlWriter, StringResources.ReadString(11009), UpdateInfo)
	End Sub

End Class

<Obsolete("Not Full Documented By Motorola: DO NOT USE!")> _
Friend NotInheritable Class ConfigUpdateMessage
	Inherits MotorolaMessage

	Protected Friend Const ConfigUpdateTag As String = "MOTO_UPDATE_RADIO_CONFIG"
	Protected Friend Const ConfigUpdateCode As Byte = 8

	Public ConfigPath As String

	Public Sub New(ByVal messageLength As UInt32)
		MyBase.New(messageLength)
	End Sub

	Protected Friend Sub New(ByVal reader As BigEndianReader)
		ReadFrom(reader)
	End Sub

	Public Overrides ReadOnly Property Name As String
		Get
			Return StringResources.ReadString(32791)
		End Get
	End Property

	Public Overrides ReadOnly Property Flags As Byte
		Get
			Return CByte(EmbeddedData.ReadInt32(15964))
		End Get
	End Property

	Public Overrides ReadOnly Property BodyLength As UInt16
		Get
			Return CUShort(EmbeddedData.ReadInt32(15968))
		End Get
	End Property

	Protected Overrides Sub ReadParameterBody(ByVal reader As BigEndianReader, ByVal parameterLength As UInt32)
	End Sub
	Protected Overrides Sub WriteParameterBody(ByVal writer As PacketWriter)
	End Sub

	Protected Overrides Sub WriteParameterXml(ByVal xmlWriter As Xml.XmlWriter)
	End Sub

End Class

Friend NotInheritable Class ConfigUpdateResponse
	Inherits MotorolaMessage

	Protected Friend Const ConfigUpdateResponseTag As String = "MOTO_UPDATE_RADIO_CONFIG_RESPONSE"
	Protected Friend Const ConfigUpdateResponseCode As Byte = 9

	''' <summary>
	''' This has the same layout as FirmwareUpdateResponse: a single status element that must be
	''' assigned before WriteParameterBody runs.
	''' </summary>
	Public UpdateInfo As LlrpStatus

	Public Sub New(ByVal messageLength As UInt32)
		MyBase.New(messageLength)
	End Sub

	Protected Friend Sub New(ByVal reader As BigEndianReader)
		ReadFrom(reader)
	End Sub

	Public Overrides ReadOnly Property Name As String
		Get
			Return StringResources.ReadString(32840)
		End Get
	End Property

	Public Overrides ReadOnly Property Flags As Byte
		Get
			Return CByte(EmbeddedData.ReadInt32(15972))
		End Get
	End Property

	Public Overrides ReadOnly Property BodyLength As UInt16
		Get
			Return CType(SerializationHelper.GetSerializedLength(CType(UpdateInfo, ProtocolElement)), UInt16)
		End Get
	End Property

	Protected Overrides Sub ReadParameterBody(ByVal reader As BigEndianReader, ByVal parameterLength As UInt32)
		UpdateInfo = New LlrpStatus
		UpdateInfo.Deserialize(reader)
	End Sub

	Protected Overrides Sub WriteParameterBody(ByVal writer As PacketWriter)
		UpdateInfo.WriteTo(writer)
	End Sub

	Protected Overrides Sub WriteParameterXml(ByVal xmlWriter As Xml.XmlWriter)
		SerializationHelper.WriteElement(Of LlrpStatus)(xmlWriter, StringResources.ReadString(11009), UpdateInfo)
	End Sub

End Class

Friend NotInheritable Class UpdateStatusMessage
	Inherits MotorolaMessage

	Protected Friend Const UpdateStatusTag As String = "MOTO_GET_RADIO_UPDATE_STATUS"
	Protected Friend Const UpdateStatusCode As Byte = 10

	Public Sub New(ByVal messageLength As UInt32)
		MyBase.New(messageLength)
	End Sub

	Protected Friend Sub New(ByVal reader As BigEndianReader)
		ReadFrom(reader)
	End Sub

	Public Overrides ReadOnly Property Name As String
		Get
			Return StringResources.ReadString(32907)
		End Get
	End Property

	Public Overrides ReadOnly Property Flags As Byte
		Get
			Return CByte(EmbeddedData.ReadInt32(15976))
		End Get
	End Property

	Public Overrides ReadOnly Property BodyLength As UInt16
		Get
			Return CUShort(EmbeddedData.ReadInt32(15980))
		End Get
	End Property

	''' <summary>
	''' Like the other request classes, this message has no parameters, so its read, write and XML
	''' hooks do nothing, and BodyLength relies on the stored value.
	''' </summary>
	Protected Overrides Sub ReadParameterBody(ByVal reader As BigEndianReader, ByVal parameterLength As UInt32)
	End Sub

	Protected Overrides Sub WriteParameterBody(ByVal writer As PacketWriter)
	End Sub

	Protected Overrides Sub WriteParameterXml(ByVal xmlWriter As Xml.XmlWriter)
	End Sub

End Class

Friend NotInheritable Class UpdateStatusResponse
	Inherits MotorolaMessage

	Protected Friend Const UpdateStatusResponseTag As String = "MOTO_GET_RADIO_UPDATE_STATUS_RESPONSE"
	Protected Friend Const UpdateStatusResponseCode As Byte = 11

	Public UpdateInfo As LlrpStatus
	''' <summary>
	''' The second body element comes after UpdateInfo in both the binary form and the XML form.
	''' </summary>
	Public StatusInfo As RadioUpdateStatusInfo

	Public Sub New(ByVal messageLength As UInt32)
		MyBase.New(messageLength)
	End Sub

	Protected Friend Sub New(ByVal reader As BigEndianReader)
		ReadFrom(reader)
	End Sub

	Public Overrides ReadOnly Property Name As String
		Get
			Return StringResources.ReadString(32964)
		End Get
	End Property

	Public Overrides ReadOnly Property Flags As Byte
		Get
			Return CByte(EmbeddedData.ReadInt32(15984))
		End Get
	End Property

	Public Overrides ReadOnly Property BodyLength As UInt16
		Get
			' The body length is the sum of both elements' serialized sizes. For example, a
			' 10-byte status plus a 14-byte status info gives 24. The total is converted to
			' UInt16, so a sum above 65535 does not fit.
			Return CType(SerializationHelper.GetSerializedLength(CType(UpdateInfo, ProtocolElement)) + CType(SerializationHelper.GetSerializedLength(CType(StatusInfo, ProtocolElement)), Int32), UInt16)
		End Get
	End Property

	Protected Overrides Sub ReadParameterBody(ByVal reader As BigEndianReader, ByVal parameterLength As UInt32)
		' The elements are read as UpdateInfo then StatusInfo, the same order WriteParameterBody
		' uses. Changing one order without the other would break a read of what was written.
		UpdateInfo = New LlrpStatus
		UpdateInfo.Deserialize(reader)
		StatusInfo = New RadioUpdateStatusInfo
		StatusInfo.Deserialize(reader)
	End Sub

	Protected Overrides Sub WriteParameterBody(ByVal writer As PacketWriter)
		' The write order must match ReadParameterBody, and the bytes written must add up to the
		' sum that BodyLength reports.
		UpdateInfo.WriteTo(writer)
		StatusInfo.WriteTo(writer)
	End Sub

	Protected Overrides Sub WriteParameterXml(ByVal xmlWriter As Xml.XmlWriter)
		SerializationHelper.WriteElement(Of LlrpStatus)(xmlWriter, StringResources.ReadString(11009), UpdateInfo)
		' StatusInfo is written under resource string 33400, after the status element named by
		' resource 11009, keeping the same order as the binary form.
		SerializationHelper.WriteElement(Of RadioUpdateStatusInfo)(xmlWriter, StringResources.ReadString(33400), StatusInfo)
	End Sub

End Class
