' Turns tag memory words or tag text into EpcTag objects, and maps header byte values to display
' names and integer codes. The word-based Create reads a header byte from the data, picks a
' concrete tag class for it, and wraps any constructor failure in an InvalidTag. ParseText does
' the same for text by matching patterns, splitting out one field and calling that type's Parse
' method. Each Try variant wraps its counterpart and clears the output on any exception. GetName,
' GetCode and IsKnown switch on the same header values as Create, so adding a tag type means
' updating every Select and GetNames together.
Imports System.Text.RegularExpressions

Friend NotInheritable Class PacketFactory

    ''' <summary>
    ''' Creates the tag from its memory words.
    ''' </summary>
    ''' <param name="addr">Protocol control word.</param>
    ''' <param name="data">Tag memory words.</param>
    ''' <returns>Tag if possible, throws exception or returns null if not</returns>
    ''' 
    Public Shared Function Create(ByVal addr As UShort, ByVal data() As UShort) As EpcTag
        ' Passes a stored type value to the three-argument Create. Whether that value falls below
        ' Create's threshold decides if the type is then derived from the protocol control word.
        Return Create(EmbeddedData.ReadInt32(10084), addr, data)
    End Function

    ''' <summary>
    ''' Tries to create the tag from its memory words. (No exceptions)
    ''' </summary>
    ''' <param name="addr">Protocol control word.</param>
    ''' <param name="data">Tag memory words.</param>
    ''' <param name="response">Tag</param>
    ''' <returns>Success or failure.</returns>
    ''' 
    Public Shared Function TryCreate(ByVal addr As UShort, ByVal data() As UShort, ByRef response As EpcTag) As Boolean
        Try
            response = Create(addr, data)
            ' Success compares a 1 or 0 for a null response against a stored constant. A returned
            ' InvalidTag is not null, so it counts the same as a decoded tag.
            Return If(response Is Nothing, 1, 0) = EmbeddedData.ReadInt32(10088)
        Catch ex As Exception
            response = Nothing
            ' Reached only for exceptions that Create lets escape, such as too-short data or a
            ' failed header extraction. Constructor errors never get here because Create turns
            ' them into an InvalidTag.
            Return EmbeddedData.ReadInt32(10092) <> 0
        End Try
    End Function

    ''' <summary>
    ''' Creates the tag from its memory words.
    ''' </summary>
    ''' <param name="i_iType">Tag type.</param>
    ''' <param name="addr">Protocol control word.</param>
    ''' <param name="data">Tag memory words.</param>
    ''' <returns>Tag if possible, throws exception or returns null if not</returns>
    ''' 
    Public Shared Function Create(ByVal i_iType As Integer, ByVal addr As UShort, ByVal data() As UShort) As EpcTag
        If i_iType < EmbeddedData.ReadInt32(10096) Then
            ' When the caller gives no usable type, the type is the length field that TagBits
            ' extracts from the control word, scaled by a stored factor. Only the UnprogrammedEpc,
            ' UndefinedEpc and InvalidTag paths use the result.
            i_iType = TagBits.GetPcLength(addr) * EmbeddedData.ReadInt32(10100)
        End If

        ' Data shorter than the stored minimum throws before any word is indexed. This protects
        ' the header read below from an out-of-range index.
        If data.Length < EmbeddedData.ReadInt32(10104) Then
            Throw New System.ArgumentException(StringResources.ReadString(6513), StringResources.ReadString(6680))
        End If

        Dim cmd As Byte = 0
        ' The header byte is the top bits of one stored-index word, shifted right by a stored
        ' count. This sits outside the Try, so a failure here reaches the caller instead of
        ' becoming an InvalidTag.
        cmd = CByte(data(EmbeddedData.ReadInt32(10108)) >> EmbeddedData.ReadInt32(10112))

        Try
            ' Header 46 has no case here and falls through to UndefinedEpc along with every other
            ' unlisted value.
            Select Case cmd
                Case 0 : Return New UnprogrammedEpc(i_iType, addr, data)
                Case 44 : Return New Gdti96Tag(addr, data)
                Case 45 : Return New Gsrn96Tag(addr, data)
                Case 47 : Return New DoD96Tag(addr, data)
                Case 48 : Return New Sgtin96(addr, data)
                Case 49 : Return New Sscc96Tag(addr, data)
                Case 50 : Return New Sgln96Tag(addr, data)
                Case 51 : Return New Grai96Identifier(addr, data)
                Case 52 : Return New Giai96Tag(addr, data)
                Case 53 : Return New Gid96Tag(addr, data)
                Case 54 : Return New Sgtin198Tag(addr, data)
                Case 55 : Return New GraiTag(addr, data)
                Case 56 : Return New GiaiTagId(addr, data)
                Case 57 : Return New SglnEpc(addr, data)
                Case 58 : Return New GdtiTag(addr, data)
                ' Unlisted headers still produce a tag, which keeps the caller's type and raw
                ' words.
                Case Else : Return New UndefinedEpc(i_iType, addr, data)
            End Select
        Catch ex As Exception
            ' Any exception thrown by a tag constructor is kept inside an InvalidTag with the
            ' type, control word and data. Callers therefore get an object back rather than an
            ' error for a malformed body.
            Return New InvalidTag(i_iType, addr, data, ex)
        End Try
    End Function

    ''' <summary>
    ''' Tries to create the tag from its memory words. (No exceptions)
    ''' </summary>
    ''' <param name="i_iType">Tag type.</param>
    ''' <param name="addr">Protocol control word.</param>
    ''' <param name="data">Tag memory words.</param>
    ''' <returns>Success or failure.</returns>
    ''' 
    Public Shared Function TryCreate(ByVal i_iType As Integer, ByVal addr As UShort, ByVal data() As UShort, ByRef response As EpcTag) As Boolean
        Try
            response = Create(i_iType, addr, data)
            ' Same success rule as the two-argument TryCreate, applied to the explicit-type
            ' Create.
            Return If(response Is Nothing, 1, 0) = EmbeddedData.ReadInt32(10116)
        Catch ex As Exception
            response = Nothing
            Return EmbeddedData.ReadInt32(10120) <> 0
        End Try
    End Function

    ''' <summary>
    ''' Parses a tag string.
    ''' </summary>
    ''' <param name="response">Tag string.</param>
    ''' 
    Public Shared Function ParseText(ByVal response As String) As EpcTag
        ' Input matching this first pattern gets a stored prefix, so it can then be checked
        ' against the second pattern below.
        If Regex.IsMatch(response, StringResources.ReadString(25868)) Then
            response = StringResources.ReadString(25135) + response
        End If

        ' Only text matching the second pattern is dispatched. Anything else reaches the throw at
        ' the end.
        If Regex.IsMatch(response, StringResources.ReadString(25905)) Then
            ' VB sizes the array as an upper bound, so a stored count of n gives n elements. Only
            ' one slot is assigned, and any others keep the default character.
            Dim separators(EmbeddedData.ReadInt32(10124) - 1) As Char
            separators(EmbeddedData.ReadInt32(10128)) = ChrW(EmbeddedData.ReadInt32(10132))
            Dim csData() As String = response.Split(separators)
            ' One field of the split text selects the parser, and the full unsplit string is
            ' passed on.
            Select Case csData(EmbeddedData.ReadInt32(10136))

                Case StringResources.ReadString(25966) : Return Gdti96Tag.Parse(response)
                Case StringResources.ReadString(25981) : Return Gsrn96Tag.Parse(response)
                Case StringResources.ReadString(22827) : Return DoD96Tag.Parse(response)
                Case StringResources.ReadString(25996) : Return Sgtin96.Parse(response)
                ' SSCC and the 198-bit SGTIN types are parsed with ParseUri, while the others use
                ' Parse.
                Case StringResources.ReadString(26013) : Return Sscc96Tag.ParseUri(response)
                Case StringResources.ReadString(26028) : Return Sgln96Tag.Parse(response)
                Case StringResources.ReadString(26043) : Return Grai96Identifier.Parse(response)
                Case StringResources.ReadString(26058) : Return Giai96Tag.Parse(response)
                Case StringResources.ReadString(26073) : Return Gid96Tag.Parse(response)
                Case StringResources.ReadString(26086) : Return Sgtin198Tag.ParseUri(response)
                Case StringResources.ReadString(26105) : Return GraiTag.Parse(response)
                Case StringResources.ReadString(26122) : Return GiaiTagId.Parse(response)
                Case StringResources.ReadString(26139) : Return SglnEpc.Parse(response)
                Case StringResources.ReadString(26156) : Return GdtiTag.Parse(response)
                Case Else
                    Throw New System.ArgumentException(StringResources.ReadString(26173))

            End Select
        End If
        ' Thrown for text that failed the second pattern. An unrecognised field throws its own
        ' exception above.
        Throw New System.ArgumentException(StringResources.ReadString(26230))
    End Function

    ''' <summary>
    ''' Tries to parse a tag string.
    ''' </summary>
    ''' <param name="response">Tag string.</param>
    ''' 
    Public Shared Function TryParseText(ByVal response As String, ByRef cResponse As EpcTag) As Boolean
        Try
            cResponse = ParseText(response)
            ' The null test against a stored constant decides success, and parse exceptions are
            ' absorbed by the Catch below.
            Return If(cResponse Is Nothing, 1, 0) = EmbeddedData.ReadInt32(10252)
        Catch ex As Exception
            cResponse = Nothing
            Return EmbeddedData.ReadInt32(10256) <> 0
        End Try
    End Function

    ''' <summary>
    ''' Returns a list of the supported tag types.
    ''' </summary>
    ''' <returns>List of the supported tag types.</returns>
    ''' 
    Public Shared Function GetNames() As String()
        ' The array length is a stored count, and fifteen slots are filled at stored indices.
        ' These are the same fifteen strings GetName returns for its listed headers.
        Dim alsNames(EmbeddedData.ReadInt32(10260) - 1) As String
        alsNames(EmbeddedData.ReadInt32(10264)) = StringResources.ReadString(22563)
        alsNames(EmbeddedData.ReadInt32(10268)) = StringResources.ReadString(26287)
        alsNames(EmbeddedData.ReadInt32(10272)) = StringResources.ReadString(26302)
        alsNames(EmbeddedData.ReadInt32(10276)) = StringResources.ReadString(26319)
        alsNames(EmbeddedData.ReadInt32(10280)) = StringResources.ReadString(26334)
        alsNames(EmbeddedData.ReadInt32(10284)) = StringResources.ReadString(26351)
        alsNames(EmbeddedData.ReadInt32(10288)) = StringResources.ReadString(26364)
        alsNames(EmbeddedData.ReadInt32(10292)) = StringResources.ReadString(26379)
        alsNames(EmbeddedData.ReadInt32(10296)) = StringResources.ReadString(26396)
        alsNames(EmbeddedData.ReadInt32(10300)) = StringResources.ReadString(26411)
        alsNames(EmbeddedData.ReadInt32(10304)) = StringResources.ReadString(26426)
        alsNames(EmbeddedData.ReadInt32(10308)) = StringResources.ReadString(26443)
        alsNames(EmbeddedData.ReadInt32(10312)) = StringResources.ReadString(26460)
        alsNames(EmbeddedData.ReadInt32(10316)) = StringResources.ReadString(26479)
        alsNames(EmbeddedData.ReadInt32(10320)) = StringResources.ReadString(26494)

        Return alsNames
    End Function

    ''' <summary>
    ''' The header cases match Create's Select. Any other value, including 46, returns a separate
    ''' fallback string that is not among the GetNames entries.
    ''' </summary>
    Public Shared Function GetName(ByVal i_lType As Byte) As String
        Select Case i_lType
            Case 0 : Return StringResources.ReadString(26494)
            Case 44 : Return StringResources.ReadString(26287)
            Case 45 : Return StringResources.ReadString(26396)
            Case 47 : Return StringResources.ReadString(22563)
            Case 48 : Return StringResources.ReadString(26443)
            Case 49 : Return StringResources.ReadString(26479)
            Case 50 : Return StringResources.ReadString(26411)
            Case 51 : Return StringResources.ReadString(26364)
            Case 52 : Return StringResources.ReadString(26319)
            Case 53 : Return StringResources.ReadString(26351)
            Case 54 : Return StringResources.ReadString(26460)
            Case 55 : Return StringResources.ReadString(26379)
            Case 56 : Return StringResources.ReadString(26334)
            Case 57 : Return StringResources.ReadString(26426)
            Case 58 : Return StringResources.ReadString(26302)
        End Select

        Return StringResources.ReadString(26527)
    End Function

    ''' <summary>
    ''' Maps the same headers as GetName to stored integers, and every other value to a stored
    ''' default. IsKnown relies on these values through its threshold comparison.
    ''' </summary>
    Public Shared Function GetCode(ByVal i_lType As Byte) As Integer
        Select Case i_lType
            Case 0 : Return EmbeddedData.ReadInt32(10324)
            Case 44 : Return EmbeddedData.ReadInt32(10328)
            Case 45 : Return EmbeddedData.ReadInt32(10332)
            Case 47 : Return EmbeddedData.ReadInt32(10336)
            Case 48 : Return EmbeddedData.ReadInt32(10340)
            Case 49 : Return EmbeddedData.ReadInt32(10344)
            Case 50 : Return EmbeddedData.ReadInt32(10348)
            Case 51 : Return EmbeddedData.ReadInt32(10352)
            Case 52 : Return EmbeddedData.ReadInt32(10356)
            Case 53 : Return EmbeddedData.ReadInt32(10360)
            Case 54 : Return EmbeddedData.ReadInt32(10364)
            Case 55 : Return EmbeddedData.ReadInt32(10368)
            Case 56 : Return EmbeddedData.ReadInt32(10372)
            Case 57 : Return EmbeddedData.ReadInt32(10376)
            Case 58 : Return EmbeddedData.ReadInt32(10380)
        End Select

        Return EmbeddedData.ReadInt32(10384)
    End Function

    ''' <summary>
    ''' Returns if the header code is a known tag type.
    ''' </summary>
    ''' <param name="i_cCommand">Header code.</param>
    ''' <returns>Known or not.</returns>
    ''' 
    Public Shared Function IsKnown(ByVal i_cCommand As Byte) As Boolean
        ' One stored header value is always rejected first. For the rest, the answer depends on
        ' whether GetCode's value lies below a stored threshold, with both outcomes returning
        ' stored flags.
        If i_cCommand <> EmbeddedData.ReadInt32(10388) Then
            If GetCode(i_cCommand) < EmbeddedData.ReadInt32(10392) Then
                Return EmbeddedData.ReadInt32(10396) <> 0
            End If
        End If
        Return EmbeddedData.ReadInt32(10400) <> 0
    End Function

End Class
