' Defines four parameter messages derived from CommandMessage, each with three forms: a binary
' body read by DecodeBody, a binary body written by EncodeBody, and XML elements written by
' WriteXmlBody. The public fields are filled either by the constructors or by passing a
' BigEndianReader to the inherited Deserialize. Name, SubtypeId and ContentLength are not literals
' but are looked up at run time from StringResources and EmbeddedData by numeric key. The binary
' bodies carry no field tags, so fields must be read and written in the same order for a message
' to round-trip.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.Security.Permissions
Imports System.Xml


#Region " Parameters "

''' <summary>
''' Holds a 32-bit capacity and one flags byte. Five booleans come from single bits of that byte,
''' and a shifted, masked part of the same byte is kept in Extension so that EncodeBody can write
''' those bits back.
''' </summary>
Friend NotInheritable Class MotoC1G2LlrpCapabilities
	Inherits CommandMessage

	Protected Friend Const TypeName As String = "MotoC1G2LLRPCapabilities"
	Protected Friend Const TypeNumber As UInteger = 400UI

	Public Capacity As UInteger
	Public CanSelect As Boolean
	Public CanWrite As Boolean
	Public CanKill As Boolean
	Public CanLock As Boolean
	Public CanBlockWrite As Boolean
	Public Extension As Byte

	Public Sub New()
	End Sub
	''' <summary>
	''' Capacity and Extension are not set here and stay zero.
	''' </summary>
	Public Sub New(ByVal canSelect As Boolean, ByVal canWrite As Boolean, ByVal canKill As Boolean, ByVal canLock As Boolean, ByVal canBlockWrite As Boolean)
		Me.CanSelect = canSelect
		Me.CanWrite = canWrite
		Me.CanKill = canKill
		Me.CanLock = canLock
		Me.CanBlockWrite = canBlockWrite
	End Sub
	Protected Friend Sub New(ByVal reader As BigEndianReader)
		Me.Deserialize(reader)
	End Sub

	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(34622)
		End Get
	End Property

	Public Overrides ReadOnly Property SubtypeId() As UInteger
		Get
			Return CUInt(EmbeddedData.ReadInt32(17056))
		End Get
	End Property

	Public Overrides ReadOnly Property ContentLength() As UShort
		Get
			Return CUShort(EmbeddedData.ReadInt32(17060))
		End Get
	End Property

	''' <summary>
	''' Reads a four-byte UInt32 followed by a single byte, five bytes in all.
	''' </summary>
	Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
		Me.Capacity = reader.ReadUInt32()
		Dim e As Byte = reader.ReadByte()

		' Each flag is tested at a bit index read from EmbeddedData. The decode indexes use
		' different keys from the ones EncodeBody uses, so the two sets of stored values must
		' agree for a value to survive a decode and re-encode.
		Me.CanSelect = SerializationHelper.IsBitSet(e, EmbeddedData.ReadInt32(17064))
		Me.CanWrite = SerializationHelper.IsBitSet(e, EmbeddedData.ReadInt32(17068))
		Me.CanKill = SerializationHelper.IsBitSet(e, EmbeddedData.ReadInt32(17072))
		Me.CanLock = SerializationHelper.IsBitSet(e, EmbeddedData.ReadInt32(17076))
		Me.CanBlockWrite = SerializationHelper.IsBitSet(e, EmbeddedData.ReadInt32(17080))

		'
		'*** Extension Fields
		'
		Me.Extension = CByte((CInt(e) >> EmbeddedData.ReadInt32(17084)) And EmbeddedData.ReadInt32(17088))
	End Sub

	Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
		writer.Write(Me.Capacity)
		Dim e As Byte

		' The byte starts from a stored value masked to its low eight bits, so this CByte always
		' receives a value from 0 to 255 before SetBit updates e for each flag.
		e = CByte(EmbeddedData.ReadInt32(17092) And &HFF)

		SerializationHelper.SetBit(e, EmbeddedData.ReadInt32(17096), Me.CanSelect)
		SerializationHelper.SetBit(e, EmbeddedData.ReadInt32(17100), Me.CanWrite)
		SerializationHelper.SetBit(e, EmbeddedData.ReadInt32(17104), Me.CanKill)
		SerializationHelper.SetBit(e, EmbeddedData.ReadInt32(17108), Me.CanLock)
		SerializationHelper.SetBit(e, EmbeddedData.ReadInt32(17112), Me.CanBlockWrite)
		' Extension is masked before it is shifted and then combined with Or, so flag bits already
		' placed in e are left set.
		e = e Or CByte((Me.Extension And EmbeddedData.ReadInt32(17116)) << EmbeddedData.ReadInt32(17120))
		writer.Write(e)
	End Sub

	''' <summary>
	''' Writes only the capacity and the five flags; Extension has no XML element.
	''' </summary>
	Protected Overrides Sub WriteXmlBody(ByVal writer As XmlWriter)
		SerializationHelper.WriteElement(writer, StringResources.ReadString(490), CObj(Me.Capacity))
		SerializationHelper.WriteElement(writer, StringResources.ReadString(36967), Me.CanSelect)
		SerializationHelper.WriteElement(writer, StringResources.ReadString(37016), Me.CanWrite)
		SerializationHelper.WriteElement(writer, StringResources.ReadString(37073), Me.CanKill)
		SerializationHelper.WriteElement(writer, StringResources.ReadString(37152), Me.CanLock)
		SerializationHelper.WriteElement(writer, StringResources.ReadString(37207), Me.CanBlockWrite)
	End Sub

End Class

''' <summary>
''' Carries two 16-bit words, PcBits first and then XpcBits. They are four bytes on the wire and
''' appear in that same order in the binary body and in XML.
''' </summary>
Friend NotInheritable Class C1G2ExtendedPc
	Inherits CommandMessage

	Protected Friend Const TypeName As String = "MotoC1G2ExtendedPC"
	Protected Friend Const TypeNumber As UInteger = 450UI

	Public PcBits As UShort
	Public XpcBits As UShort

	Public Sub New()
	End Sub
	Protected Friend Sub New(ByVal reader As BigEndianReader)
		Me.Deserialize(reader)
	End Sub

	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(34671)
		End Get
	End Property

	Public Overrides ReadOnly Property SubtypeId() As UInteger
		Get
			Return CUInt(EmbeddedData.ReadInt32(17124))
		End Get
	End Property

	Public Overrides ReadOnly Property ContentLength() As UShort
		Get
			Return CUShort(EmbeddedData.ReadInt32(17128))
		End Get
	End Property

	''' <summary>
	''' Reads exactly two UInt16 values, in the order EncodeBody writes them.
	''' </summary>
	Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
		Me.PcBits = reader.ReadUInt16()
		Me.XpcBits = reader.ReadUInt16()
	End Sub

	Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
		writer.Write(Me.PcBits)
		writer.Write(Me.XpcBits)
	End Sub

	Protected Overrides Sub WriteXmlBody(ByVal writer As XmlWriter)
		SerializationHelper.WriteElement(writer, StringResources.ReadString(37270), CObj(Me.PcBits))
		SerializationHelper.WriteElement(writer, StringResources.ReadString(37279), CObj(Me.XpcBits))
	End Sub

End Class

''' <summary>
''' Carries a 16-bit handle, a 32-bit timeout and a one-byte PowerLevel, seven bytes in all, in that
''' order.
''' </summary>
Friend NotInheritable Class C1G2Recommission
	Inherits CommandMessage

	Protected Friend Const TypeName As String = "MotoC1G2Recommission"
	Protected Friend Const TypeNumber As UInteger = 451UI

	Public Handle As UShort
	Public Timeout As UInteger
	Public Mode As PowerLevel

	Public Sub New()
	End Sub
	Public Sub New(ByVal handle As UShort, ByVal timeout As UInteger, ByVal mode As PowerLevel)
		Me.Handle = handle
		Me.Timeout = timeout
		Me.Mode = mode
	End Sub
	Protected Friend Sub New(ByVal reader As BigEndianReader)
		Me.Deserialize(reader)
	End Sub

	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(34708)
		End Get
	End Property

	Public Overrides ReadOnly Property SubtypeId() As UInteger
		Get
			Return CUInt(EmbeddedData.ReadInt32(17132))
		End Get
	End Property

	Public Overrides ReadOnly Property ContentLength() As UShort
		Get
			Return CUShort(EmbeddedData.ReadInt32(17136))
		End Get
	End Property

	Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
		Me.Handle = reader.ReadUInt16()
		Me.Timeout = reader.ReadUInt32()
		' Converting the byte to PowerLevel does not check it against the enum's named values, so
		' an unlisted byte is kept as it is.
		Me.Mode = CType(reader.ReadByte(), PowerLevel)
	End Sub

	Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
		writer.Write(Me.Handle)
		writer.Write(Me.Timeout)
		writer.Write(CByte(Me.Mode))
	End Sub

	Protected Overrides Sub WriteXmlBody(ByVal writer As XmlWriter)
		' This element name key is also used for Handle in C1G2RecommissionOpSpecResult, so both
		' classes write the handle under the same element name.
		SerializationHelper.WriteElement(writer, StringResources.ReadString(14328), CObj(Me.Handle))
		SerializationHelper.WriteElement(writer, StringResources.ReadString(21789), CObj(Me.Timeout))
		' Converting Mode to [Enum] makes the call use the enum overload of WriteElement.
		SerializationHelper.WriteElement(writer, StringResources.ReadString(37288), CType(Me.Mode, [Enum]))
	End Sub

End Class

''' <summary>
''' Reports a one-byte result code typed as MemoryBank, followed by a 16-bit handle, three bytes in
''' all. The result byte comes before the handle, the reverse of the field order in
''' C1G2Recommission.
''' </summary>
Friend NotInheritable Class C1G2RecommissionOpSpecResult
	Inherits CommandMessage

	Protected Friend Const TypeName As String = "MotoC1G2RecommissionOpSpecResult"
	Protected Friend Const TypeNumber As UInteger = 452UI

	Public ResultCode As MemoryBank
	Public Handle As UShort

	Public Sub New()
	End Sub
	Protected Friend Sub New(ByVal reader As BigEndianReader)
		Me.Deserialize(reader)
	End Sub

	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(34749)
		End Get
	End Property

	Public Overrides ReadOnly Property SubtypeId() As UInteger
		Get
			Return CUInt(EmbeddedData.ReadInt32(17140))
		End Get
	End Property

	Public Overrides ReadOnly Property ContentLength() As UShort
		Get
			Return CUShort(EmbeddedData.ReadInt32(17144))
		End Get
	End Property

	''' <summary>
	''' The result byte is cast to MemoryBank without checking its range, and Handle is read
	''' immediately after it.
	''' </summary>
	Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
		Me.ResultCode = CType(reader.ReadByte(), MemoryBank)
		Me.Handle = reader.ReadUInt16()
	End Sub

	Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
		writer.Write(CByte(Me.ResultCode))
		writer.Write(Me.Handle)
	End Sub

	Protected Overrides Sub WriteXmlBody(ByVal writer As XmlWriter)
		SerializationHelper.WriteElement(writer, StringResources.ReadString(21945), CType(Me.ResultCode, [Enum]))
		SerializationHelper.WriteElement(writer, StringResources.ReadString(14328), CObj(Me.Handle))
	End Sub

End Class

#End Region
