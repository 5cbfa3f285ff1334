''' <summary>
''' Carries a list of unsigned 16-bit values, moving it between a binary body and an XML element.
''' The list layout is delegated: ReadUInt16List, PacketWriter.Write and
''' SerializationHelper.GetSerializedLength must all agree on the same format.
''' </summary>
Friend NotInheritable Class RadioDutyCycleTable
	Inherits CommandMessage

#Region "Fields"
	Protected Friend Const ElementName As String = "MotoRadioDutyCycleTable"
	Protected Friend Const ElementId As UInteger = 503
	''' <summary>
	''' Empty after the parameterless constructor and replaced by DecodeBody.
	''' </summary>
	Public Cycles As System.Collections.Generic.List(Of UShort)
#End Region

#Region "Constructors"
	Public Sub New()
		Me.Cycles = New System.Collections.Generic.List(Of UShort)
	End Sub

	Protected Friend Sub New(ByVal reader As BigEndianReader)
		Me.Deserialize(reader)
	End Sub
#End Region

#Region "Properties"
	Public Overrides ReadOnly Property Name() As String
		Get
			Return StringResources.ReadString(33984)
		End Get
	End Property

	Public Overrides ReadOnly Property SubtypeId() As UInteger
		Get
			Return CUInt(EmbeddedData.ReadInt32(16764))
		End Get
	End Property

	Public Overrides ReadOnly Property ContentLength() As UShort
		Get
			' No fixed part is added, so the body is exactly the list's serialized size.
			Return SerializationHelper.GetSerializedLength(Me.Cycles)
		End Get
	End Property
#End Region

#Region "Methods"
	Protected Overrides Sub DecodeBody(ByVal reader As BigEndianReader, ByVal length As UShort)
		Me.Cycles = New System.Collections.Generic.List(Of UShort)()
		' The length argument is not used here; ReadUInt16List decides how many values to read.
		Me.Cycles = reader.ReadUInt16List()
	End Sub

	Protected Overrides Sub EncodeBody(ByVal writer As PacketWriter)
		writer.Write(Me.Cycles)
	End Sub

	Protected Overrides Sub WriteXmlBody(ByVal xmlWriter As Xml.XmlWriter)
		' The last argument is Nothing typed as String, which fixes which WriteElement overload
		' the compiler picks.
		SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(36149), Me.Cycles, CType(Nothing, String))
	End Sub
#End Region

End Class
