''' <summary>
''' Defines four protocol elements derived from WideElement that move between a big-endian binary
''' form, live objects and XML. Each class supplies its name, type code and value length, reads its
''' fields in ReadValue, writes them back in the same order in WriteValue, and emits its readable
''' fields in WriteXmlValue. Boolean flags share a packed byte or word with reserved bits, and every
''' bit position, mask, shift and starting value comes from EmbeddedData, so the read-side and
''' write-side entries must agree for a value to round-trip. The two list-bearing elements size
''' their nested parameter list from whatever length remains after their fixed fields.
''' </summary>
Friend NotInheritable Class GpiPortCurrentState
    Inherits WideElement

    Protected Friend Const NameText As String = "GPIPortCurrentState"
    Protected Friend Const TypeNumberValue As UShort = 225
    Public PortNumber As UShort
    Public Config As Boolean
    ''' <summary>
    ''' Holds the bits of the packed byte above the Config flag, so a read followed by a write hands
    ''' them back; only the masked part is ever written.
    ''' </summary>
    Public Reserved As Byte
    Public State As GpiState

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reserved is not a parameter, so it stays zero here and adds no bits when written.
    ''' </summary>
    Public Sub New( _
        ByVal PortNumber As UShort, _
        ByVal Config As Boolean, _
        ByVal State As GpiState _
        )
        MyClass.New()
        Me.PortNumber = PortNumber
        Me.Config = Config
        Me.State = State
    End Sub

    ''' <summary>
    ''' Bypasses the parameterless constructor and hands the reader to the inherited Deserialize, so
    ''' every field is filled from the stream.
    ''' </summary>
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13399)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            ' The type code and length come from EmbeddedData, not from the TypeNumberValue
            ' constant above.
            Return CUShort(EmbeddedData.ReadInt32(7172))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' Fixed length, because every field has a fixed width: a UInt16 followed by two single
            ' bytes.
            Return CUShort(EmbeddedData.ReadInt32(7176))
        End Get
    End Property

    ''' <summary>
    ''' Wire order is port number, one packed byte, then the state byte, and WriteValue emits the
    ''' same sequence; dataLengthWords goes unused because the layout is fixed.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal dataLengthWords As UShort)
        Me.PortNumber = reader.ReadUInt16()
        Dim b0 As Byte = reader.ReadByte()
        ' Config is a single bit of b0 at the position held in EmbeddedData, and the same byte
        ' also supplies Reserved.
        Me.Config = SerializationHelper.IsBitSet(b0, EmbeddedData.ReadInt32(7180))
        ' In VB the shift binds tighter than And, so this evaluates as (b0 >> shift) And mask,
        ' which leaves Reserved right-aligned.
        Me.Reserved = CByte(b0 >> EmbeddedData.ReadInt32(7184) And EmbeddedData.ReadInt32(7188))
        ' The cast does not check the byte against GpiState's named members, so an unlisted value
        ' is kept as its number.
        Me.State = CType(reader.ReadByte(), GpiState)
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        writer.Write(PortNumber)
        ' The byte starts from a value stored in EmbeddedData, and the Config bit and shifted
        ' Reserved bits are then merged into it.
        Dim b0 As Byte = EmbeddedData.ReadInt32(7192)
        SerializationHelper.SetBit(b0, EmbeddedData.ReadInt32(7196), Config)
        ' Reserved is masked before it is shifted, so any bits above the mask are dropped instead
        ' of written.
        b0 = b0 Or CByte((Reserved And EmbeddedData.ReadInt32(7200)) << EmbeddedData.ReadInt32(7204))
        writer.Write(b0)
        writer.Write(CByte(State))
    End Sub

    ''' <summary>
    ''' Only PortNumber, Config and State reach the XML, under element names taken from
    ''' StringResources, and Reserved is left out.
    ''' </summary>
    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As Xml.XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(11249), CObj(PortNumber))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19678), Config)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19697), DirectCast(State, System.Enum))
    End Sub
End Class

''' <summary>
''' Carries one packed byte holding a HoldUponReconnect flag plus reserved bits, laid out like the
''' GPI byte above.
''' </summary>
Friend NotInheritable Class EventsAndReports
    Inherits WideElement

    Protected Friend Const NameText As String = "EventsAndReports"
    Protected Friend Const TypeNumberValue As UShort = 226
    Public HoldUponReconnect As Boolean
    Public Reserved As Byte

    Public Sub New()
    End Sub

    Public Sub New( _
        ByVal HoldUponReconnect As Boolean _
        )
        MyClass.New()
        Me.HoldUponReconnect = HoldUponReconnect
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13438)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7208))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7212))
        End Get
    End Property

    ''' <summary>
    ''' The single byte supplies both fields: one flag bit, then the reserved bits shifted down and
    ''' masked.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal dataLengthWords As UShort)
        Dim b0 As Byte = reader.ReadByte()
        Me.HoldUponReconnect = SerializationHelper.IsBitSet(b0, EmbeddedData.ReadInt32(7216))
        Me.Reserved = CByte(b0 >> EmbeddedData.ReadInt32(7220) And EmbeddedData.ReadInt32(7224))
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        ' Mirrors ReadValue through its own EmbeddedData entries for the start value, bit
        ' position, mask and shift, and these must match the read side.
        Dim b0 As Byte = EmbeddedData.ReadInt32(7228)
        SerializationHelper.SetBit(b0, EmbeddedData.ReadInt32(7232), HoldUponReconnect)
        b0 = b0 Or CByte((Reserved And EmbeddedData.ReadInt32(7236)) << EmbeddedData.ReadInt32(7240))
        writer.Write(b0)
    End Sub

    ''' <summary>
    ''' Only the flag is written to XML, and Reserved is omitted.
    ''' </summary>
    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As Xml.XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19714), HoldUponReconnect)
    End Sub
End Class

''' <summary>
''' Pairs a report trigger and a count with an open-ended list of nested parameters.
''' </summary>
Friend NotInheritable Class RoReportSpec
    Inherits WideElement

    Protected Friend Const NameText As String = "ROReportSpec"
    Protected Friend Const TypeNumberValue As UShort = 237
    Public ReportTrigger As RoReportTriggerType
    Public ReportCount As UShort
    Public Parameters As Generic.List(Of ProtocolElement)

    ''' <summary>
    ''' New() leaves Parameters as an empty, non-null list, so ValueLength and WriteValue can run on
    ''' a fresh object; the reader constructor instead takes its list from ReadValue.
    ''' </summary>
    Public Sub New()
        Parameters = New Generic.List(Of ProtocolElement)
    End Sub

    Public Sub New( _
        ByVal ReportTrigger As RoReportTriggerType, _
        ByVal ReportCount As UShort _
        )
        MyClass.New()
        Me.ReportTrigger = ReportTrigger
        Me.ReportCount = ReportCount
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13471)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7244))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' The fixed part from EmbeddedData is added to the serialized size of the nested
            ' parameters, so the length grows as Parameters grows; CUShort throws if the sum
            ' leaves the UShort range.
            Return CUShort(EmbeddedData.ReadInt32(7248) + SerializationHelper.GetSerializedLength(Parameters))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal dataLengthWords As UShort)
        ' Position is captured before the fixed fields so the amount they consume can be measured
        ' instead of assumed.
        Dim startDataCount As Long = reader.Position
        ReportTrigger = CType(reader.ReadByte(), RoReportTriggerType)
        ReportCount = reader.ReadUInt16()
        ' Whatever dataLengthWords leaves after the fixed fields belongs to the list; for example,
        ' 12 less the 3 that the trigger byte and count UInt16 advance Position by leaves 9.
        Dim tagInfoWordLength As UShort = CUShort(dataLengthWords - CUShort(reader.Position - startDataCount))
        ' Everything left is parsed by CollectionReader as a sequence of nested elements.
        Parameters = CollectionReader.ReadElements(reader, CLng(tagInfoWordLength))
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        ' The write order matches the read order: trigger byte, count, then the list.
        writer.Write(CByte(ReportTrigger))
        writer.Write(ReportCount)
        writer.Write(Parameters)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As Xml.XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19781), DirectCast(ReportTrigger, System.Enum))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19236), CObj(ReportCount))
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(11057), Parameters)
    End Sub
End Class

''' <summary>
''' A UInt16 of ten enable flags plus reserved bits, followed by nested parameters.
''' </summary>
Friend NotInheritable Class TagReportContentSelector
    Inherits WideElement

    Protected Friend Const NameText As String = "TagReportContentSelector"
    Protected Friend Const TypeNumberValue As UShort = 238
    Public EnableRoSpecId As Boolean
    Public EnableSpecIndex As Boolean
    Public EnableInventoryParameterSpecId As Boolean
    Public EnableAntennaId As Boolean
    Public EnableChannelIndex As Boolean
    Public EnablePeakRssi As Boolean
    Public EnableFirstSeenTimestamp As Boolean
    Public EnableLastSeenTimestamp As Boolean
    Public EnableTagSeenCount As Boolean
    Public EnableAccessSpecId As Boolean

    Public Reserved As UShort
    Public Parameters As Generic.List(Of ProtocolElement)

    ''' <summary>
    ''' As in RoReportSpec, only this constructor creates the empty list, and the reader constructor
    ''' gets its list from ReadValue.
    ''' </summary>
    Public Sub New()
        Parameters = New Generic.List(Of ProtocolElement)
    End Sub

    Protected Friend Sub New(ByVal reader As BigEndianReader)
        Deserialize(reader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(13496)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7252))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(7256) + SerializationHelper.GetSerializedLength(Parameters))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal reader As BigEndianReader, ByVal dataLengthWords As UShort)
        Dim startDataCount As Long = reader.Position
        ' All ten flags and Reserved come from this one word, each flag at the bit position held
        ' in its own EmbeddedData entry.
        Dim b0 As UShort = reader.ReadUInt16()
        Me.EnableRoSpecId = SerializationHelper.IsBitSet(b0, EmbeddedData.ReadInt32(7260))
        Me.EnableSpecIndex = SerializationHelper.IsBitSet(b0, EmbeddedData.ReadInt32(7264))
        Me.EnableInventoryParameterSpecId = SerializationHelper.IsBitSet(b0, EmbeddedData.ReadInt32(7268))
        Me.EnableAntennaId = SerializationHelper.IsBitSet(b0, EmbeddedData.ReadInt32(7272))
        Me.EnableChannelIndex = SerializationHelper.IsBitSet(b0, EmbeddedData.ReadInt32(7276))
        Me.EnablePeakRssi = SerializationHelper.IsBitSet(b0, EmbeddedData.ReadInt32(7280))
        Me.EnableFirstSeenTimestamp = SerializationHelper.IsBitSet(b0, EmbeddedData.ReadInt32(7284))
        Me.EnableLastSeenTimestamp = SerializationHelper.IsBitSet(b0, EmbeddedData.ReadInt32(7288))
        Me.EnableTagSeenCount = SerializationHelper.IsBitSet(b0, EmbeddedData.ReadInt32(7292))
        Me.EnableAccessSpecId = SerializationHelper.IsBitSet(b0, EmbeddedData.ReadInt32(7296))

        ' This evaluates as (b0 >> shift) And mask, which leaves the reserved bits right-aligned.
        Me.Reserved = CUShort(b0 >> EmbeddedData.ReadInt32(7300) And EmbeddedData.ReadInt32(7304))
        ' The list length is what remains after the flag word; for example, 10 less the 2 that
        ' ReadUInt16 advanced leaves 8.
        Dim fieldListWordLength As UShort = CUShort(dataLengthWords - CUShort(reader.Position - startDataCount))
        Parameters = CollectionReader.ReadElements(reader, CLng(fieldListWordLength))
    End Sub

    Protected Overrides Sub WriteValue(ByVal writer As PacketWriter)
        ' The write side reads its bit positions from a separate run of EmbeddedData entries in
        ' the same flag order as the read side, so changing one run without the other breaks
        ' round-tripping.
        Dim b0 As UShort = EmbeddedData.ReadInt32(7308)
        SerializationHelper.SetBit(b0, EmbeddedData.ReadInt32(7312), Me.EnableRoSpecId)
        SerializationHelper.SetBit(b0, EmbeddedData.ReadInt32(7316), Me.EnableSpecIndex)
        SerializationHelper.SetBit(b0, EmbeddedData.ReadInt32(7320), Me.EnableInventoryParameterSpecId)
        SerializationHelper.SetBit(b0, EmbeddedData.ReadInt32(7324), Me.EnableAntennaId)
        SerializationHelper.SetBit(b0, EmbeddedData.ReadInt32(7328), Me.EnableChannelIndex)
        SerializationHelper.SetBit(b0, EmbeddedData.ReadInt32(7332), Me.EnablePeakRssi)
        SerializationHelper.SetBit(b0, EmbeddedData.ReadInt32(7336), Me.EnableFirstSeenTimestamp)
        SerializationHelper.SetBit(b0, EmbeddedData.ReadInt32(7340), Me.EnableLastSeenTimestamp)
        SerializationHelper.SetBit(b0, EmbeddedData.ReadInt32(7344), Me.EnableTagSeenCount)
        SerializationHelper.SetBit(b0, EmbeddedData.ReadInt32(7348), Me.EnableAccessSpecId)

        ' Reserved is masked and then shifted into the upper bits; it is ORed in last so it cannot
        ' clear any flag that is already set.
        b0 = b0 Or CUShort((Reserved And EmbeddedData.ReadInt32(7352)) << EmbeddedData.ReadInt32(7356))
        writer.Write(b0)

        writer.Write(Parameters)
    End Sub

    ''' <summary>
    ''' The XML lists the ten flags and the nested parameters, and Reserved is left out.
    ''' </summary>
    Protected Overrides Sub WriteXmlValue(ByVal xmlWriter As Xml.XmlWriter)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19812), EnableRoSpecId)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19841), EnableSpecIndex)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19872), EnableInventoryParameterSpecId)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19933), EnableAntennaId)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(19964), EnableChannelIndex)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20001), EnablePeakRssi)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20030), EnableFirstSeenTimestamp)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20079), EnableLastSeenTimestamp)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20126), EnableTagSeenCount)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(20163), EnableAccessSpecId)
        SerializationHelper.WriteElement(xmlWriter, StringResources.ReadString(11057), Parameters)
    End Sub
End Class
