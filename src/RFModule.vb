' Defines five wire parameters, each a WideElement subclass that maps public fields to and from a
' big-endian binary stream and to XML. Each class follows the same pattern. A parameterless
' constructor builds a value to send, and a reader constructor passes the stream to the base
' Deserialize. ReadValue and WriteValue must handle the fields in the same order, ValueLength
' reports the byte size WriteValue produces, and WriteXmlValue gives a readable dump. Name,
' TypeCode and fixed sizes are looked up in the StringResources and EmbeddedData tables; the
' ElementName and TypeNumber constants are not read by these properties.
Option Strict On
Imports System.Xml

#Region " New LLRP 2.0 Parameters "

''' <summary>
''' Capabilities record whose body is a fixed block, then a variable-length firmware string, then
''' nested elements that fill the rest of the body. The fixed block holds an antenna count, a packed
''' flag word and two 32-bit limits.
''' </summary>
Friend NotInheritable Class GeneralDeviceCapabilitiesParameter
    Inherits WideElement

#Region " Class Members "
    Protected Friend Const ElementName As String = "GeneralDeviceCapabilities"
    Protected Friend Const TypeNumber As UInt16 = &H89

    Public MaxSupportedAntennas As UInt16
    Public ReceiveSensitivityTableSupported As Boolean
    Public PerAntennaAirProtocolSupported As Boolean
    Public ReaderOperatingModes As UInt16
    Public MaxRoSpecs As UInt32
    Public MaxAccessSpecs As UInt32
    Public FirmwareVersion As String
    ''' <summary>
    ''' Typed as the general element base, so whatever elements follow the firmware string are kept,
    ''' not only sensitivity entries.
    ''' </summary>
    Public ReceiveSensitivityEntries As List(Of ProtocolElement)
#End Region

#Region " Constructors "

    ''' <summary>
    ''' Starts with an empty list so WriteValue and ValueLength can run on a freshly built instance.
    ''' </summary>
    Public Sub New()
        ReceiveSensitivityEntries = New List(Of ProtocolElement)()
    End Sub

    ''' <summary>
    ''' The parsing path. The list is not created here and is assigned by ReadValue instead.
    ''' </summary>
    Protected Friend Sub New(ByVal llrpReader As BigEndianReader)
        Deserialize(llrpReader)
    End Sub
#End Region
#Region " Overridden Properties "
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12109)
        End Get
    End Property
    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6608))
        End Get
    End Property
    ''' <summary>
    ''' Fixed part from the data table plus the serialized sizes of the string and the nested list.
    ''' Any field added to WriteValue must be counted here too, or the reported length will disagree
    ''' with the bytes written.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return CUShort(CUShort(EmbeddedData.ReadInt32(6612) + SerializationHelper.GetSerializedLength(FirmwareVersion)) + SerializationHelper.GetSerializedLength(ReceiveSensitivityEntries))
        End Get
    End Property
#End Region
#Region " Overridden Methods "
    ''' <summary>
    ''' The nested elements carry no count of their own, so packetSize is what bounds them: whatever
    ''' is left after the firmware string is read as elements.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal llrpReader As BigEndianReader, ByVal packetSize As UInt16)
        Dim rawModelWord As UInt16
        ' Remembering the start lets the method measure how many bytes the fixed fields and the
        ' variable-length string consumed.
        Dim bodyStart As Long = llrpReader.Position
        MaxSupportedAntennas = llrpReader.ReadUInt16()
        ' One 16-bit word packs two single-bit flags and a multi-bit mode field. They are unpacked
        ' below using the bit positions, shift and mask from the data table, and WriteValue must
        ' use matching positions for values to round-trip.
        rawModelWord = llrpReader.ReadUInt16()
        ReceiveSensitivityTableSupported = SerializationHelper.IsBitSet(rawModelWord, EmbeddedData.ReadInt32(6616))
        PerAntennaAirProtocolSupported = SerializationHelper.IsBitSet(rawModelWord, EmbeddedData.ReadInt32(6620))
        ReaderOperatingModes = CUShort((rawModelWord >> EmbeddedData.ReadInt32(6624)) And EmbeddedData.ReadInt32(6628))
        MaxRoSpecs = llrpReader.ReadUInt32()
        MaxAccessSpecs = llrpReader.ReadUInt32()
        FirmwareVersion = llrpReader.ReadString()
        ' Example: with packetSize 40, the fixed fields take 2+2+4+4 = 12 bytes. If the string
        ' took 10 more, 22 bytes have been consumed and the last 18 are read as entries.
        Dim remaining As UInt16 = CUShort(packetSize - CUShort(llrpReader.Position - bodyStart))
        ReceiveSensitivityEntries = CollectionReader.ReadElements(llrpReader, CLng(remaining))
    End Sub
    Protected Overrides Sub WriteValue(ByVal llrpWriter As PacketWriter)
        llrpWriter.Write(MaxSupportedAntennas)
        ' Starts from a base word from the table, sets the two flags, then ORs in the mode value.
        ' Masking before the shift keeps only the mode field's width of ReaderOperatingModes.
        Dim rawModelWord As UInt16 = CUShort(EmbeddedData.ReadInt32(6632))
        SerializationHelper.SetBit(rawModelWord, EmbeddedData.ReadInt32(6636), ReceiveSensitivityTableSupported)
        SerializationHelper.SetBit(rawModelWord, EmbeddedData.ReadInt32(6640), PerAntennaAirProtocolSupported)
        rawModelWord = rawModelWord Or CUShort((ReaderOperatingModes And EmbeddedData.ReadInt32(6644)) << EmbeddedData.ReadInt32(6648))
        llrpWriter.Write(rawModelWord)
        llrpWriter.Write(MaxRoSpecs)
        llrpWriter.Write(MaxAccessSpecs)
        ' Written after the fixed block and before the entries, matching the order ReadValue
        ' relies on to compute the remaining byte count.
        llrpWriter.Write(FirmwareVersion)
        llrpWriter.Write(ReceiveSensitivityEntries)
    End Sub
    ''' <summary>
    ''' Numeric fields are passed boxed as Object, while the flags, string and list are passed as
    ''' they are.
    ''' </summary>
    Protected Overrides Sub WriteXmlValue(ByVal xWriter As XmlWriter)
        SerializationHelper.WriteElement(xWriter, StringResources.ReadString(17502), CObj(MaxSupportedAntennas))
        SerializationHelper.WriteElement(xWriter, StringResources.ReadString(17557), ReceiveSensitivityTableSupported)
        SerializationHelper.WriteElement(xWriter, StringResources.ReadString(17604), PerAntennaAirProtocolSupported)
        SerializationHelper.WriteElement(xWriter, StringResources.ReadString(17647), CObj(MaxRoSpecs))
        SerializationHelper.WriteElement(xWriter, StringResources.ReadString(17692), CObj(MaxAccessSpecs))
        SerializationHelper.WriteElement(xWriter, StringResources.ReadString(17711), FirmwareVersion)
        SerializationHelper.WriteElement(xWriter, StringResources.ReadString(11057), ReceiveSensitivityEntries)
    End Sub
#End Region

End Class

''' <summary>
''' Fixed-size pair of 16-bit values. ValueLength is a table constant and ReadValue ignores
''' packetSize because the body never varies in size.
''' </summary>
Friend NotInheritable Class ReceiveSensitivityTableEntryParameter
    Inherits WideElement
#Region " Class Members "
    Protected Friend Const ElementName As String = "ReceiveSensitivityTableEntry"
    Protected Friend Const TypeNumber As UInt16 = &H8B

    Public ReceiveSensitivityIndex As UInt16
    Public ReceiveSensitivityValue As UInt16
#End Region

#Region " Constructors "

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal llrpReader As BigEndianReader)
        Deserialize(llrpReader)
    End Sub
#End Region
#Region " Overridden Properties "
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12160)
        End Get
    End Property
    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6652))
        End Get
    End Property
    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6656))
        End Get
    End Property
#End Region
#Region " Overridden Methods "
    ''' <summary>
    ''' Reads exactly four bytes, index first, and WriteValue writes them back in the same order.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal llrpReader As BigEndianReader, ByVal packetSize As UInt16)
        ReceiveSensitivityIndex = llrpReader.ReadUInt16()
        ReceiveSensitivityValue = llrpReader.ReadUInt16()
    End Sub
    Protected Overrides Sub WriteValue(ByVal llrpWriter As PacketWriter)
        llrpWriter.Write(ReceiveSensitivityIndex)
        llrpWriter.Write(ReceiveSensitivityValue)
    End Sub
    Protected Overrides Sub WriteXmlValue(ByVal xWriter As XmlWriter)
        SerializationHelper.WriteElement(xWriter, StringResources.ReadString(17754), CObj(ReceiveSensitivityIndex))
        SerializationHelper.WriteElement(xWriter, StringResources.ReadString(17765), CObj(ReceiveSensitivityValue))
    End Sub
#End Region
End Class

''' <summary>
''' Three 16-bit values for one antenna. Min and max are stored as read, with no check that min does
''' not exceed max.
''' </summary>
Friend NotInheritable Class PerAntennaReceiveSensitivityRangeParameter
    Inherits WideElement

#Region " Class Members "
    Protected Friend Const ElementName As String = "PerAntennaReceiveSensitivityRange"
    Protected Friend Const TypeNumber As UInt16 = &H95

    Public AntennaId As UInt16
    Public MinReceiveSensitivity As UInt16
    Public MaxReceiveSensitivity As UInt16
#End Region

#Region " Constructors "

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal llrpReader As BigEndianReader)
        Deserialize(llrpReader)
    End Sub
#End Region
#Region " Overridden Properties "
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12217)
        End Get
    End Property
    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6660))
        End Get
    End Property
    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6664))
        End Get
    End Property
#End Region
#Region " Overridden Methods "
    ''' <summary>
    ''' Fixed six-byte body, so packetSize is not consulted.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal llrpReader As BigEndianReader, ByVal packetSize As UInt16)
        AntennaId = llrpReader.ReadUInt16()
        MinReceiveSensitivity = llrpReader.ReadUInt16()
        MaxReceiveSensitivity = llrpReader.ReadUInt16()
    End Sub
    Protected Overrides Sub WriteValue(ByVal llrpWriter As PacketWriter)
        llrpWriter.Write(AntennaId)
        llrpWriter.Write(MinReceiveSensitivity)
        llrpWriter.Write(MaxReceiveSensitivity)
    End Sub
    Protected Overrides Sub WriteXmlValue(ByVal xWriter As XmlWriter)
        SerializationHelper.WriteElement(xWriter, StringResources.ReadString(11230), CObj(AntennaId))
        SerializationHelper.WriteElement(xWriter, StringResources.ReadString(17812), CObj(MinReceiveSensitivity))
        SerializationHelper.WriteElement(xWriter, StringResources.ReadString(17865), CObj(MaxReceiveSensitivity))
    End Sub
#End Region
End Class

''' <summary>
''' Associates one antenna with a list of one-byte protocol identifiers, each held as an EnabledFlag
''' value.
''' </summary>
Friend NotInheritable Class PerAntennaAirProtocolParameter
    Inherits WideElement
#Region " Class Members "
    Protected Friend Const ElementName As String = "PerAntennaAirProtocol"
    Protected Friend Const TypeNumber As UInt16 = &H8C

    Public AntennaId As UInt16
    Public AirProtocolIds As List(Of EnabledFlag)
#End Region

#Region " Constructors "

    ''' <summary>
    ''' An empty list lets ValueLength and WriteValue work before any identifiers are added.
    ''' </summary>
    Public Sub New()
        AirProtocolIds = New List(Of EnabledFlag)()
    End Sub

    Protected Friend Sub New(ByVal llrpReader As BigEndianReader)
        Deserialize(llrpReader)
    End Sub
#End Region
#Region " Overridden Properties "
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12284)
        End Get
    End Property
    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6668))
        End Get
    End Property
    ''' <summary>
    ''' Fixed overhead from two table values plus the number of list entries. Each identifier is
    ''' written as one byte, so the entry count equals the list's byte size.
    ''' </summary>
    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6672) + CUShort(EmbeddedData.ReadInt32(6676) + SerializationHelper.GetElementCount(CType(AirProtocolIds, IList))))
        End Get
    End Property
#End Region
#Region " Overridden Methods "
    Protected Overrides Sub ReadValue(ByVal llrpReader As BigEndianReader, ByVal packetSize As UInt16)
        AntennaId = llrpReader.ReadUInt16()
        ' The whole identifier list is read by ReadByteList without consulting packetSize.
        Dim protocolBytes As List(Of Byte) = llrpReader.ReadByteList()
        AirProtocolIds = New List(Of EnabledFlag)()

        ' Each byte becomes an EnabledFlag by a plain cast, so values that match no named member
        ' of the enum are kept as they are.
        For Each id As Byte In protocolBytes
            AirProtocolIds.Add(CType(id, EnabledFlag))
        Next
    End Sub
    Protected Overrides Sub WriteValue(ByVal llrpWriter As PacketWriter)
        llrpWriter.Write(AntennaId)
        ' Converted back to raw bytes so the writer emits the same one-byte-per-identifier layout
        ' that ReadValue expects.
        Dim protocolBytes As New List(Of Byte)()

        For Each id As EnabledFlag In AirProtocolIds
            protocolBytes.Add(CByte(id))
        Next
        llrpWriter.Write(protocolBytes)
    End Sub
    Protected Overrides Sub WriteXmlValue(ByVal xWriter As XmlWriter)
        SerializationHelper.WriteElement(xWriter, StringResources.ReadString(11230), CObj(AntennaId))
        ' All identifiers are joined into a single text element, using a separator from the
        ' resource table, rather than written as one element each.
        SerializationHelper.WriteElement(xWriter, StringResources.ReadString(17918), ArrayOps.JoinFormatted(AirProtocolIds.ToArray(), Nothing, StringResources.ReadString(17937)))
    End Sub
#End Region
End Class

''' <summary>
''' Reports how many input and output ports the device has, as two 16-bit counts in a fixed
''' four-byte body.
''' </summary>
Friend NotInheritable Class GpioCapabilitiesParameter
    Inherits WideElement

#Region " Class Members "
    Protected Friend Const ElementName As String = "GPIOCapabilities"
    Protected Friend Const TypeNumber As UInt16 = &H8D

    Public NumberOfGpiPorts As UInt16
    Public NumberOfGpoPorts As UInt16
#End Region

#Region " Constructors "

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal llrpReader As BigEndianReader)
        Deserialize(llrpReader)
    End Sub
#End Region
#Region " Overridden Properties "
    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12327)
        End Get
    End Property
    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6680))
        End Get
    End Property
    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6684))
        End Get
    End Property
#End Region
#Region " Overridden Methods "
    ''' <summary>
    ''' The two counts are read in the same order WriteValue writes them, and packetSize is unused
    ''' because the size is fixed.
    ''' </summary>
    Protected Overrides Sub ReadValue(ByVal llrpReader As BigEndianReader, ByVal packetSize As UInt16)
        NumberOfGpiPorts = llrpReader.ReadUInt16()
        NumberOfGpoPorts = llrpReader.ReadUInt16()
    End Sub
    Protected Overrides Sub WriteValue(ByVal llrpWriter As PacketWriter)
        llrpWriter.Write(NumberOfGpiPorts)
        llrpWriter.Write(NumberOfGpoPorts)
    End Sub
    Protected Overrides Sub WriteXmlValue(ByVal xWriter As XmlWriter)
        SerializationHelper.WriteElement(xWriter, StringResources.ReadString(17942), CObj(NumberOfGpiPorts))
        SerializationHelper.WriteElement(xWriter, StringResources.ReadString(17957), CObj(NumberOfGpoPorts))
    End Sub
#End Region
End Class

#End Region
