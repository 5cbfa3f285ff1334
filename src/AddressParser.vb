''' <summary>
''' Turns text or header-and-word data into EpcTag2 instances, with TagRegistry or PacketFactory as
''' the builder. Parse tries four text strategies in a fixed order and stops at the first one whose
''' Try wrapper reports success. The first three strategies pass their intermediate value to a
''' Resolve overload, which picks the factory. Each ParseX throws ArgumentException when its
''' strategy fails. Each TryParseX catches any exception, clears the result and returns a flag read
''' from embedded data.
''' </summary>
Friend NotInheritable Class AddressParser

#Region " RFIDUnit Getter"

    Public Shared Function Resolve(ByVal bits As BitVector3) As EpcTag2
        Return Resolve(bits.Header, bits.CopyWords())
    End Function

    ''' <summary>
    ''' Here the factory is chosen by the tag's sign bit rather than by IsValidPcWord as in the
    ''' header overloads. A set bit goes to PacketFactory and a clear bit to TagRegistry, and both
    ''' keep the tag's partition.
    ''' </summary>
    Public Shared Function Resolve(ByVal tag As EpcTag2) As EpcTag2
        If tag.IsSignBitSet Then
            Return PacketFactory.Create(tag.Partition, tag.Header, tag.CopyWords())
        End If
        Return TagRegistry.CreateTag(tag.Partition, tag.Header, tag.CopyWords())
    End Function

    Public Shared Function Resolve(ByVal header As UShort, ByVal words() As UShort) As EpcTag2
        ' A header passing TagBits.IsValidPcWord goes to TagRegistry, and any other header goes to
        ' PacketFactory. The cast gives both branches of If the one type EpcTag2.
        Return If(TagBits.IsValidPcWord(header), TagRegistry.CreateTag(header, words), CType(PacketFactory.Create(header, words), EpcTag2))
    End Function

    Public Shared Function Resolve(ByVal partition As Integer, ByVal header As UShort, ByVal words() As UShort) As EpcTag2
        Return If(TagBits.IsValidPcWord(header), TagRegistry.CreateTag(partition, header, words), CType(PacketFactory.Create(partition, header, words), EpcTag2))
    End Function


#End Region


#Region " RFIDUnit Getter-解码器"

    Public Shared Function Parse(ByVal text As String) As EpcTag2
        Dim tag As EpcTag2 = Nothing
        ' Order matters: text accepted by an earlier strategy never reaches a later one, so
        ' reordering can change which tag a string yields.
        If TryParseSource(text, tag) Then
            Return tag
        ElseIf TryParseLocal(text, tag) Then
            Return tag
        ElseIf TryParseNamed(text, tag) Then
            Return tag
        ElseIf TryParseAny(text, tag) Then
            Return tag
        End If

        ' Reached only when all four Try wrappers return False; the resource format string is
        ' filled with the input text.
        Throw New ArgumentException(String.Format(StringResources.ReadString(24168), text))
    End Function

    Public Shared Function TryParse(ByVal text As String, ByRef result As EpcTag2) As Boolean
        Try
            result = Parse(text)
            ' The result is reduced to 1 for Nothing and 0 otherwise, then compared with a value
            ' read from embedded data; that comparison is the returned flag.
            Return If(result Is Nothing, 1, 0) = EmbeddedData.ReadInt32(9732)
        Catch ex As Exception
            ' Any failure, including Parse's own ArgumentException, leaves result as Nothing.
            result = Nothing
            Return EmbeddedData.ReadInt32(9736) <> 0
        End Try
    End Function


    Public Shared Function ParseSource(ByVal text As String) As EpcTag2
        Dim bits As BitVector3 = Nothing
        If BitVector3.TryParseBits(text, bits) Then
            Return Resolve(bits)
        End If

        Throw New ArgumentException((String.Format(StringResources.ReadString(24231), text)))
    End Function

    Public Shared Function TryParseSource(ByVal text As String, ByRef result As EpcTag2) As Boolean
        Try
            result = ParseSource(text)
            Return If(result Is Nothing, 1, 0) = EmbeddedData.ReadInt32(9740)
        Catch ex As Exception
            result = Nothing
            Return EmbeddedData.ReadInt32(9744) <> 0
        End Try
    End Function

#End Region

#Region " RFIDUnit Getter-调制器"
    Public Shared Function ParseLocal(ByVal text As String) As EpcTag2
        Dim bits As BitVector3 = Nothing
        If BitVector3.TryParse(text, bits) Then
            Return Resolve(bits)
        End If

        Throw New ArgumentException((String.Format(StringResources.ReadString(24284), text)))
    End Function

    Public Shared Function TryParseLocal(ByVal text As String, ByRef result As EpcTag2) As Boolean
        Try
            result = ParseLocal(text)
            Return If(result Is Nothing, 1, 0) = EmbeddedData.ReadInt32(9748)
        Catch ex As Exception
            result = Nothing
            Return EmbeddedData.ReadInt32(9752) <> 0
        End Try
    End Function
#End Region

#Region " RFIDUnit Getter+逻辑单元"
    Public Shared Function ParseNamed(ByVal name As String) As EpcTag2
        Dim tag As EpcTag2 = Nothing
        ' Text accepted as an EpcTag2 is not returned directly but rebuilt through Resolve, so its
        ' sign bit picks the factory.
        If EpcTag2.TryParse(name, tag) Then
            Return Resolve(tag)
        End If

        Throw New ArgumentException((String.Format(StringResources.ReadString(24331), name)))
    End Function

    Public Shared Function TryParseNamed(ByVal name As String, ByRef result As EpcTag2) As Boolean
        Try
            result = ParseNamed(name)
            Return If(result Is Nothing, 1, 0) = EmbeddedData.ReadInt32(9756)
        Catch ex As Exception
            result = Nothing
            Return EmbeddedData.ReadInt32(9760) <> 0
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other strategies, this one bypasses Resolve. PacketFactory is tried first and
    ''' TagRegistry second, and whatever they produce is returned as EpcTag2.
    ''' </summary>
    Public Shared Function ParseAny(ByVal name As String) As EpcTag2
        Dim tag As EpcTag = Nothing
        If PacketFactory.TryParseText(name, tag) Then
            Return tag
        End If
        Dim otherTag As NonEpcTag = Nothing
        If TagRegistry.TryGetTag(name, otherTag) Then
            Return otherTag
        End If

        Throw New ArgumentException((String.Format(StringResources.ReadString(24380), name)))
    End Function

    Public Shared Function TryParseAny(ByVal name As String, ByRef result As EpcTag2) As Boolean
        Try
            result = ParseAny(name)
            Return If(result Is Nothing, 1, 0) = EmbeddedData.ReadInt32(9764)
        Catch ex As Exception
            result = Nothing
            Return EmbeddedData.ReadInt32(9768) <> 0
        End Try
    End Function
#End Region


End Class
