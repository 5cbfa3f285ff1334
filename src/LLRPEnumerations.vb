' Defines wire parameters that convert three ways: from a BigEndianReader through ReadValue, to a
' PacketWriter through WriteValue, and to XML through WriteXmlValue, with ValueLength giving the
' size of the binary value. Each class has a parameterless constructor for building a value in
' code, and a reader constructor that hands the stream to the inherited Deserialize. ReadValue and
' WriteValue must visit fields in the same order, because the binary form carries no field tags.
' RoSpec, RoSpecStartTrigger and PeriodicTriggerValue read their fixed fields first and treat the
' rest of parameterLength as a run of nested elements. RoBoundarySpec instead reads exactly two
' nested triggers.
Imports System.Xml

''' <summary>
''' Holds a one-byte table id, a reserved byte and a list of 32-bit values. The reserved byte
''' travels only in the binary form and is left out of the XML output.
''' </summary>
Friend NotInheritable Class FrequencyHopTable
    Inherits WideElement

    Public Sub New()
        MyBase.New()
        ' Starts with an empty list so that ValueLength and WriteValue have a list to measure and
        ' write on a freshly built table.
        Me.Frequencies = New List(Of UInt32)
    End Sub

    Protected Friend Sub New(ByVal lineReader As BigEndianReader)
        ' The list is not pre-created on this path, so Frequencies is whatever the read assigns.
        MyBase.New()
        Me.Deserialize(lineReader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12575)
        End Get
    End Property

    Protected Friend Const ParameterName As String = "FrequencyHopTable"
    Protected Friend Const TypeNumber As UInt16 = 147

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            ' The type code is read from EmbeddedData at a fixed offset rather than taken from the
            ' TypeNumber constant.
            Return CUShort(EmbeddedData.ReadInt32(6812))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' Size is a fixed amount read from EmbeddedData plus the list's serialized length, so
            ' it grows with the number of entries; the sum is narrowed to 16 bits.
            Return CUShort(EmbeddedData.ReadInt32(6816) + SerializationHelper.GetSerializedLength(Me.Frequencies))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal lineReader As BigEndianReader, ByVal parameterLength As UInt16)
        ' Fields are read in wire order (id byte, reserved byte, then the list), and this must
        ' match WriteValue exactly.
        Me.HopTableId = lineReader.ReadByte
        Me.Reserved = lineReader.ReadByte
        ' parameterLength is not consulted here; how far the list extends is left to
        ' ReadUInt32List.
        Me.Frequencies = lineReader.ReadUInt32List

    End Sub

    Protected Overrides Sub WriteValue(ByVal buffer As PacketWriter)
        buffer.Write(Me.HopTableId)
        ' Reserved is written back as it was read, so a table that is parsed and reserialized
        ' keeps the same byte.
        buffer.Write(Me.Reserved)
        buffer.Write(Me.Frequencies)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XmlSerializer As XmlWriter)
        ' Only the id and the list appear in XML; Reserved has no element.
        SerializationHelper.WriteElement(XmlSerializer, StringResources.ReadString(18678), CObj(Me.HopTableId))
        SerializationHelper.WriteElement(XmlSerializer, StringResources.ReadString(18699), Me.Frequencies, Nothing)

    End Sub

    '### --  Private Declarations & Constants
#Region "Class Variables"
    Public HopTableId As Byte
    Public Reserved As Byte
    Public Frequencies As List(Of UInt32)

#End Region

End Class

''' <summary>
''' Same layout as FrequencyHopTable without the id and reserved bytes: the whole value is the list
''' of 32-bit entries.
''' </summary>
Friend NotInheritable Class FixedFrequencyTable
    Inherits WideElement

    Public Sub New()
        MyBase.New()
        Me.Frequencies = New List(Of UInt32)
    End Sub

    Protected Friend Sub New(ByVal lineReader As BigEndianReader)
        MyBase.New()
        Me.Deserialize(lineReader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12610)
        End Get
    End Property

    Protected Friend Const ParameterName As String = "FixedFrequencyTable"
    Protected Friend Const TypeNumber As UInt16 = 148

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6820))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' No fixed part is added here, unlike FrequencyHopTable, so the length equals the
            ' list's serialized length alone.
            Return SerializationHelper.GetSerializedLength(Me.Frequencies)
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal lineReader As BigEndianReader, ByVal parameterLength As UInt16)
        ' Like the list in FrequencyHopTable, this table holds 32-bit values.
        Me.Frequencies = lineReader.ReadUInt32List

    End Sub

    Protected Overrides Sub WriteValue(ByVal buffer As PacketWriter)
        buffer.Write(Me.Frequencies)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XmlSerializer As XmlWriter)
        SerializationHelper.WriteElement(XmlSerializer, StringResources.ReadString(18699), Me.Frequencies, Nothing)

    End Sub

    '### --  Private Declarations & Constants
#Region "Class Variables"
    Public Frequencies As List(Of UInt32)
#End Region

End Class

''' <summary>
''' Carries a 32-bit id, a priority byte and a state byte, followed by a list of nested elements of
''' any kind.
''' </summary>
Friend NotInheritable Class RoSpec
    Inherits WideElement

    Public Sub New()
        MyBase.New()
        Me.Parameters = New List(Of ProtocolElement)
    End Sub

    Public Sub New( _
        ByVal RoSpecId As UInt32, _
        ByVal Priority As Byte, _
        ByVal CurrentState As RoSpecState _
        )
        ' Chains to the parameterless constructor so that Parameters starts as an empty list
        ' before the fixed fields are set.
        Me.New()
        Me.RoSpecId = RoSpecId
        Me.Priority = Priority
        Me.CurrentState = CurrentState
    End Sub

    Protected Friend Sub New(ByVal lineReader As BigEndianReader)
        MyBase.New()
        Me.Deserialize(lineReader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(11084)
        End Get
    End Property

    Protected Friend Const ParameterName As String = "ROSpec"
    Protected Friend Const TypeNumber As UInt16 = 177

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6824))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' Length is a fixed amount from EmbeddedData plus the combined serialized length of
            ' every nested element.
            Return CUShort(EmbeddedData.ReadInt32(6828) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(Me.Parameters))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal lineReader As BigEndianReader, ByVal parameterLength As UInt16)
        ' Position is recorded before the fixed fields so that the bytes they use can be
        ' subtracted from parameterLength.
        Dim startPosition As Int64 = lineReader.Position
        Me.RoSpecId = lineReader.ReadUInt32
        Me.Priority = lineReader.ReadByte
        ' The byte is cast to RoSpecState without checking it against the enum's members, and
        ' WriteValue casts it back with CByte, so an unnamed state value is kept as read.
        Me.CurrentState = CType(lineReader.ReadByte, RoSpecState)
        ' Whatever remains of parameterLength after the fixed fields is the span of nested
        ' elements. For example, with parameterLength 20, the id, priority and state use 4 + 1 + 1
        ' = 6 bytes, leaving 14 bytes for ReadElements.
        Dim itemLength As UInt16 = CUShort(parameterLength - CUShort(lineReader.Position - startPosition))
        Me.Parameters = CollectionReader.ReadElements(lineReader, CLng(itemLength))
    End Sub

    Protected Overrides Sub WriteValue(ByVal buffer As PacketWriter)
        buffer.Write(Me.RoSpecId)
        buffer.Write(Me.Priority)
        buffer.Write(CByte(Me.CurrentState))
        ' Nested elements are written after the fixed fields, in list order, mirroring the read.
        buffer.Write(Of ProtocolElement)(Me.Parameters)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XmlSerializer As XmlWriter)
        SerializationHelper.WriteElement(XmlSerializer, StringResources.ReadString(11097), CObj(Me.RoSpecId))
        SerializationHelper.WriteElement(XmlSerializer, StringResources.ReadString(18722), CObj(Me.Priority))
        ' Passing the state as Enum selects the enum form of WriteElement rather than the object
        ' form used for the numeric fields.
        SerializationHelper.WriteElement(XmlSerializer, StringResources.ReadString(18739), CType(Me.CurrentState, [Enum]))
        SerializationHelper.WriteElement(Of ProtocolElement)(XmlSerializer, StringResources.ReadString(11057), Me.Parameters)
    End Sub

    '### --  Private Declarations & Constants
#Region "Class Variables"
    Public RoSpecId As UInt32
    Public Priority As Byte
    Public CurrentState As RoSpecState
    Public Parameters As List(Of ProtocolElement)

#End Region

End Class

''' <summary>
''' Pairs one start trigger with one stop trigger and has no fixed fields of its own; the
''' parameterless constructor leaves both triggers unset.
''' </summary>
Friend NotInheritable Class RoBoundarySpec
    Inherits WideElement

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New( _
        ByVal StartTrigger As RoSpecStartTrigger, _
        ByVal StopTrigger As RoSpecStopTrigger _
        )
        Me.New()
        Me.StartTrigger = StartTrigger
        Me.StopTrigger = StopTrigger
    End Sub

    Protected Friend Sub New(ByVal lineReader As BigEndianReader)
        MyBase.New()
        Me.Deserialize(lineReader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12649)
        End Get
    End Property

    Protected Friend Const ParameterName As String = "ROBoundarySpec"
    Protected Friend Const TypeNumber As UInt16 = 178

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6832))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            ' Value length is the sum of the two triggers' serialized lengths, added as Integer
            ' and then narrowed to 16 bits; for example, 10 and 12 give 22.
            Return CUShort( _
                CInt(SerializationHelper.GetSerializedLength(CType(Me.StartTrigger, ProtocolElement))) + _
                CInt(SerializationHelper.GetSerializedLength(CType(Me.StopTrigger, ProtocolElement))) _
                )
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal lineReader As BigEndianReader, ByVal parameterLength As UInt16)
        ' Start must come before Stop. Each trigger constructor consumes its own element from the
        ' stream, and parameterLength is not used to bound them.
        Me.StartTrigger = New RoSpecStartTrigger(lineReader)
        Me.StopTrigger = New RoSpecStopTrigger(lineReader)

    End Sub

    Protected Overrides Sub WriteValue(ByVal buffer As PacketWriter)
        ' Written in the same start-then-stop order that ReadValue expects; the casts to
        ' ProtocolElement pick the element overload of Write.
        buffer.Write(CType(Me.StartTrigger, ProtocolElement))
        buffer.Write(CType(Me.StopTrigger, ProtocolElement))
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XmlSerializer As XmlWriter)
        SerializationHelper.WriteElement(Of RoSpecStartTrigger)(XmlSerializer, StringResources.ReadString(12678), Me.StartTrigger)
        SerializationHelper.WriteElement(Of RoSpecStopTrigger)(XmlSerializer, StringResources.ReadString(12787), Me.StopTrigger)

    End Sub

    '### --  Private Declarations & Constants
#Region "Class Variables"
    Public StartTrigger As RoSpecStartTrigger
    Public StopTrigger As RoSpecStopTrigger

#End Region
End Class

''' <summary>
''' One trigger-type byte followed by nested elements, laid out and measured the same way as RoSpec.
''' </summary>
Friend NotInheritable Class RoSpecStartTrigger
    Inherits WideElement

    Public Sub New()
        MyBase.New()
        Me.Parameters = New List(Of ProtocolElement)
    End Sub

    Public Sub New( _
        ByVal TriggerType As RoSpecStartTriggerType _
        )
        ' Chains to the parameterless constructor so that Parameters exists before the trigger
        ' type is set.
        Me.New()
        Me.TriggerType = TriggerType
    End Sub

    Protected Friend Sub New(ByVal lineReader As BigEndianReader)
        MyBase.New()
        Me.Deserialize(lineReader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12678)
        End Get
    End Property

    Protected Friend Const ParameterName As String = "ROSpecStartTrigger"
    Protected Friend Const TypeNumber As UInt16 = 179

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6836))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6840) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(Me.Parameters))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal lineReader As BigEndianReader, ByVal parameterLength As UInt16)
        Dim startPosition As Int64 = lineReader.Position
        Me.TriggerType = CType(lineReader.ReadByte, RoSpecStartTriggerType)
        ' Only the type byte has been read at this point, so with parameterLength 9 the nested
        ' elements get 8 bytes.
        Dim itemLength As UInt16 = CUShort(parameterLength - CUShort(lineReader.Position - startPosition))
        Me.Parameters = CollectionReader.ReadElements(lineReader, CLng(itemLength))
    End Sub

    Protected Overrides Sub WriteValue(ByVal buffer As PacketWriter)
        ' The enum is narrowed to one byte to match the single byte that ReadValue reads back.
        buffer.Write(CByte(Me.TriggerType))
        buffer.Write(Of ProtocolElement)(Me.Parameters)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XmlSerializer As XmlWriter)
        SerializationHelper.WriteElement(XmlSerializer, StringResources.ReadString(18764), CType(Me.TriggerType, [Enum]))
        SerializationHelper.WriteElement(Of ProtocolElement)(XmlSerializer, StringResources.ReadString(11057), Me.Parameters)
    End Sub

    '### --  Private Declarations & Constants
#Region "Class Variables"
    Public TriggerType As RoSpecStartTriggerType
    Public Parameters As List(Of ProtocolElement)
#End Region

End Class

''' <summary>
''' Two 32-bit values, Offset then Period, followed by nested elements.
''' </summary>
Friend NotInheritable Class PeriodicTriggerValue
    Inherits WideElement

    Public Sub New()
        MyBase.New()
        Me.Parameters = New List(Of ProtocolElement)
    End Sub

    Public Sub New( _
        ByVal Offset As UInt32, _
        ByVal Period As UInt32 _
        )
        ' Chains to the parameterless constructor so that Parameters starts empty before Offset
        ' and Period are set.
        Me.New()
        Me.Offset = Offset
        Me.Period = Period
    End Sub

    Protected Friend Sub New(ByVal lineReader As BigEndianReader)
        MyBase.New()
        Me.Deserialize(lineReader)
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return StringResources.ReadString(12715)
        End Get
    End Property

    Protected Friend Const ParameterName As String = "PeriodicTriggerValue"
    Protected Friend Const TypeNumber As UInt16 = 180

    Public Overrides ReadOnly Property TypeCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6844))
        End Get
    End Property

    Public Overrides ReadOnly Property ValueLength() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(6848) + SerializationHelper.GetSerializedLength(Of ProtocolElement)(Me.Parameters))
        End Get
    End Property

    Protected Overrides Sub ReadValue(ByVal lineReader As BigEndianReader, ByVal parameterLength As UInt16)
        Dim startPosition As Int64 = lineReader.Position
        Me.Offset = lineReader.ReadUInt32
        Me.Period = lineReader.ReadUInt32
        ' Offset and Period take 8 bytes; if parameterLength is exactly 8, itemLength is 0 and the
        ' nested span is empty.
        Dim itemLength As UInt16 = CUShort(parameterLength - CUShort(lineReader.Position - startPosition))
        Me.Parameters = CollectionReader.ReadElements(lineReader, CLng(itemLength))
    End Sub

    Protected Overrides Sub WriteValue(ByVal buffer As PacketWriter)
        ' Offset must precede Period on the wire, since ReadValue assigns the first 32-bit value
        ' to Offset.
        buffer.Write(Me.Offset)
        buffer.Write(Me.Period)
        buffer.Write(Of ProtocolElement)(Me.Parameters)
    End Sub

    Protected Overrides Sub WriteXmlValue(ByVal XmlSerializer As XmlWriter)
        SerializationHelper.WriteElement(XmlSerializer, StringResources.ReadString(18809), CObj(Me.Offset))
        SerializationHelper.WriteElement(XmlSerializer, StringResources.ReadString(18822), CObj(Me.Period))
        SerializationHelper.WriteElement(Of ProtocolElement)(XmlSerializer, StringResources.ReadString(11057), Me.Parameters)
    End Sub

    '### --  Private Declarations & Constants
#Region "Class Variables"
    Public Offset As UInt32
    Public Period As UInt32
    Public Parameters As List(Of ProtocolElement)
#End Region

End Class
