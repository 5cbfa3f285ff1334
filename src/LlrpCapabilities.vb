''' <summary>
''' Holds a set of capability flags and numeric limits as one fixed-size parameter, and converts it
''' to and from a big-endian byte stream and XML. ReadValue and WriteValue walk the same field
''' order: one flag byte carrying five booleans and ReservedBits, a one-byte priority level, a
''' two-byte timeout, then five four-byte counts. ValueLength returns a value read from EmbeddedData
''' instead of summing the fields, so any change to the field layout must be made in ReadValue,
''' WriteValue and that stored length together. The XML form lists every field except ReservedBits.
''' </summary>
Friend NotInheritable Class LlrpCapabilities
    Inherits WideElement

    Protected Friend Const TypeName As String = "LLRPCapabilities"
    Protected Friend Const TypeNumber As UShort = 142 '-- TYPE = 142 

    ''' <summary>
    ''' The five flags share one byte on the wire, each at its own bit position taken from
    ''' EmbeddedData.
    ''' </summary>
    Public CanDoRfSurvey As Boolean
    Public CanReportBufferFillWarning As Boolean
    Public SupportsClientRequestOpSpecs As Boolean
    Public CanDoTagInventoryStateAwareSingulation As Boolean
    Public SupportsEventAndReportHolding As Boolean
    ''' <summary>
    ''' Remaining bits of the flag byte, kept so WriteValue can OR them back in after masking.
    ''' </summary>
    Public ReservedBits As Byte
    Public MaxPriorityLevelSupported As Byte
    Public ClientRequestOpSpecTimeout As UShort
    Public MaxNumRoSpecs As UInteger
    Public MaxNumSpecsPerRoSpec As UInteger
    Public MaxNumInventorySpecsPerAiSpec As UInteger
    Public MaxNumAccessSpecs As UInteger
    Public MaxNumOpSpecsPerAccessSpec As UInteger

    Sub New()
        'Nothing
    End Sub
    ''' <summary>
    ''' Fields are filled only through the inherited Deserialize; the parameterless constructor
    ''' leaves every field at its default of False or zero.
    ''' </summary>
    Protected Friend Sub New(ByVal objBF As BigEndianReader)
        Me.Deserialize(objBF)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12360)
        End Get
    End Property

    Public Overrides ReadOnly Property TypeCode() As UShort
        Get
            Return CUShort(EmbeddedData.ReadInt32(6688))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UShort
        Get
            ' The length does not depend on the field values, because every field has a fixed
            ' width.
            Return CUShort(EmbeddedData.ReadInt32(6692))
        End Get
    End Property

    ''' <summary>
    ''' lengthSent is not consulted; the bytes are read strictly in order: one byte, one byte, two
    ''' bytes, then five four-byte values.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal objBF As BigEndianReader, ByVal lengthSent As UShort)
        ' All five flags and ReservedBits come from this single byte, so it is read once and then
        ' tested bit by bit.
        Dim value As Byte = objBF.ReadByte()
        CanDoRfSurvey = SerializationHelper.IsBitSet(value, EmbeddedData.ReadInt32(6696))
        CanReportBufferFillWarning = SerializationHelper.IsBitSet(value, EmbeddedData.ReadInt32(6700))
        SupportsClientRequestOpSpecs = SerializationHelper.IsBitSet(value, EmbeddedData.ReadInt32(6704))
        CanDoTagInventoryStateAwareSingulation = SerializationHelper.IsBitSet(value, EmbeddedData.ReadInt32(6708))
        SupportsEventAndReportHolding = SerializationHelper.IsBitSet(value, EmbeddedData.ReadInt32(6712))
        ' Shift right, then mask; WriteValue masks and then shifts left with its own constants,
        ' and both pairs must agree for ReservedBits to come back unchanged.
        ReservedBits = CByte((value >> EmbeddedData.ReadInt32(6716)) And EmbeddedData.ReadInt32(6720))
        MaxPriorityLevelSupported = objBF.ReadByte()
        ClientRequestOpSpecTimeout = objBF.ReadUInt16()
        MaxNumRoSpecs = objBF.ReadUInt32()
        MaxNumSpecsPerRoSpec = objBF.ReadUInt32()
        MaxNumInventorySpecsPerAiSpec = objBF.ReadUInt32()
        MaxNumAccessSpecs = objBF.ReadUInt32()
        MaxNumOpSpecsPerAccessSpec = objBF.ReadUInt32()
    End Sub

    Protected Overrides Sub WriteValue(ByVal objOP As PacketWriter)
        ' The starting byte comes from EmbeddedData, and each SetBit call then applies one flag at
        ' its own position.
        Dim value As Byte = CByte(EmbeddedData.ReadInt32(6724))
        Call SerializationHelper.SetBit(value, EmbeddedData.ReadInt32(6728), CanDoRfSurvey)
        Call SerializationHelper.SetBit(value, EmbeddedData.ReadInt32(6732), CanReportBufferFillWarning)
        Call SerializationHelper.SetBit(value, EmbeddedData.ReadInt32(6736), SupportsClientRequestOpSpecs)
        Call SerializationHelper.SetBit(value, EmbeddedData.ReadInt32(6740), CanDoTagInventoryStateAwareSingulation)
        Call SerializationHelper.SetBit(value, EmbeddedData.ReadInt32(6744), SupportsEventAndReportHolding)
        ' ReservedBits is masked before the shift and then ORed in, so it only adds bits on top of
        ' the flags already placed.
        value = value Or CByte((ReservedBits And EmbeddedData.ReadInt32(6748)) << EmbeddedData.ReadInt32(6752))
        ' The write order must mirror ReadValue exactly, because the reader separates the fields
        ' by position alone.
        objOP.Write(value) '-- 1st bit field
        objOP.Write(MaxPriorityLevelSupported) '-- 1 byte
        objOP.Write(ClientRequestOpSpecTimeout) '-- 2 bytes
        objOP.Write(MaxNumRoSpecs) '-- 4 bytes
        objOP.Write(MaxNumSpecsPerRoSpec) '-- 4 bytes
        objOP.Write(MaxNumInventorySpecsPerAiSpec) '-- 4 bytes
        objOP.Write(MaxNumAccessSpecs) '-- 4 bytes
        objOP.Write(MaxNumOpSpecsPerAccessSpec) '-- 4 bytes
    End Sub

    ''' <summary>
    ''' ReservedBits is left out of the XML form; the other fields are written in wire order.
    ''' </summary>
    Protected Overrides Sub WriteXmlValue(ByVal XW As System.Xml.XmlWriter)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(17972), CanDoRfSurvey)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(17999), CanReportBufferFillWarning)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(18052), SupportsClientRequestOpSpecs)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(18107), CanDoTagInventoryStateAwareSingulation)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(18184), SupportsEventAndReportHolding)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(18243), MaxPriorityLevelSupported)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(18272), ClientRequestOpSpecTimeout)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(18325), MaxNumRoSpecs)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(18352), MaxNumSpecsPerRoSpec)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(18393), MaxNumInventorySpecsPerAiSpec)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(18470), MaxNumAccessSpecs)
        Call SerializationHelper.WriteElement(XW, StringResources.ReadString(18505), MaxNumOpSpecsPerAccessSpec)
    End Sub

End Class
