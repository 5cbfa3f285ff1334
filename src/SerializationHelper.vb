' Converts protocol values into XML text and byte-length figures, and pulls runs of typed elements
' out of a parsed element list. FormatDateTime and the hex-joining overloads feed the WriteElement
' family, which writes one XML element per value through the caller's XmlWriter.
' GetSerializedLength counts a 4-byte header plus payload for list and element inputs, using
' GetElementCount so that null collections count as empty. ExtractRange and ExtractRangeOfTypes
' scan a flat ProtocolElement list from a start index and enforce minimum and maximum run sizes.
' The module holds no state, so its calls can be made in any order.
Imports System.Xml

''' <summary>
''' General utility class for common methods used by the transport interface.
''' </summary>
Friend Module SerializationHelper

    ''' <summary>
    ''' In this custom pattern the T and Z are not format specifiers, so they are copied literally.
    ''' The value's Kind is neither read nor converted.
    ''' </summary>
    Public Const DateTimeFormat As String = "yyyy-MM-ddTHH:mm:ss.fffZ"
    Public Const MaxCount As Integer = Integer.MaxValue


#Region "String Formatting & Date Time Conversion"

    ''' <summary>
    ''' Treats the input as microseconds since 1970-01-01 UTC and scales it to milliseconds. For
    ''' example, 1,500,000 becomes 1500 ms, giving 1970-01-01 00:00:01.500 UTC. The result always
    ''' has Kind Utc.
    ''' </summary>
    Public Function FromUnixMicroseconds(ByVal microseconds As ULong) As DateTime
        Dim time As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Dim ms As Double = CDbl(microseconds) / 1000

        Return time.AddMilliseconds(ms)
    End Function

    Public Function FormatDateTime(ByVal vValue As DateTime) As String
        Return vValue.ToString(DateTimeFormat)
    End Function

#End Region

#Region "Attribute Checking & Setting (enum synthetic property)"

    ''' <summary>
    ''' Determine if a flag is set in a value.
    ''' </summary>
    ''' <param name="value">The value to check</param>
    ''' <param name="bitIndex">The bit index above 0 (zero) to check, nibble = 0:3, byte = 0:8, ushort = 0:16, uint/(tag2 hw) = 0:32, ulong/(tag2 ms) = 0:64</param>
    Public Function IsBitSet(ByVal value As Byte, ByVal bitIndex As Int32) As Boolean
        ' The Byte widens to Integer before the mask is applied. For example, value 5 (binary 101)
        ' with bitIndex 2 gives a mask of 4, so the result is True, and with bitIndex 1 it is
        ' False.
        Return ((value And (1 << bitIndex)) <> 0)
    End Function

    ''' <summary>
    ''' Set/clear a flag in a value.
    ''' </summary>
    ''' <param name="value">The value to set/clear the flag in.</param>
    ''' <param name="bitIndex">The bit index above 0 (zero) to check, nibble = 0:3, byte = 0:8, ushort = 0:16, uint/(tag2 hw) = 0:32, ulong/(tag2 ms) = 0:64</param>
    ''' <param name="set">True to set flag, False to clear</param>
    Public Sub SetBit(ByRef value As Byte, ByVal bitIndex As Int32, ByVal [set] As Boolean)
        If [set] Then
            ' The mask is built as an Integer shift and then narrowed to Byte, so the bit index
            ' must stay within 0 to 7 for CByte to accept it.
            value = value Or CByte(1 << bitIndex)
        Else
            ' Not inverts the one-bit mask, so the And clears only that bit. For example, 7 with
            ' bitIndex 1 becomes 5.
            value = value And Not CByte(1 << bitIndex)
        End If
    End Sub



    Public Function IsBitSet(ByVal value As UShort, ByVal bitIndex As Int32) As Boolean
        ' The shift is done on a UShort literal, so bits 0 to 15 address the value directly.
        Return ((value And (CUShort(1) << bitIndex)) <> 0)
    End Function

    Public Sub SetBit(ByRef value As UShort, ByVal bitIndex As Int32, ByVal [set] As Boolean)
        If [set] Then
            value = value Or CUShort(1 << bitIndex)
        Else
            value = value And Not CUShort(1 << bitIndex)
        End If
    End Sub



    Public Function IsBitSet(ByVal value As UInt32, ByVal bitIndex As Int32) As Boolean
        Return ((value And (1 << bitIndex)) <> 0)
    End Function

    Public Sub SetBit(ByRef value As UInt32, ByVal bitIndex As Int32, ByVal [set] As Boolean)
        If [set] Then
            ' Shifting a UInt32 literal keeps the mask unsigned, so bit 31 can be set without
            ' going through a negative Integer.
            value = value Or (CUInt(1) << bitIndex)
        Else
            value = value And Not (CUInt(1) << bitIndex)
        End If
    End Sub

#End Region

#Region "Array Length & Helper Functions"

    Public Function GetSerializedLength(ByVal eData32bitValue As Byte()) As UInt16
        ' There is no 4-byte header here, unlike the list overloads. Each element counts as 4
        ' bytes, so 3 bytes give 12, and a null array gives 0.
        Return CUShort(GetElementCount(eData32bitValue) * 4)
    End Function

    Public Function GetSerializedLength(ByVal eData32bitList As List(Of Byte)) As UInt16
        ' This is a 4-byte header plus 4 bytes per element, whatever the element width. For
        ' example, 3 elements give 4 + 12 = 16, and a null list gives 4 because GetElementCount
        ' returns 0.
        Return CUShort(4 + CUShort(GetElementCount(eData32bitList) * 4))
    End Function

    Public Function GetSerializedLength(ByVal eData32bitList As List(Of UInt16)) As UInt16
        Return CUShort(4 + CUShort(GetElementCount(eData32bitList) * 4))
    End Function

    Public Function GetSerializedLength(ByVal eData32bitList As List(Of UInt32)) As UInt16
        Return CUShort(4 + CUShort(GetElementCount(eData32bitList) * 4))
    End Function

    Public Function GetSerializedLength(ByVal eDataString As String) As UInt16
        Dim length As UInt16 = 0
        If Not String.IsNullOrEmpty(eDataString) Then
            ' The count is in characters, not encoded bytes. Both null and empty give 0, with no
            ' header added.
            length = CUShort(length + CUShort(eDataString.Length))
        End If
        Return length
    End Function

    Public Function GetSerializedLength(ByVal eDataSegment As Segment) As UInt16
        Dim length As UInt16 = 4
        If eDataSegment IsNot Nothing Then
            ' The header of 4 is counted even for a null segment. Otherwise ChunkCount is added as
            ' is, so 2 chunks give 6.
            length = CUShort(length + eDataSegment.ChunkCount)
        End If
        Return length
    End Function

    Public Function GetSerializedLength(ByVal eDataTLV As ProtocolElement) As UInt16
        If eDataTLV Is Nothing Then
            Return 4
        End If
        ' A null element still reserves its 4-byte header. A present element reports its own
        ' TotalLength, header included.
        Return eDataTLV.TotalLength
    End Function

    Public Function GetSerializedLength(Of T As ProtocolElement)(ByVal eDataTLVList As List(Of T)) As UInt16
        If eDataTLVList Is Nothing Then
            Return 4
        End If
        ' A null list and an empty list both give 4. Otherwise each element's TotalLength is added
        ' to the 4-byte header, so elements of 8 and 12 give 24.
        Dim length As UInt16 = 4
        For Each tlv As ProtocolElement In eDataTLVList
            length += tlv.TotalLength
        Next
        Return length
    End Function

    Public Function GetElementCount(ByVal eDataArray As Array) As UInt16
        If eDataArray Is Nothing Then
            Return 0
        End If
        ' Null counts as zero so the length overloads need no null checks. Lengths above 65535 do
        ' not fit the UShort result.
        Return CUShort(eDataArray.Length)
    End Function

    Public Function GetElementCount(ByVal eDataList As IList) As UInt16
        If eDataList Is Nothing Then
            Return 0
        End If
        Return CUShort(eDataList.Count)
    End Function

#End Region

#Region "Writing XML Elements"

    Public Sub WriteElement(Of T As ProtocolElement)( _
                                        ByVal xmlDoc As XmlWriter, _
                                        ByVal tlvName As String, _
                                        ByVal eDataTLV As T)
        ' A null element writes nothing at all. This differs from the scalar overloads below,
        ' which write an empty element for null. The element writes its own XML, so tlvName does
        ' not affect the output.
        If eDataTLV Is Nothing Then
            Exit Sub
        End If
        eDataTLV.WriteXml(xmlDoc)
    End Sub

    Public Sub WriteElement(Of T As ProtocolElement)( _
                                        ByVal xmlDoc As XmlWriter, _
                                        ByVal tlvName As String, _
                                        ByVal eDataTLVList As List(Of T))
        If eDataTLVList Is Nothing Then
            Exit Sub
        End If
        ' Each element writes itself in list order, with no wrapping element around the group.
        For Each tlv As T In eDataTLVList
            tlv.WriteXml(xmlDoc)
        Next
    End Sub

    Public Sub WriteElement(ByVal xmlDoc As XmlWriter, ByVal xmlName As String, ByVal eDataValue As String)
        ' A null string is written as an empty element, so the element name is always present in
        ' the output.
        Dim xmlValue As String = If(eDataValue IsNot Nothing, eDataValue, "")
        xmlDoc.WriteElementString(xmlName, xmlValue)
    End Sub

    Public Sub WriteElement(ByVal xmlDoc As XmlWriter, ByVal xmlName As String, ByVal eDataValue As Boolean)
        ' Lowercase literals are used here instead of Boolean.ToString, which would give "True" or
        ' "False".
        Dim xmlValue As String = If(eDataValue, "true", "false")
        xmlDoc.WriteElementString(xmlName, xmlValue)
    End Sub

    Public Sub WriteElement(ByVal xmlDoc As XmlWriter, ByVal xmlName As String, ByVal eDataValue As [Enum])
        ' Enum.ToString gives the member name, or the number when the value matches no named
        ' member.
        Dim xmlValue As String = If(eDataValue IsNot Nothing, eDataValue.ToString(), "")
        xmlDoc.WriteElementString(xmlName, xmlValue)
    End Sub

    Public Sub WriteElement(ByVal xmlDoc As XmlWriter, ByVal xmlName As String, ByVal eDataValue As DateTime)
        xmlDoc.WriteElementString(xmlName, FormatDateTime(eDataValue))
    End Sub

    Public Sub WriteElement(ByVal xmlDoc As XmlWriter, ByVal xmlName As String, ByVal eDataValue As Segment)
        If eDataValue Is Nothing Then
            ' A default Segment stands in for null, so the element and its Type attribute are
            ' always emitted.
            eDataValue = New Segment()
        End If
        xmlDoc.WriteStartElement(xmlName)
        xmlDoc.WriteAttributeString("Type", eDataValue.Index.ToString)
        ' The payload bytes are joined with format X2 and no separator. Fixed two-digit width
        ' keeps byte boundaries readable, so bytes 10 and 255 give "0AFF".
        xmlDoc.WriteValue(ArrayOps.JoinFormatted(Of Byte)(eDataValue.Data, "X2", ""))
        xmlDoc.WriteEndElement()
    End Sub

    Public Sub WriteElement(ByVal xmlDoc As XmlWriter, ByVal xmlName As String, ByVal eDataValue As Byte())
        Dim xmlValue As String = If(eDataValue IsNot Nothing, ArrayOps.JoinFormatted(Of Byte)(eDataValue, "X2", ""), "")
        xmlDoc.WriteElementString(xmlName, xmlValue)
    End Sub

    Public Sub WriteElement(ByVal xmlDoc As XmlWriter, ByVal xmlName As String, ByVal eDataValue As UInt16())
        ' The widths X4, X8 and X16 in these array overloads match 2, 4 and 8 bytes per element.
        ' The unseparated digit string can then still be split back into values.
        Dim xmlValue As String = If(eDataValue IsNot Nothing, ArrayOps.JoinFormatted(Of UInt16)(eDataValue, "X4", ""), "")
        xmlDoc.WriteElementString(xmlName, xmlValue)
    End Sub

    Public Sub WriteElement(ByVal xmlDoc As XmlWriter, ByVal xmlName As String, ByVal eDataValue As UInt32())
        Dim xmlValue As String = If(eDataValue IsNot Nothing, ArrayOps.JoinFormatted(Of UInt32)(eDataValue, "X8", ""), "")
        xmlDoc.WriteElementString(xmlName, xmlValue)
    End Sub

    Public Sub WriteElement(ByVal xmlDoc As XmlWriter, ByVal xmlName As String, ByVal eDataValue As UInt64())
        Dim xmlValue As String = If(eDataValue IsNot Nothing, ArrayOps.JoinFormatted(Of UInt64)(eDataValue, "X16", ""), "")
        xmlDoc.WriteElementString(xmlName, xmlValue)
    End Sub

    Public Sub WriteElement(ByVal xmlDoc As XmlWriter, ByVal xmlName As String, ByVal eDataValue As List(Of Byte), Optional ByVal seperator As String = Nothing)
        ' The list overloads use plain "X" with no width, so the digit count varies per value. The
        ' separator argument is what keeps adjacent values apart.
        Dim xmlValue As String = If(eDataValue IsNot Nothing, ArrayOps.JoinFormatted(Of Byte)(eDataValue.ToArray, "X", seperator), "")
        xmlDoc.WriteElementString(xmlName, xmlValue)
    End Sub

    Public Sub WriteElement(ByVal xmlDoc As XmlWriter, ByVal xmlName As String, ByVal eDataValue As List(Of UInt16), Optional ByVal seperator As String = Nothing)
        Dim xmlValue As String = If(eDataValue IsNot Nothing, ArrayOps.JoinFormatted(Of UInt16)(eDataValue.ToArray, "X", seperator), "")
        xmlDoc.WriteElementString(xmlName, xmlValue)
    End Sub

    Public Sub WriteElement(ByVal xmlDoc As XmlWriter, ByVal xmlName As String, ByVal eDataValue As List(Of UInt32), Optional ByVal seperator As String = Nothing)
        Dim xmlValue As String = If(eDataValue IsNot Nothing, ArrayOps.JoinFormatted(Of UInt32)(eDataValue.ToArray, "X", seperator), "")
        xmlDoc.WriteElementString(xmlName, xmlValue)
    End Sub

    Public Sub WriteElement(ByVal xmlDoc As XmlWriter, ByVal xmlName As String, ByVal eDataValue As List(Of UInt64), Optional ByVal seperator As String = Nothing)
        Dim xmlValue As String = If(eDataValue IsNot Nothing, ArrayOps.JoinFormatted(Of UInt64)(eDataValue.ToArray, "X", seperator), "")
        xmlDoc.WriteElementString(xmlName, xmlValue)
    End Sub

    Public Sub WriteElement(ByVal xmlDoc As XmlWriter, ByVal xmlName As String, ByVal eDataValue As Object)
        ' This is the catch-all overload for types without a specific one. It uses the value's own
        ' ToString, and null gives an empty element.
        Dim xmlValue As String = If(eDataValue IsNot Nothing, eDataValue.ToString(), "").ToString()
        xmlDoc.WriteElementString(xmlName, xmlValue)
    End Sub

#End Region

    ''' <summary>
    ''' Collects the run of consecutive items of type T starting at startIndex. It stops at the
    ''' first item that is not a T, or once maxItems items are taken. For example, with items A, A,
    ''' B, T = A and limits 1 to 5, it returns two items. With maxItems = 1 it returns only the
    ''' first A.
    ''' </summary>
    Public Function ExtractRange(Of T As ProtocolElement)( _
                        ByVal iDataList As List(Of ProtocolElement), _
                        ByVal startIndex As Integer, _
                        ByVal minItems As Integer, _
                        ByVal maxItems As Integer) _
                    As List(Of T)

        Dim tlvRetList As New List(Of T)

        ' The arguments are checked before any scanning, so an inconsistent range fails even on an
        ' empty list.
        If maxItems < minItems Then
            Throw New ArgumentOutOfRangeException("maxItems", "Less than min-items!")
        End If

        Dim index As Integer = startIndex
        Do While (index < iDataList.Count)
            ' TryCast yields Nothing both for a wrong type and for a null entry, so either one
            ' ends the run.
            Dim tlvItem As T = TryCast(iDataList(index), T)
            If tlvItem Is Nothing Then
                Exit Do
            End If
            tlvRetList.Add(tlvItem)
            If (tlvRetList.Count >= maxItems) Then
                Exit Do
            End If
            index += 1
        Loop

        ' A startIndex at or past the end gives an empty list, which throws here whenever minItems
        ' is above zero.
        If (tlvRetList.Count < minItems) Then
            Dim errMsg As String = String.Format("Expected more items of type({0}).", GetType(T).ToString)
            Throw New System.Exception(errMsg)
        End If
        If tlvRetList.Count > maxItems AndAlso index < iDataList.Count Then
            Dim nextItem As T = TryCast(iDataList(index), T)
            If nextItem IsNot Nothing Then
                Dim errMsg As String = String.Format("Expected fewer items of type({0}).", GetType(T).ToString)
                Throw New System.Exception(errMsg)
            End If
        End If

        Return tlvRetList
    End Function
    ''' <summary>
    ''' This does the same scan as ExtractRange, but an item qualifies when it is an instance of any
    ''' of the listed types, so a mixed run is collected as ProtocolElement. With no types given,
    ''' nothing matches and the run is empty.
    ''' </summary>
    Friend Function ExtractRangeOfTypes( _
                        ByVal iDataList As List(Of ProtocolElement), _
                        ByVal startIndex As Integer, _
                        ByVal minItems As Integer, _
                        ByVal maxItems As Integer, _
                        ByVal ParamArray ofType As Type()) As List(Of ProtocolElement)

        Dim tlvRetList As New List(Of ProtocolElement)

        If maxItems < minItems Then
            Throw New ArgumentOutOfRangeException("maxItems", "Less than min-items!")
        End If

        Dim index As Integer = startIndex
        Do While (index < iDataList.Count)
            Dim tlvItem As ProtocolElement = Nothing
            ' The types are tried in the given order and the first match ends the search.
            ' Subclasses count as matches through IsInstanceOfType.
            For Each ValidType As Type In ofType
                If ValidType.IsInstanceOfType(iDataList.Item(index)) Then
                    tlvItem = iDataList.Item(index)
                    Exit For
                End If
            Next
            If tlvItem Is Nothing Then
                Exit Do
            End If
            tlvRetList.Add(tlvItem)
            If (tlvRetList.Count >= maxItems) Then
                Exit Do
            End If
            index += 1
        Loop

        ' The message has no placeholders, so String.Format returns it unchanged.
        If (tlvRetList.Count < minItems) Then
            Dim errMsg As String = String.Format("Expected more items of the given types.", New Object() {})
            Throw New System.Exception(errMsg)
        End If
        If tlvRetList.Count > maxItems Then
            If index < iDataList.Count Then
                Dim nextItem As ProtocolElement = Nothing
                For Each ValidType As Type In ofType
                    If ValidType.IsInstanceOfType(iDataList.Item(index)) Then
                        nextItem = iDataList.Item(index)
                        Exit For
                    End If
                Next
                If nextItem IsNot Nothing Then
                    Dim errMsg As String = String.Format("Expected fewer items of the given types.", New Object() {})
                    Throw New System.Exception(errMsg)
                End If
            End If
        End If

        Return tlvRetList
    End Function


End Module
