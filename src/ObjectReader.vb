''' <summary>
''' Decodes big-endian bytes into protocol message objects and turns numeric codes into names.
''' ReadObject wraps raw bytes in a BigEndianReader when needed and passes the reader to
''' ReadMessage, which reads a type code with ProtocolMessage.ReadFlags and builds the matching
''' message class from that same reader. One type code goes to ReadParameter instead. ReadParameter
''' first offers the reader to an optional fallback resolver set through SetFallbackResolver, and
''' builds a DataBlock if that gives nothing. The resolver lives in a single Shared field, so
''' setting it affects every later read in the process. LookupName does not read any stream and only
''' maps a code to a string resource, or to Nothing.
''' </summary>
Friend NotInheritable Class ObjectReader

    ''' <summary>
    ''' Convenience overload that puts a new BigEndianReader over the whole array and decodes one
    ''' message from it. Any bytes left after that message are ignored.
    ''' </summary>
    Public Shared Function ReadObject(ByVal data As Byte()) As ProtocolMessage
        Return ReadObject(New BigEndianReader(data))
    End Function

    ''' <summary>
    ''' Decodes one message starting at the reader's current position. Callers who pass their own
    ''' reader can decode several messages in a row from one buffer.
    ''' </summary>
    Public Shared Function ReadObject(ByVal reader As BigEndianReader) As ProtocolMessage
        Dim message As ProtocolMessage = ReadMessage(reader)
        Return message
    End Function

    ''' <summary>
    ''' Replaces the resolver for every caller, because the field is Shared. Passing Nothing
    ''' restores the default, where every parameter-type message becomes a DataBlock.
    ''' </summary>
    Public Shared Sub SetFallbackResolver(ByVal value As FallbackResolver)
        _fallbackResolver = value
    End Sub

    ''' <summary>
    ''' Holds the resolver used by ReadParameter. It starts as Nothing, so by default no resolver
    ''' runs.
    ''' </summary>
    Private Shared _fallbackResolver As FallbackResolver = Nothing

    ''' <summary>
    ''' Widens the byte to UShort so that both overloads share one table. For example, byte 10 and
    ''' UShort 10 return the same name.
    ''' </summary>
    Public Shared Function LookupName(ByVal code As Byte) As String
        Return LookupName(CUShort(code))
    End Function

    ''' <summary>
    ''' Returns a name from StringResources for a known code, or Nothing for any code not in the
    ''' table, so callers must handle Nothing.
    ''' </summary>
    Public Shared Function LookupName(ByVal code As UShort) As String
        ' The integer read at offset 5072 acts as a base, and the cases match the distance from
        ' that base rather than the raw code. If the base were B, code B+19 would return the
        ' string at 8702. Code B+4 matches no case. A code below B gives a negative difference in
        ' the Integer subtraction, which also falls through to Case Else.
        Select Case code - EmbeddedData.ReadInt32(5072)
            Case 0
                Return StringResources.ReadString(8590)
            Case 10
                Return StringResources.ReadString(8637)
            Case 19
                Return StringResources.ReadString(8702)
            Case 29
                Return StringResources.ReadString(8723)
            Case 20
                Return StringResources.ReadString(8762)
            Case 30
                Return StringResources.ReadString(8789)
            Case 21
                Return StringResources.ReadString(8834)
            Case 31
                Return StringResources.ReadString(8859)
            Case 22
                Return StringResources.ReadString(8902)
            Case 32
                Return StringResources.ReadString(8925)
            Case 23
                Return StringResources.ReadString(8966)
            Case 33
                Return StringResources.ReadString(8993)
            Case 24
                Return StringResources.ReadString(9038)
            Case 34
                Return StringResources.ReadString(9067)
            Case 25
                Return StringResources.ReadString(9114)
            Case 35
                Return StringResources.ReadString(9137)
            Case 39
                Return StringResources.ReadString(9178)
            Case 49
                Return StringResources.ReadString(9207)
            Case 40
                Return StringResources.ReadString(9254)
            Case 50
                Return StringResources.ReadString(9289)
            Case 41
                Return StringResources.ReadString(9342)
            Case 51
                Return StringResources.ReadString(9377)
            Case 42
                Return StringResources.ReadString(9430)
            Case 52
                Return StringResources.ReadString(9467)
            Case 43
                Return StringResources.ReadString(9522)
            Case 53
                Return StringResources.ReadString(9553)
            Case 44
                Return StringResources.ReadString(9602)
            Case 54
                Return StringResources.ReadString(9637)
            Case 1
                Return StringResources.ReadString(9690)
            Case 11
                Return StringResources.ReadString(9725)
            Case 2
                Return StringResources.ReadString(9778)
            Case 12
                Return StringResources.ReadString(9813)
            Case 13
                Return StringResources.ReadString(9866)
            Case 3
                Return StringResources.ReadString(9899)
            Case 59
                Return StringResources.ReadString(9950)
            Case 60
                Return StringResources.ReadString(9971)
            Case 62
                Return StringResources.ReadString(10004)
            Case 61
                Return StringResources.ReadString(10055)
            Case 71
                Return StringResources.ReadString(10074)
            Case 63
                Return StringResources.ReadString(10101)
            Case 99
                Return StringResources.ReadString(10152)
            ' Codes that are not listed, such as offsets 4 to 9 from the base, return Nothing
            ' rather than throwing.
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Each branch hands the same reader to the chosen constructor, so the reader's position after
    ''' this call depends on that constructor.
    ''' </summary>
    Private Shared Function ReadMessage(ByVal reader As BigEndianReader) As ProtocolMessage
        Dim msg As String
        ' Reads the type code that picks the message class. This must happen before any
        ' constructor runs, since each constructor is given the reader after the code has already
        ' been read.
        Dim typeCode As UShort = ProtocolMessage.ReadFlags(reader)
        ' Each case compares against an integer read from EmbeddedData at offsets four bytes
        ' apart, from 5076 to 5240. The cases are tested in order and the first match wins, so if
        ' two stored values were equal, the later class could never be chosen.
        Select Case typeCode
            Case EmbeddedData.ReadInt32(5076)
                Return New GetReaderCapabilities(reader)
            Case EmbeddedData.ReadInt32(5080)
                Return New GetReaderCapabilitiesResponse(reader)
            Case EmbeddedData.ReadInt32(5084)
                Return New AddRospec(reader)
            Case EmbeddedData.ReadInt32(5088)
                Return New AddRospecResponse(reader)
            Case EmbeddedData.ReadInt32(5092)
                Return New DeleteRospec(reader)
            Case EmbeddedData.ReadInt32(5096)
                Return New DeleteRospecResponse(reader)
            Case EmbeddedData.ReadInt32(5100)
                Return New StartRospec(reader)
            Case EmbeddedData.ReadInt32(5104)
                Return New StartRospecResponse(reader)
            Case EmbeddedData.ReadInt32(5108)
                Return New StopRospec(reader)
            Case EmbeddedData.ReadInt32(5112)
                Return New StopRospecResponse(reader)
            Case EmbeddedData.ReadInt32(5116)
                Return New EnableRospecMessage(reader)
            Case EmbeddedData.ReadInt32(5120)
                Return New EnableRospecResponseMessage(reader)
            Case EmbeddedData.ReadInt32(5124)
                Return New DisableRospecMessage(reader)
            Case EmbeddedData.ReadInt32(5128)
                Return New DisableRospecResponseMessage(reader)
            Case EmbeddedData.ReadInt32(5132)
                Return New GetRospecsMessage(reader)
            Case EmbeddedData.ReadInt32(5136)
                Return New GetRospecsResponseMessage(reader)
            Case EmbeddedData.ReadInt32(5140)
                Return New AddAccessSpecMessage(reader)
            Case EmbeddedData.ReadInt32(5144)
                Return New AddAccessSpecResponseMessage(reader)
            Case EmbeddedData.ReadInt32(5148)
                Return New DeleteAccessSpecMessage(reader)
            Case EmbeddedData.ReadInt32(5152)
                Return New DeleteAccessSpecResponse(reader)
            Case EmbeddedData.ReadInt32(5156)
                Return New EnableAccessSpec(reader)
            Case EmbeddedData.ReadInt32(5160)
                Return New EnableAccessSpecResponse(reader)
            Case EmbeddedData.ReadInt32(5164)
                Return New DisableAccessSpec(reader)
            Case EmbeddedData.ReadInt32(5168)
                Return New DisableAccessSpecResponse(reader)
            Case EmbeddedData.ReadInt32(5172)
                Return New GetAccessSpecs(reader)
            Case EmbeddedData.ReadInt32(5176)
                Return New GetAccessSpecsResponse(reader)
            Case EmbeddedData.ReadInt32(5180)
                Return New ClientRequestOp(reader)
            Case EmbeddedData.ReadInt32(5184)
                Return New ClientRequestOpResponse(reader)
            Case EmbeddedData.ReadInt32(5188)
                Return New GetReaderConfigMessage(reader)
            Case EmbeddedData.ReadInt32(5192)
                Return New GetReaderConfigResponse(reader)
            Case EmbeddedData.ReadInt32(5196)
                Return New SetReaderConfigMessage(reader)
            Case EmbeddedData.ReadInt32(5200)
                Return New SetReaderConfigResponse(reader)
            Case EmbeddedData.ReadInt32(5204)
                Return New CloseConnectionMessage(reader)
            Case EmbeddedData.ReadInt32(5208)
                Return New CloseConnectionResponse(reader)
            Case EmbeddedData.ReadInt32(5212)
                Return New GetReportMessage(reader)
            Case EmbeddedData.ReadInt32(5216)
                Return New RoAccessReport(reader)
            Case EmbeddedData.ReadInt32(5220)
                Return New ReaderEventNotification(reader)
            Case EmbeddedData.ReadInt32(5224)
                Return New KeepAlive(reader)
            Case EmbeddedData.ReadInt32(5228)
                Return New KeepAliveAck(reader)
            Case EmbeddedData.ReadInt32(5232)
                Return New EnableEventsAndReports(reader)
            ' This one code is decoded as a parameter, not as a message class, so the fallback
            ' resolver can supply a specialised type.
            Case EmbeddedData.ReadInt32(5236)
                Return ReadParameter(reader)
            Case EmbeddedData.ReadInt32(5240)
                Return New ErrorMessage(reader)
            ' An unknown code stops decoding with a general Exception whose text includes the
            ' code, so callers cannot skip an unrecognised message and keep reading.
            Case Else
                msg = String.Format(StringResources.ReadString(10179), typeCode)
                Throw New Exception(msg)
        End Select
    End Function

    ''' <summary>
    ''' Returns the resolver's result when there is one, and otherwise a DataBlock built from the
    ''' reader.
    ''' </summary>
    Private Shared Function ReadParameter(ByVal reader As BigEndianReader) As ParameterBase
        Dim result As ParameterBase = Nothing
        ' The field is read once per call, so a resolver set later only affects later reads.
        If _fallbackResolver IsNot Nothing Then
            result = _fallbackResolver(reader)
        End If
        ' A resolver that returns Nothing falls back to DataBlock. DataBlock then reads from
        ' wherever the resolver left the reader, so a resolver that declines should not consume
        ' bytes.
        If result Is Nothing Then
            result = New DataBlock(reader)
        End If
        Return result
    End Function

    ''' <summary>
    ''' A resolver gets the reader just after the type code. It returns a ParameterBase to use, or
    ''' Nothing to let DataBlock handle the data.
    ''' </summary>
    Public Delegate Function FallbackResolver(ByVal br As BigEndianReader) As ParameterBase

End Class
