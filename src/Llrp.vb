''' <summary>
''' Connection attempt event notification.
''' </summary>
Friend NotInheritable Class ConnectionAttemptEvent
	Inherits WideElement
	Protected Friend Const ElementName As String = "ConnectionAttemptEvent"
	Protected Friend Const TypeNumber As UInt16 = 256

	''' <summary>
	''' Held as a ReaderRegion, but carried on the wire and in XML as a single 16-bit unsigned
	''' value.
	''' </summary>
	Public Status As ReaderRegion

	''' <summary>
	''' constructor
	''' </summary>
	Public Sub New()
	End Sub

	Protected Friend Sub New(ByVal backing As BigEndianReader)
		Deserialize(backing)
	End Sub

	'--- properties ---

	''' <summary>
	''' the name of the LLRP Type
	''' </summary>
	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(14420)
		End Get
	End Property
	''' <summary>
	''' the LLRP type number
	''' </summary>
	Public Overrides ReadOnly Property TypeCode() As UInt16
		Get
			' The type code is read from the embedded data table, not from the TypeNumber constant
			' above, and ValueLength below is likewise a fixed value from that table.
			Return CUShort(EmbeddedData.ReadInt32(7716))
		End Get
	End Property

	''' <summary>
	''' the total length of the LLRP parameter
	''' </summary>
	Public Overrides ReadOnly Property ValueLength() As UInt16
		Get
			Return CUShort(EmbeddedData.ReadInt32(7720))
		End Get
	End Property

	'--- methods ---
	Protected Overrides Sub ReadValue(ByVal backing As BigEndianReader, ByVal parameterLength As UInt16)
		' Reads exactly one UInt16 and ignores parameterLength; the enum cast does not check the
		' value, so a code with no ReaderRegion member is kept as its raw number.
		Status = CType(backing.ReadUInt16(), ReaderRegion)
	End Sub

	Protected Overrides Sub WriteValue(ByVal format As PacketWriter)
		' Mirrors ReadValue by narrowing the enum back to two bytes, so the value written is the
		' value that was read.
		format.Write(CUShort(Status))
	End Sub

	Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
		SerializationHelper.WriteElement(writer, StringResources.ReadString(20528), Status)
	End Sub

End Class

''' <summary>
''' Connection close event notification.
''' </summary>
Friend NotInheritable Class ConnectionCloseEvent
	Inherits WideElement
	Protected Friend Const ElementName As String = "ConnectionCloseEvent"
	Protected Friend Const TypeNumber As UInt16 = 257

	'--- properties ---
	''' <summary>
	''' the name of the LLRP Type
	''' </summary>
	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(14465)
		End Get
	End Property
	''' <summary>
	''' the LLRP type number
	''' </summary>
	Public Overrides ReadOnly Property TypeCode() As UInt16
		Get
			Return CUShort(EmbeddedData.ReadInt32(7724))
		End Get
	End Property

	''' <summary>
	''' the total length of the LLRP parameter
	''' </summary>
	Public Overrides ReadOnly Property ValueLength() As UInt16
		Get
			Return CUShort(EmbeddedData.ReadInt32(7728))
		End Get
	End Property

	'--- Methods ---
	''' <summary>
	''' constructor
	''' </summary>
	Public Sub New()
	End Sub

	Protected Friend Sub New(ByVal backing As BigEndianReader)
		Deserialize(backing)
	End Sub

	''' <summary>
	''' No value fields: nothing is read, written or emitted as XML, so the element carries no body
	''' bytes and its ValueLength comes only from the embedded table.
	''' </summary>
	Protected Overrides Sub ReadValue(ByVal backing As BigEndianReader, ByVal parameterLength As UInt16)
	End Sub

	Protected Overrides Sub WriteValue(ByVal format As PacketWriter)
	End Sub

	Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
	End Sub
End Class


''' <summary>
''' LLRP Status
''' </summary>
Friend NotInheritable Class LlrpStatus
	Inherits WideElement
	Protected Friend Const ElementName As String = "LLRPStatus"
	Protected Friend Const TypeNumber As UInt16 = 287

	Public StatusCode As ResultCode

	Public ErrorDescription As String

	Public FieldErrors As List(Of ProtocolElement)

	''' <summary>
	''' constructor
	''' </summary>
	Public Sub New()
		' Only this constructor creates an empty FieldErrors list, so ValueLength and WriteValue
		' have a list to work on for a new object; the reader constructor gets its list from
		' ReadValue instead.
		FieldErrors = New List(Of ProtocolElement)
	End Sub

	Protected Friend Sub New(ByVal backing As BigEndianReader)
		Deserialize(backing)
	End Sub

	'--- properties ---

	''' <summary>
	''' the name of the LLRP Type
	''' </summary>
	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(11009)
		End Get
	End Property
	''' <summary>
	''' the LLRP type number
	''' </summary>
	Public Overrides ReadOnly Property TypeCode() As UInt16
		Get
			Return CUShort(EmbeddedData.ReadInt32(7732))
		End Get
	End Property

	''' <summary>
	''' the total length of the LLRP parameter
	''' </summary>
	Public Overrides ReadOnly Property ValueLength() As UInt16
		Get
			' The fixed part from the embedded table, plus the serialized size of
			' ErrorDescription, plus the summed size of FieldErrors; each CUShort narrowing raises
			' OverflowException if the running total passes 65535.
			Return CUShort(CUShort(EmbeddedData.ReadInt32(7736) + SerializationHelper.GetSerializedLength(ErrorDescription)) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(FieldErrors))
		End Get
	End Property

	'--- methods ---
	Public Overrides Function ToString() As String
		' Appends the status code and the description to the base text through a format string
		' taken from the string resources.
		Return String.Format(StringResources.ReadString(20541), MyBase.ToString(), _
			StatusCode, ErrorDescription)
	End Function

	Protected Overrides Sub ReadValue(ByVal backing As BigEndianReader, ByVal parameterLength As UInt16)
		' Remembers where the value starts so the bytes taken by the code and the string can be
		' measured; the string's size varies, so the span left for field errors cannot be fixed in
		' advance.
		Dim pos As Long = backing.Position
		StatusCode = CType(backing.ReadUInt16(), ResultCode)
		ErrorDescription = backing.ReadString()
		' Whatever parameterLength leaves after the code and the string is read as nested
		' elements: parameterLength 20 with 9 bytes consumed leaves 11 bytes for FieldErrors. If
		' more was consumed than parameterLength, the narrowing to UInt16 overflows and throws.
		Dim remaining As UInt16 = CUShort(parameterLength - CUShort(backing.Position - pos))
		FieldErrors = CollectionReader.ReadElements(backing, CLng(remaining))
	End Sub

	Protected Overrides Sub WriteValue(ByVal format As PacketWriter)
		' The write order of code, description and then field errors must match the read order in
		' ReadValue.
		format.Write(CUShort(StatusCode))
		format.Write(ErrorDescription)
		format.Write(Of ProtocolElement)(FieldErrors)
	End Sub

	Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
		' XML element names come from string resources; the name for the error list uses the same
		' resource entry as in ParameterError.
		SerializationHelper.WriteElement(writer, StringResources.ReadString(20568), StatusCode)
		SerializationHelper.WriteElement(writer, StringResources.ReadString(20589), ErrorDescription)
		SerializationHelper.WriteElement(Of ProtocolElement)(writer, StringResources.ReadString(11057), FieldErrors)
	End Sub

End Class

''' <summary>
''' Field Error
''' </summary>
Friend NotInheritable Class FieldError
	Inherits WideElement
	Protected Friend Const ElementName As String = "FieldError"
	Protected Friend Const TypeNumber As UInt16 = 288

	Public FieldNumber As UInt16

	Public ErrorCode As ResultCode

	'--- properties ---
	''' <summary>
	''' the name of the LLRP Type
	''' </summary>
	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(14506)
		End Get
	End Property
	''' <summary>
	''' the LLRP type number
	''' </summary>
	Public Overrides ReadOnly Property TypeCode() As UInt16
		Get
			Return CUShort(EmbeddedData.ReadInt32(7740))
		End Get
	End Property

	''' <summary>
	''' the total length of the LLRP parameter
	''' </summary>
	Public Overrides ReadOnly Property ValueLength() As UInt16
		Get
			Return CUShort(EmbeddedData.ReadInt32(7744))
		End Get
	End Property

	'--- Methods ---
	''' <summary>
	''' constructor
	''' </summary>
	Public Sub New()
	End Sub

	Protected Friend Sub New(ByVal backing As BigEndianReader)
		Deserialize(backing)
	End Sub


	Protected Overrides Sub ReadValue(ByVal backing As BigEndianReader, ByVal parameterLength As UInt16)
		' Two fixed UInt16 fields, four bytes in all; parameterLength is not consulted.
		FieldNumber = backing.ReadUInt16()
		ErrorCode = CType(backing.ReadUInt16(), ResultCode)
	End Sub
	Protected Overrides Sub WriteValue(ByVal format As PacketWriter)
		format.Write(FieldNumber)
		format.Write(CUShort(ErrorCode))
	End Sub

	Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
		' FieldNumber is passed boxed as Object, while ErrorCode goes in as the enum.
		SerializationHelper.WriteElement(writer, StringResources.ReadString(20622), CObj(FieldNumber))
		SerializationHelper.WriteElement(writer, StringResources.ReadString(20639), ErrorCode)
	End Sub
End Class

''' <summary>
''' Parameter Error
''' </summary>
Friend NotInheritable Class ParameterError
	Inherits WideElement
	Protected Friend Const ElementName As String = "ParameterError"
	Protected Friend Const TypeNumber As UInt16 = 289

	Public ParameterType As UInt16

	Public ErrorCode As ResultCode

	Public FieldErrors As List(Of ProtocolElement)

	Public Sub New()
		' As in LlrpStatus, only the default constructor gives FieldErrors an empty list.
		FieldErrors = New List(Of ProtocolElement)
	End Sub

	Protected Friend Sub New(ByVal backing As BigEndianReader)
		Deserialize(backing)
	End Sub

	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(14527)
		End Get
	End Property
	''' <summary>
	''' the LLRP type number
	''' </summary>
	Public Overrides ReadOnly Property TypeCode() As UInt16
		Get
			Return CUShort(EmbeddedData.ReadInt32(7748))
		End Get
	End Property

	''' <summary>
	''' the total length of the LLRP parameter
	''' </summary>
	Public Overrides ReadOnly Property ValueLength() As UInt16
		Get
			' The fixed part from the embedded table plus the summed serialized size of
			' FieldErrors, narrowed to UInt16.
			Return CUShort(EmbeddedData.ReadInt32(7752) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(FieldErrors))
		End Get
	End Property

	Protected Overrides Sub ReadValue(ByVal backing As BigEndianReader, ByVal parameterLength As UInt16)
		Dim start As Long = backing.Position
		ParameterType = backing.ReadUInt16()
		ErrorCode = CType(backing.ReadUInt16(), ResultCode)
		' The two UInt16 reads consume four bytes, so remaining is parameterLength minus 4: a
		' parameterLength of 12 leaves 8 bytes to be parsed as nested field errors.
		Dim remaining As UInt16 = CUShort(parameterLength - CUShort(backing.Position - start))
		FieldErrors = CollectionReader.ReadElements(backing, CLng(remaining))
	End Sub

	Protected Overrides Sub WriteValue(ByVal format As PacketWriter)
		format.Write(ParameterType)
		format.Write(CUShort(ErrorCode))
		format.Write(Of ProtocolElement)(FieldErrors)
	End Sub

	Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
		SerializationHelper.WriteElement(writer, StringResources.ReadString(20658), CObj(ParameterType))
		' Reuses the ErrorCode and error-list element names that FieldError and LlrpStatus also
		' use.
		SerializationHelper.WriteElement(writer, StringResources.ReadString(20639), ErrorCode)
		SerializationHelper.WriteElement(Of ProtocolElement)(writer, StringResources.ReadString(11057), FieldErrors)
	End Sub
End Class


''' <summary>
''' Custom parameter
''' </summary>
Friend MustInherit Class VendorParameter
	Inherits WideElement
	Protected Friend Const TypeNumber As UInt16 = 1023

	''' <summary>
	''' IANA assigned PEN
	''' </summary>
	Public MustOverride ReadOnly Property VendorId() As UInt32

	''' <summary>
	''' Vendor defined subtype
	''' </summary>
	Public MustOverride ReadOnly Property SubtypeId() As UInt32

	''' <summary>
	''' Size of the body that EncodeBody writes; ValueLength adds it to the fixed part, so the two
	''' must agree or the declared length will not match the bytes written.
	''' </summary>
	Public MustOverride ReadOnly Property ContentLength() As UInt16

	Public MustOverride ReadOnly Property DisplayName() As String

	Public MustOverride ReadOnly Property Description() As String

	''' <summary>
	''' Subclasses read and write their own body after the vendor and subtype identifiers;
	''' WriteValue calls EncodeBody only after writing both.
	''' </summary>
	Protected MustOverride Sub DecodeBody(ByVal backing As BigEndianReader, ByVal bodyLength As UInt16)

	Protected MustOverride Sub EncodeBody(ByVal format As PacketWriter)

	Protected MustOverride Sub WriteXmlBody(ByVal writer As System.Xml.XmlWriter)

	''' <summary>
	''' constructor
	''' </summary>
	Public Sub New()
	End Sub

	'--- Properties ---
	''' <summary>
	''' the LLRP type number
	''' </summary>
	Public Overrides ReadOnly Property TypeCode() As UInt16
		Get
			Return CUShort(EmbeddedData.ReadInt32(7756))
		End Get
	End Property

	''' <summary>
	''' the total length of the LLRP parameter
	''' </summary>
	Public Overrides ReadOnly Property ValueLength() As UInt16
		Get
			' The fixed part from the embedded table plus the body size the subclass reports.
			Return CUShort(EmbeddedData.ReadInt32(7760) + ContentLength)
		End Get
	End Property

	'--- Methods ---

	Public Shared Sub DecodeHeader(ByVal backing As BigEndianReader, ByRef vendor As UInt32, ByRef subType As UInt32)
		' Fails early when the reader holds fewer bytes than the minimum taken from the embedded
		' table, before any read moves the position.
		If backing.RemainingBytes < EmbeddedData.ReadInt32(7764) Then Throw New System.Exception(StringResources.ReadString(20685))
		Dim start As Long = backing.Position
		Dim length As UInt16
		Dim type As UInt16
		' Type and length are read only to step past them to the vendor and subtype numbers.
		type = backing.ReadUInt16()
		length = backing.ReadUInt16()
		vendor = backing.ReadUInt32()
		subType = backing.ReadUInt32()
		' Rewinding to start makes the call a peek: the reader is left where it was, and the
		' header bytes can be read again by whatever deserializes the element next.
		backing.Position = start
	End Sub

	Public Overrides Function ToString() As String
		' Appends vendor and subtype to the base text through a resource format string.
		Return MyBase.ToString() & String.Format(StringResources.ReadString(20841), VendorId, SubtypeId)

	End Function

	''' <summary>
	''' Builds an EPCData that reads from the reader's current position.
	''' </summary>
	Protected Shared Function CreateDecoder(ByVal backing As BigEndianReader) As EPCData
		Return New EPCData(backing)
	End Function

	''' <summary>
	''' Vendor and then subtype, each as a UInt32, come before the subclass body, the same order in
	''' which DecodeHeader reads them.
	''' </summary>
	Protected Overrides Sub WriteValue(ByVal format As PacketWriter)
		format.Write(VendorId)
		format.Write(SubtypeId)
		EncodeBody(format)
	End Sub

	Protected Overrides Sub WriteXmlValue(ByVal writer As System.Xml.XmlWriter)
		' Both identifiers are boxed as Object for the XML writer, and then the subclass adds its
		' own elements.
		SerializationHelper.WriteElement(writer, StringResources.ReadString(11552), CObj(VendorId))
		SerializationHelper.WriteElement(writer, StringResources.ReadString(20938), CObj(SubtypeId))
		WriteXmlBody(writer)
	End Sub
End Class
