''' <summary>
''' Subclasses supply lookups of NonEpcTag by header and words, by partition as well, or by name,
''' and each lookup gets a Try wrapper that returns the tag through a ByRef argument and catches
''' every exception.
''' </summary>
Friend MustInherit Class LookupBase

    Public MustOverride Function IsSupported(parity As Byte) As Boolean
    Public MustOverride Function HasKey(name As String) As Boolean


    Public MustOverride Overloads Function Fetch(header As UShort, words() As UShort) As NonEpcTag
    Public MustOverride Overloads Function Fetch(partition As Integer, header As UShort, words() As UShort) As NonEpcTag
    Public MustOverride Function FetchByName(name As String) As NonEpcTag

    ''' <summary>
    ''' Returns whether the tag's null flag (1 for Nothing, 0 otherwise) equals an integer read from
    ''' EmbeddedData; after an exception, tag is Nothing and the result is whether another stored
    ''' integer is nonzero.
    ''' </summary>
    Public Function TryFetch(header As UShort, words() As UShort, ByRef tag As NonEpcTag) As Boolean
        Try
            tag = Fetch(header, words)
            Return If(tag Is Nothing, 1, 0) = EmbeddedData.ReadInt32(13612)
        Catch
            tag = Nothing
            Return EmbeddedData.ReadInt32(13616) <> 0
        End Try
    End Function

    ''' <summary>
    ''' Same pattern, also passing the partition through, with its own two stored integers.
    ''' </summary>
    Public Function TryFetch(partition As Integer, header As UShort, words() As UShort, ByRef tag As NonEpcTag) As Boolean
        Try
            tag = Fetch(partition, header, words)
            Return If(tag Is Nothing, 1, 0) = EmbeddedData.ReadInt32(13620)
        Catch
            tag = Nothing
            Return EmbeddedData.ReadInt32(13624) <> 0
        End Try
    End Function

    ''' <summary>
    ''' Same pattern, looked up by name.
    ''' </summary>
    Public Function TryFetchByName(name As String, ByRef tag As NonEpcTag) As Boolean
        Try
            tag = FetchByName(name)
            Return If(tag Is Nothing, 1, 0) = EmbeddedData.ReadInt32(13628)
        Catch
            tag = Nothing
            Return EmbeddedData.ReadInt32(13632) <> 0
        End Try
    End Function

End Class
