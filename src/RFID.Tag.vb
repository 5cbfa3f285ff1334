' EpcTag wraps a tag's PC word and its payload words. Every constructor path ends in SetParts,
' which checks the PC word, hands the bits, PC and words to the base Initialize, and then checks
' the PC length. The shared Create and TryCreate factories build tags from raw words or from a
' BitVector3. UriPrefix and IdUri wrap bodies that subclasses supply, and the ASCII helpers
' convert between strings and bytes against a stored pattern.
Imports System.Text.RegularExpressions

''' <summary>
''' Base class for all tag formats we support
''' </summary>
<CLSCompliant(False)> Friend Class EpcTag
    Inherits EpcTag2

    ''' <summary>
    ''' The standard prefix for all URI TAG notation
    ''' </summary>
    Public Const TagUriPrefix As String = "urn:epc:tag:"
    Public Const IdUriPrefix As String = "urn:epc:id:"

    Public Const SchemePattern As String = "[a-z]+-[0-9]+"
    Public Const AnyPattern As String = ".+"
    ''' <summary>
    ''' Combines the tag prefix, SchemePattern and AnyPattern, anchored at both ends; for example
    ''' "urn:epc:tag:abc-96:x" matches, while an upper-case scheme or an empty remainder does not.
    ''' </summary>
    Public Const TagUriPattern As String = "^urn:epc:tag:[a-z]+-[0-9]+:.+$"
    ''' <summary>
    ''' Unlike TagUriPattern, this has no URN prefix, so it matches only the scheme and body part of
    ''' an identifier.
    ''' </summary>
    Public Const IdUriPattern As String = "^[a-z]+-[0-9]+:.+$"

    ''' <summary>
    ''' The ASCII ranges "%-/" and ":-?" cover the characters % through / and : through ?.
    ''' </summary>
    Protected Const UriCharPattern As String = "[!""%-/0-9:-?A-Z_a-z]"

    Protected Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The base default constructor runs implicitly before SetParts validates and stores the parts.
    ''' </summary>
    Protected Sub New(ByVal bits As Integer, ByVal pc As UShort, ByVal words() As UShort)
        SetParts(bits, pc, words)
    End Sub
    Protected Sub New(ByVal bits As Integer, ByVal words() As UShort)
        ' The PC word gets its length from the bit count rounded up to whole words, plus a flag
        ' and a byte read from EmbeddedData.
        Dim pc As UShort = TagBits.BuildPcWord(TagBits.CeilingDivide(bits), EmbeddedData.ReadInt32(10068) <> 0, CByte(EmbeddedData.ReadInt32(10072)))
        SetParts(bits, pc, words)
    End Sub
    Protected Sub New(ByVal bits As Integer, ByVal filterValue As Byte)
        Dim pc As UShort = TagBits.BuildPcWord(TagBits.CeilingDivide(bits), EmbeddedData.ReadInt32(10076) <> 0, CByte(EmbeddedData.ReadInt32(10080)))
        ' The payload is a fresh word array from CreateBits, so the only nonzero bits it can hold
        ' are the shifted filter value.
        Dim words() As UShort = CreateBits(TagBits.CeilingDivide(bits), filterValue)
        SetParts(bits, pc, words)
    End Sub

    ''' <summary>
    ''' Validate is the only check; any exception it throws is caught and turned into the
    ''' catch-branch result, so callers never see validation errors here.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
        Get
            Try
                Validate()
                Return EmbeddedData.ReadInt32(9964) <> 0
            Catch ex As Exception
                Return EmbeddedData.ReadInt32(9968) <> 0
            End Try
        End Get
    End Property

    Public ReadOnly Property Filter() As Byte
        Get
            ' A word array shorter than the threshold has no filter word, so it throws instead of
            ' indexing past the end.
            If Words.Length < EmbeddedData.ReadInt32(9972) Then
                Throw New System.Exception(StringResources.ReadString(6513))
            End If
            ' CByte throws OverflowException if the shifted word is above 255.
            Return CByte(Words(EmbeddedData.ReadInt32(9976)) >> EmbeddedData.ReadInt32(9980))
        End Get
    End Property

    ''' <summary>
    ''' The base TagUriBody returns Nothing, so this property yields Nothing unless a subclass
    ''' supplies a body.
    ''' </summary>
    Public Overrides ReadOnly Property UriPrefix() As String
        Get
            Dim body As String = TagUriBody
            If body Is Nothing Then Return Nothing
            Return StringResources.ReadString(25135) & body & StringResources.ReadString(6560)
        End Get
    End Property

    Public Overridable ReadOnly Property IdUri() As String
        Get
            Dim body As String = IdUriBody
            If body Is Nothing Then Return Nothing
            Return StringResources.ReadString(25160) & body & StringResources.ReadString(6560)
        End Get
    End Property


#Region "Static classes"

    Public Shared Function Create(ByVal tag As BitVector3) As EpcTag
        ' The BitVector3 header serves as the PC word, and the words are copied before they are
        ' stored.
        Return Create(tag.Header, tag.CopyWords())
    End Function
    Public Shared Function Create(ByVal pc As UShort, ByVal words() As UShort) As EpcTag
        ' The bit count assumes full 16-bit words; for example, 6 words give 96 bits.
        Return New EpcTag(words.Length * 16, pc, words)
    End Function
    ''' <summary>
    ''' Any exception from Create is swallowed, and tag is set to Nothing so the out value is never
    ''' left stale.
    ''' </summary>
    Public Shared Function TryCreate(ByVal pc As UShort, ByVal words() As UShort, ByRef tag As EpcTag) As Boolean
        Try
            tag = Create(pc, words)
            Return EmbeddedData.ReadInt32(9984) <> 0
        Catch
            tag = Nothing
            Return EmbeddedData.ReadInt32(9988) <> 0
        End Try
    End Function
    Public Shared Function Create(ByVal bits As Integer, ByVal pc As UShort, ByVal words() As UShort) As EpcTag
        Return New EpcTag(bits, pc, words)
    End Function
    Public Shared Function TryCreate(ByVal bits As Integer, ByVal pc As UShort, ByVal words() As UShort, ByRef tag As EpcTag) As Boolean
        Try
            tag = Create(bits, pc, words)
            Return EmbeddedData.ReadInt32(9992) <> 0
        Catch
            tag = Nothing
            Return EmbeddedData.ReadInt32(9996) <> 0
        End Try
    End Function

    Public Shared Function MatchesPattern(ByVal test As String) As Boolean
        ' Regex.IsMatch throws ArgumentNullException when test is Nothing.
        Return Regex.IsMatch(test, StringResources.ReadString(25183))
    End Function

    ''' <summary>
    ''' Enforce ascii characters only
    ''' </summary>
    Public Shared Function EncodeAscii(ByVal test As String) As Byte()
        ' Trimming first means surrounding whitespace is neither checked nor encoded, and a
        ' Nothing input throws NullReferenceException here.
        test = test.Trim
        If Not MatchesPattern(test) Then
            Throw New System.Exception(StringResources.ReadString(25230))
        End If
        Return System.Text.Encoding.ASCII.GetBytes(test)
    End Function

    ''' <summary>
    ''' Decode array of bytes into an ASCII String
    ''' </summary>
    Public Shared Function DecodeAscii(ByVal bytes() As Byte) As String
        If bytes Is Nothing Then Return ""
        Dim l As Integer = bytes.Length
        ' Trailing bytes equal to the stored padding value are dropped from the end before
        ' decoding.
        While l > EmbeddedData.ReadInt32(10004) AndAlso bytes(l - EmbeddedData.ReadInt32(10008)) = EmbeddedData.ReadInt32(10012)
            l -= EmbeddedData.ReadInt32(10000)
        End While
        If l = EmbeddedData.ReadInt32(10016) Then Return ""
        ' ReDim Preserve creates a new, shorter array for the local parameter, so the caller's
        ' array keeps its original length.
        ReDim Preserve bytes(l - EmbeddedData.ReadInt32(10020))
        Dim val As String = System.Text.Encoding.ASCII.GetString(bytes, EmbeddedData.ReadInt32(10028), bytes.Length)
        If Not MatchesPattern(val) Then
            Throw New System.Exception(StringResources.ReadString(25293))
        End If
        Return val
    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' The PC validity and low-byte checks run before Initialize, but the length check runs after
    ''' it, so that failure throws once the base state is already set.
    ''' </summary>
    Protected Sub SetParts(ByVal bits As Integer, ByVal pc As UShort, ByVal words() As UShort)
        If Not TagBits.IsValidPcWord(pc) Then
            Dim msg As String = String.Format(StringResources.ReadString(25386), pc)
            Throw New System.ArgumentException(msg, StringResources.ReadString(5233))
        End If
        Dim lowByte As Byte = TagBits.GetLowByte(pc)
        If lowByte <> EmbeddedData.ReadInt32(10032) Then
            Dim msg As String = String.Format(StringResources.ReadString(25485), pc, lowByte, CByte(EmbeddedData.ReadInt32(10036)))
            Throw New System.ArgumentException(msg, StringResources.ReadString(5233))
        End If
        Initialize(bits, pc, words)
        Dim l As Integer = TagBits.GetPcLength(pc)
        If l < EmbeddedData.ReadInt32(10040) Then
            Dim msg As String = String.Format(StringResources.ReadString(25621), pc, l, EmbeddedData.ReadInt32(10044))
            Throw New System.ArgumentException(msg, StringResources.ReadString(5233))
        End If
    End Sub
    ''' <summary>
    ''' Filter reads Words, which exist only after the first SetParts call, so the filter is
    ''' compared first and Validate runs last.
    ''' </summary>
    Protected Sub SetParts(ByVal bits As Integer, ByVal pc As UShort, ByVal words() As UShort, ByVal expectedFilter As Byte)
        SetParts(bits, pc, words)
        If Filter <> expectedFilter Then
            Dim msg As String = String.Format(StringResources.ReadString(25761), Filter, expectedFilter)
            Throw New System.ArgumentException(msg, StringResources.ReadString(6680))
        End If
        Validate()
    End Sub

    Protected Overridable ReadOnly Property TagUriBody() As String
        Get
            Return Nothing
        End Get
    End Property

    Protected Overridable ReadOnly Property IdUriBody() As String
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Any exception from GetBody propagates, and IsValid relies on that to report failure.
    ''' </summary>
    Protected Overridable Sub Validate()
        Dim body As String = GetBody()
    End Sub

    Protected Shared Function CreateBits(ByVal length As Integer, ByVal filterValue As Byte) As UShort()
        ' The array has as many words as length minus a stored offset, and every word is zero by
        ' default.
        Dim remainder As UShort() = New UShort(length - EmbeddedData.ReadInt32(10048)) {}
        ' The filter is written only when the array is long enough, and it is shifted into the
        ' high bits that Filter later shifts back down.
        If length > EmbeddedData.ReadInt32(10056) Then remainder(EmbeddedData.ReadInt32(10060)) = CUShort(filterValue) << EmbeddedData.ReadInt32(10064)
        Return remainder
    End Function

#End Region

End Class
