' Base class that frames every message as a header word, a length and a transaction id, followed
' by a body that subclasses supply through the abstract hooks. ReadFrom parses and checks the
' header, then hands the body length to ReadBody. WriteTo and ToBytes write the header and then
' call WriteBody. ToXml and WriteXml wrap WriteXmlBody in an element carrying the command and
' transaction id.
Imports System.IO
Imports System.Text
Imports System.Xml

<DebuggerDisplay("{ToString(),nq}")> _
<CLSCompliant(False)> _
Friend MustInherit Class ProtocolMessage

#Region " Class Data "
	Public Const ProtocolVersion As Byte = 1
	Public Const MaxPayloadSize As UInteger = 10UI

	''' <summary>
	''' Set to embedded defaults by the protected constructor and overwritten by ReadHeader after a
	''' successful parse; WriteHeader packs the first two into the header word.
	''' </summary>
	Protected MessageCategory As Byte
	Protected CommandCode As Byte
	Protected TransactionNumber As UInteger
	Protected Shared ValidateChecksums As Boolean
#End Region

#Region " Abstract Members "
	Public MustOverride ReadOnly Property Name() As String
	Public MustOverride ReadOnly Property ProtocolCode() As UShort
	Public MustOverride ReadOnly Property PayloadSize() As UInteger

	Protected MustOverride Sub ReadBody(ByVal reader As BigEndianReader, ByVal size As UInteger)
	Protected MustOverride Sub WriteBody(ByVal writer As PacketWriter)
	Protected MustOverride Sub WriteXmlBody(ByVal xml As XmlWriter)
#End Region

#Region " Constructors "
	''' <summary>
	''' ReadHeader fills TransactionNumber from the id field, WriteHeader writes it last, and
	''' TransactionId exposes it.
	''' </summary>
	Public Sub New(ByVal messageID As UInteger)
		Me.New()
		TransactionNumber = messageID
	End Sub

	''' <summary>
	''' Also runs before the subclass reader constructors, which call no base constructor
	''' explicitly, so every field has a value before ReadFrom replaces it.
	''' </summary>
	Protected Sub New()
		MessageCategory = CByte(EmbeddedData.ReadInt32(5400))
		CommandCode = CByte(EmbeddedData.ReadInt32(5404))
		TransactionNumber = CUInt(EmbeddedData.ReadInt32(5408))
	End Sub
#End Region

#Region " Public Properties "
	Public ReadOnly Property Command() As Byte
		Get
			Return CommandCode
		End Get
	End Property

	Public ReadOnly Property TotalLength() As UInteger
		Get
			' WriteHeader emits this value as the length field, so PayloadSize must be accurate
			' for the written length to match the bytes that follow.
			Return CUInt(EmbeddedData.ReadInt32(5244)) + PayloadSize
		End Get
	End Property

	Public Property TransactionId() As UInteger
		Get
			Return TransactionNumber
		End Get
		Set(ByVal value As UInteger)
			TransactionNumber = value
		End Set
	End Property

	Public ReadOnly Property RequiresExtendedHeader() As Boolean
		Get
			' When ProtocolCode equals any of three embedded codes, the final flag is returned;
			' every other code gets the flag inside the nested check.
			If ProtocolCode <> EmbeddedData.ReadInt32(5248) Then
				If ProtocolCode <> EmbeddedData.ReadInt32(5252) AndAlso ProtocolCode <> EmbeddedData.ReadInt32(5256) Then
					Return EmbeddedData.ReadInt32(5260) <> 0
				End If
			End If
			Return EmbeddedData.ReadInt32(5264) <> 0
		End Get
	End Property
#End Region

#Region " Serialization "
	Public Sub ReadFrom(ByVal reader As BigEndianReader)
		Dim bodyLength, messageLength As UInteger
		ReadHeader(reader, messageLength)
		' ReadHeader has already consumed the header and left the reader at the body; the body
		' size is the length field minus a fixed embedded amount.
		bodyLength = messageLength - CUInt(EmbeddedData.ReadInt32(5268))
		ReadBody(reader, bodyLength)
	End Sub

	Public Function ToBytes() As Byte()
		Dim writer As New PacketWriter()
		WriteTo(writer)
		Return writer.ToArray()
	End Function

	Public Sub WriteTo(ByVal writer As PacketWriter)
		WriteHeader(writer)
		WriteBody(writer)
	End Sub

	Public Function ToXml() As String
		Dim builder As New StringBuilder()
		Dim xml As XmlWriter
		Dim settings As New XmlWriterSettings()
		settings.Encoding = Encoding.UTF8
		settings.Indent = EmbeddedData.ReadInt32(5272) <> 0
		' StringWriter reports UTF-16 by default, so the wrapper's Encoding override makes
		' XmlWriter declare UTF-8. Close must come before ToString so that buffered output reaches
		' the builder.
		xml = XmlWriter.Create(New EncodedStringWriter(builder, Encoding.UTF8), settings)
		WriteXml(xml)
		xml.Close()
		Return builder.ToString()
	End Function

	Public Sub WriteXml(ByVal xml As XmlWriter)
		xml.WriteStartElement(Name)
		xml.WriteAttributeString(StringResources.ReadString(490), Command.ToString())
		xml.WriteAttributeString(StringResources.ReadString(10230), TransactionId.ToString())
		WriteXmlBody(xml)
		xml.WriteEndElement()
	End Sub

	Public Overrides Function ToString() As String
		Dim format As String = StringResources.ReadString(10249)
		' Both the array size and each slot index come from embedded data, so the format string's
		' placeholders must agree with them.
		Dim args As Object() = New Object(EmbeddedData.ReadInt32(5276) - 1) {}
		args(EmbeddedData.ReadInt32(5280)) = Name
		args(EmbeddedData.ReadInt32(5284)) = Command
		args(EmbeddedData.ReadInt32(5288)) = ProtocolCode
		args(EmbeddedData.ReadInt32(5292)) = TotalLength
		args(EmbeddedData.ReadInt32(5296)) = TransactionId
		Return String.Format(format, args)
	End Function

	Protected Sub ReadHeader(ByVal reader As BigEndianReader, ByRef messageLength As UInteger)
		Dim totalSize, messageId As UInteger
		Dim version As Byte
		Dim header, typeCode As UShort
		Dim commandValue As Byte
		' Captured before the header is read, so the later check against totalSize counts the
		' whole message, header included.
		Dim available As Long = reader.RemainingBytes
		If available < EmbeddedData.ReadInt32(5300) Then
			Throw New Exception(StringResources.ReadString(10300))
		End If
		header = reader.ReadUInt16()
		version = CByte((header >> EmbeddedData.ReadInt32(5304)) And EmbeddedData.ReadInt32(5308))
		If version <> EmbeddedData.ReadInt32(5312) Then
			Dim versionMessage As String = String.Format(StringResources.ReadString(10436), version, EmbeddedData.ReadInt32(5316))
			Throw New Exception(versionMessage)
		End If
		commandValue = CByte((header >> EmbeddedData.ReadInt32(5320)) And EmbeddedData.ReadInt32(5324))
		typeCode = CUShort((header >> EmbeddedData.ReadInt32(5328)) And EmbeddedData.ReadInt32(5332))
		' A message parsed into the wrong subclass fails here instead of misreading its body.
		If typeCode <> ProtocolCode Then
			Dim typeMessage As String = String.Format(StringResources.ReadString(10588), typeCode, ProtocolCode)
			Throw New Exception(typeMessage)
		End If
		totalSize = reader.ReadUInt32()
		If available < totalSize Then
			Dim lengthMessage As String = String.Format(StringResources.ReadString(10705), available, totalSize)
			Throw New Exception(lengthMessage)
		End If
		messageId = reader.ReadUInt32()
		' Fields are assigned only after every check passes, so a header that throws leaves the
		' earlier values in place.
		MessageCategory = version
		CommandCode = commandValue
		TransactionNumber = messageId
		messageLength = totalSize
	End Sub

	Protected Sub WriteHeader(ByVal writer As PacketWriter)
		Dim header As UShort = CUShort(EmbeddedData.ReadInt32(5336))
		' Each field is masked before it is shifted so it stays within its bits; the header word,
		' length and id are written in the order ReadHeader reads them.
		header = header Or CUShort((MessageCategory And EmbeddedData.ReadInt32(5340)) << EmbeddedData.ReadInt32(5344))
		header = header Or CUShort((CommandCode And EmbeddedData.ReadInt32(5348)) << EmbeddedData.ReadInt32(5352))
		header = header Or CUShort((ProtocolCode And EmbeddedData.ReadInt32(5356)) << EmbeddedData.ReadInt32(5360))
		writer.Write(header)
		writer.Write(TotalLength)
		writer.Write(TransactionNumber)
	End Sub

	Protected Friend Shared Function ReadFlags(ByVal reader As BigEndianReader) As UShort
		' Peeks, so the position is unchanged and the header can still be read in full afterwards.
		Dim value As UShort = reader.PeekUInt16()
		Dim flags As UShort = CUShort((value And EmbeddedData.ReadInt32(5364)) >> EmbeddedData.ReadInt32(5368))
		Return flags
	End Function

	''' <summary>
	''' Reads the header without checking version, type or length, and restores Position, so a
	''' caller can inspect a header and then pass the same reader to a reader constructor. Only
	''' input that is too short throws.
	''' </summary>
	Protected Friend Shared Sub ReadHeaderFields(ByVal reader As BigEndianReader, ByRef version As Byte, ByRef cmd As Byte, ByRef typeCode As UShort, ByRef msgLength As UInteger, ByRef msgId As UInteger)
		If reader.RemainingBytes < EmbeddedData.ReadInt32(5372) Then
			Throw New Exception(StringResources.ReadString(10300))
		End If
		Dim header As UShort
		Dim startPosition As Long = reader.Position
		header = reader.ReadUInt16()
		version = CByte((header >> EmbeddedData.ReadInt32(5376)) And EmbeddedData.ReadInt32(5380))
		cmd = CByte((header >> EmbeddedData.ReadInt32(5384)) And EmbeddedData.ReadInt32(5388))
		typeCode = CUShort((header >> EmbeddedData.ReadInt32(5392)) And EmbeddedData.ReadInt32(5396))
		msgLength = reader.ReadUInt32()
		msgId = reader.ReadUInt32()
		reader.Position = startPosition
	End Sub

	Protected Friend Shared Function ReadList(ByVal reader As BigEndianReader, ByVal maxLength As Long) As List(Of ProtocolElement)
		Return CollectionReader.ReadElements(reader, maxLength)
	End Function
#End Region

	Private NotInheritable Class EncodedStringWriter
		Inherits StringWriter

		Private encodingValue As Encoding

		Public Sub New(ByVal builder As StringBuilder, ByVal textEncoding As Encoding)
			MyBase.New(builder)
			encodingValue = textEncoding
		End Sub

		Public Overrides ReadOnly Property Encoding() As Encoding
			Get
				Return encodingValue
			End Get
		End Property
	End Class

End Class
