''' <summary>
''' Minimal abstract base class for Mellelio RFID tags.
''' </summary>
<System.CLSCompliant(False), DebuggerDisplay("{ToString(),nq}")> _
Friend MustInherit Class MellelioTag
    Inherits NonEpcTag
    Public Const SchemeName3 As String = "mellelio"
    Public Const UrnPrefix As String = "urn:mellelio:tag:"
    Public Const TagPattern As String = "[a-z]+-[0-9]+"
    Public Const ValuePattern As String = ".+"
    ''' <summary>
    ''' UrnPattern is UrnPrefix followed by TagPattern, a colon and ValuePattern, anchored at both
    ''' ends, and TagValuePattern is the same without the prefix. For example
    ''' "urn:mellelio:tag:abc-12:x" matches UrnPattern and "abc-12:x" matches TagValuePattern, while
    ''' "ABC-12:x" fails because TagPattern allows only lowercase letters before the dash.
    ''' </summary>
    Public Const UrnPattern As String = "^urn:mellelio:tag:[a-z]+-[0-9]+:.+$"
    Public Const TagValuePattern As String = "^[a-z]+-[0-9]+:.+$"

    ''' <summary>
    ''' Each subclass supplies Body, and UriPrefix builds on it; returning Nothing here makes
    ''' UriPrefix return Nothing as well.
    ''' </summary>
    Protected MustOverride ReadOnly Property Body() As String

#Region " Constructors "

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' The PC word is built from the rounded-up result of TagBits.CeilingDivide(bitLength), a flag
    ''' read from EmbeddedData and headerByte, and the same rounded count sizes the empty word array
    ''' that goes to Validate.
    ''' </summary>
    Protected Sub New(ByVal bitLength As Integer, ByVal headerByte As Byte)
        Dim data() As UShort
        Dim eight As UShort = TagBits.BuildPcWord(TagBits.CeilingDivide(bitLength), EmbeddedData.ReadInt32(3660) <> 0, headerByte)
        data = EpcTag2.CreateWordArray(TagBits.CeilingDivide(bitLength))

        Validate(bitLength, eight, data)
    End Sub

    ''' <summary>
    ''' The PC word is built the same way, but the data comes from CreateHeader, so one word already
    ''' carries categoryByte and codeByte before Validate runs.
    ''' </summary>
    Protected Sub New(ByVal bitLength As Integer, ByVal headerByte As Byte, ByVal categoryByte As Byte, ByVal codeByte As Byte)
        Dim data() As UShort
        Dim third As UShort = TagBits.BuildPcWord(TagBits.CeilingDivide(bitLength), EmbeddedData.ReadInt32(3664) <> 0, headerByte)
        data = CreateHeader(TagBits.CeilingDivide(bitLength), _
                            categoryByte, _
                            codeByte)

        Validate(bitLength, third, data)
    End Sub

    ''' <summary>
    ''' Only the PC word is computed here; the caller's words are handed to Validate unchanged.
    ''' </summary>
    Protected Sub New(ByVal bitLength As Integer, ByVal headerByte As Byte, ByVal theWords As UShort())
        Dim three As UShort = TagBits.BuildPcWord(TagBits.CeilingDivide(bitLength), EmbeddedData.ReadInt32(3668) <> 0, headerByte)

        Validate(bitLength, three, theWords)
    End Sub


    ''' <summary>
    ''' headers must already be a complete PC word, because no PC word is built on this path.
    ''' </summary>
    Protected Sub New(ByVal bitLength As Integer, ByVal headers As UShort, ByVal data() As UShort)
        Validate(bitLength, headers, data)
    End Sub
#End Region

#Region " Properties "

    ''' <summary>
    ''' Category reads the byte from a shifted word only when Parity equals a value from
    ''' EmbeddedData, and otherwise returns a fixed default. CreateHeader packs categoryByte with a
    ''' left shift, so the two offsets must agree for a tag to read back the category it was built
    ''' with.
    ''' </summary>
    Public ReadOnly Property Category() As Byte
        Get
            If Parity = EmbeddedData.ReadInt32(3588) Then
                If Words.Length < EmbeddedData.ReadInt32(3592) Then
                    Throw New System.Exception(StringResources.ReadString(6513))
                End If
                ' CByte throws OverflowException if the shifted value is above 255, so the shift
                ' must leave at most eight significant bits.
                Return CByte((CInt(Words(EmbeddedData.ReadInt32(3596))) >> EmbeddedData.ReadInt32(3600)))
            End If
            Return CByte(EmbeddedData.ReadInt32(3604))
        End Get
    End Property


    Public ReadOnly Property Code() As Byte
        Get
            If Parity = EmbeddedData.ReadInt32(3608) Then
                If Words.Length < EmbeddedData.ReadInt32(3612) Then
                    Throw New System.Exception(StringResources.ReadString(6513))
                End If
                ' Code masks the word instead of shifting it, so it reads the low part that
                ' CreateHeader ORs codeByte into. A mask wider than eight bits could overflow
                ' CByte.
                Return CByte((Words(EmbeddedData.ReadInt32(3616)) And EmbeddedData.ReadInt32(3620)))
            End If
            Return CByte(EmbeddedData.ReadInt32(3624))
        End Get
    End Property


    Public Overrides ReadOnly Property UriPrefix() As String
        Get
            ' Body is read once into a local, so an overriding property runs only once for each
            ' UriPrefix call.
            Dim built As String = Body
            If built Is Nothing Then
                Return Nothing
            End If

            Return StringResources.ReadString(3646) & built & StringResources.ReadString(6560)

        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' This overload only forwards to Initialize2, and every constructor funnels into it.
    ''' </summary>
    Protected Sub Validate(ByVal bitLength As Integer, ByVal headers As UShort, ByVal data() As UShort)
        Initialize2(bitLength, headers, data)
    End Sub

    ''' <summary>
    ''' Initialize2 runs before the extension checks, so when a check fails the ArgumentException is
    ''' thrown after the state has already been set. The parameter name in that exception comes from
    ''' a resource string.
    ''' </summary>
    Protected Sub Validate(ByVal bitLength As Integer, ByVal headers As UShort, ByVal data() As UShort, ByVal expectedExtLength As Byte, ByVal expectedExtHeader As Byte)
        Validate(bitLength, headers, data)
        ' The extension length is taken from the high part of a data word by a right shift, and
        ' the extension header from a masked word. Both error messages format the actual value
        ' first and the expected value second.
        Dim extLength As Byte = CByte((CInt(data(EmbeddedData.ReadInt32(3628))) >> EmbeddedData.ReadInt32(3632)))
        Dim extHeader As Byte
        If extLength <> expectedExtLength Then
            Dim msg As String = String.Format(StringResources.ReadString(6563), extLength, expectedExtLength)
            Throw New System.ArgumentException(msg, StringResources.ReadString(6680))
        End If

        extHeader = CByte(data(EmbeddedData.ReadInt32(3636)) And EmbeddedData.ReadInt32(3640))
        If extHeader <> expectedExtHeader Then
            Dim msg As String = String.Format(StringResources.ReadString(6695), extHeader, expectedExtHeader)
            Throw New System.ArgumentException(msg, StringResources.ReadString(6680))
        End If
    End Sub


    ''' <summary>
    ''' The array length is dataBitLength adjusted by two values from EmbeddedData, and only one
    ''' element is set, so all other words stay zero.
    ''' </summary>
    Protected Shared Function CreateHeader(ByVal dataBitLength As Integer, ByVal categoryByte As Byte, ByVal codeByte As Byte) As UShort()
        Dim data(dataBitLength - EmbeddedData.ReadInt32(3644) + EmbeddedData.ReadInt32(3648) - 1) As UShort
        ' The And &HFFFF drops any bits shifted past 16 before codeByte is ORed in, so CType to
        ' UShort cannot overflow.
        data(EmbeddedData.ReadInt32(3652)) = CType(((CInt(categoryByte) << EmbeddedData.ReadInt32(3656)) And &HFFFF) Or codeByte, UShort)
        Return data
    End Function


#End Region
End Class


''' <summary>
''' CryptoUtil gathers the hashing, license-signature checks and Base64 packing used by the license
''' code.
''' </summary>
Friend NotInheritable Class CryptoUtil

    Public Sub New()
    End Sub

    Friend Shared Function ComputeHash(ByVal ncName As String, ByVal desiredHashLength As UInteger) As Byte()
        ' A Nothing or empty name returns Nothing and nothing is hashed.
        If ArrayUtil.IsNullOrEmpty(ncName) Then Return Nothing

        Dim rawData As Byte() = System.Text.Encoding.UTF8.GetBytes(ncName)
        Return CryptoUtil.ComputeHash(rawData, desiredHashLength)
    End Function

    Friend Shared Function ComputeHash(ByVal ncNameData() As Byte, ByVal desiredHashLength As UInteger) As Byte()
        Dim blocks As Byte()()
        ' The single array is wrapped in a jagged array, so every overload ends in the block-based
        ' ComputeHash.
        Dim wrapper As Byte()() = New Byte(EmbeddedData.ReadInt32(30152) - 1)() {}
        wrapper(EmbeddedData.ReadInt32(30156)) = ncNameData
        blocks = wrapper
        Return ComputeHash(blocks, desiredHashLength)

    End Function


    ''' <summary>
    ''' desiredHashLength only chooses the algorithm: one value selects SHA-1, and any other value
    ''' selects BlockDigest. On the BlockDigest path the output length is read from EmbeddedData and
    ''' does not come from desiredHashLength.
    ''' </summary>
    Friend Shared Function ComputeHash(ByVal data()() As Byte, ByVal desiredHashLength As UInteger) As Byte()
        Dim retVal As Byte() = Nothing

        If desiredHashLength = EmbeddedData.ReadInt32(30160) Then
            Dim hash As System.Security.Cryptography.HashAlgorithm = System.Security.Cryptography.SHA1.Create()
            For index As Integer = EmbeddedData.ReadInt32(30164) To data.Length - 1 Step EmbeddedData.ReadInt32(30176)
                Dim block As Byte() = data(index)
                hash.TransformBlock(block, EmbeddedData.ReadInt32(30168), block.Length, block, EmbeddedData.ReadInt32(30172))
            Next
            ' TransformFinalBlock must run before hash.Hash is read, because HashAlgorithm exposes
            ' Hash only after the final block. Its return value itself is not needed.
            Dim unneeded As Byte() = hash.TransformFinalBlock(data(EmbeddedData.ReadInt32(30180)), EmbeddedData.ReadInt32(30184), EmbeddedData.ReadInt32(30188))

            retVal = hash.Hash

        Else
            Dim hash As New BlockDigest
            retVal = New Byte(EmbeddedData.ReadInt32(30192) - 1) {}
            For index As Integer = EmbeddedData.ReadInt32(30196) To data.Length - 1 Step EmbeddedData.ReadInt32(30204)
                Dim block As Byte() = data(index)
                hash.AddData(block, EmbeddedData.ReadInt32(30200), block.Length)
            Next
            Dim hashLength As Integer = hash.GenerateHash(retVal, EmbeddedData.ReadInt32(30208))
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' This overload splits a decoded ProductId into a name part and a signature part, checks the
    ''' signature, and loads the name into the license on success. A failed check throws, so the
    ''' method never returns False.
    ''' </summary>
    Friend Shared Function VerifySignature(ByVal license As LicenseManager2, ByVal originalKey As Byte()) As Boolean
        Dim hmacSize As Integer = GetSignatureLength(originalKey)

        Dim suppliedHmac As Byte() = Nothing
        Try
            ' When the signature length equals a value from EmbeddedData, ProductId is decoded as
            ' base64url. Otherwise it is decoded as standard Base64, after the padding checks
            ' below.
            If hmacSize = EmbeddedData.ReadInt32(30212) Then
                suppliedHmac = ArrayUtil.FromBase64UrlString(license.ProductId)

            Else
                If license.ProductId.EndsWith(StringResources.ReadString(45432)) Then
                    ' The character just before the padding is looked up in Base64UrlChars, and
                    ' its index must be a multiple of a value from EmbeddedData; otherwise a
                    ' FormatException is raised.
                    Dim finalBits As Char = license.ProductId(license.ProductId.Length - EmbeddedData.ReadInt32(30216))
                    Dim index As Integer = ArrayUtil.Base64UrlChars.IndexOf(finalBits)
                    If index Mod EmbeddedData.ReadInt32(30220) <> 0 Then
                        Throw New FormatException()
                    End If
                ElseIf license.ProductId.EndsWith(StringResources.ReadString(44729)) Then
                    Dim finalBits As Char = license.ProductId(license.ProductId.Length - EmbeddedData.ReadInt32(30224))
                    Dim index As Integer = ArrayUtil.Base64UrlChars.IndexOf(finalBits)
                    If index Mod EmbeddedData.ReadInt32(30228) <> 0 Then
                        Throw New FormatException()
                    End If
                End If
                suppliedHmac = Convert.FromBase64String(license.ProductId)
            End If
        Catch ex As FormatException
            ' Every decoding FormatException, including the ones raised above, is rethrown as a
            ' general Exception with the original as its inner exception.
            Throw New System.Exception(StringResources.ReadString(45437), ex)
        End Try

        ' The signature takes the last hmacSize \ divisor bytes and the name takes the rest. If
        ' the decoded data is shorter than that, nssLength goes negative and the array allocation
        ' throws.
        Dim nssLength As Integer = suppliedHmac.Length - (hmacSize \ EmbeddedData.ReadInt32(30232))
        Dim ncName(nssLength - 1) As Byte
        Buffer.BlockCopy(suppliedHmac, EmbeddedData.ReadInt32(30236), ncName, EmbeddedData.ReadInt32(30240), nssLength)
        Dim origHmac(suppliedHmac.Length - nssLength - 1) As Byte
        Buffer.BlockCopy(suppliedHmac, nssLength, origHmac, EmbeddedData.ReadInt32(30244), origHmac.Length)

        Dim retVal As Boolean = VerifySignature(ncName, origHmac, originalKey)

        If retVal Then
            license.LoadFromBuffer(ncName)

        Else
            Throw New System.Exception(StringResources.ReadString(45651))
        End If

        Return retVal

    End Function


    ''' <summary>
    ''' This overload decrypts the signature with the key and rebuilds the expected bytes exactly as
    ''' ComputeBlockHash does, so the two methods must stay in step. Sampling, hashing or
    ''' zero-filling that is changed in only one of them would make every signature fail.
    ''' </summary>
    Friend Shared Function VerifySignature(ByVal ncName As Byte(), ByVal hmac As Byte(), ByVal originalKey As Byte()) As Boolean
        Dim rehash As Byte() = BlockCipher.DecryptBlock(hmac, originalKey)
        Dim entropicBits() As Byte = Nothing

        If GetSignatureLength(originalKey) <= EmbeddedData.ReadInt32(30248) Then
            entropicBits = SampleHash(ncName)
        Else
            entropicBits = CryptoUtil.ComputeHash(ncName, CUInt(EmbeddedData.ReadInt32(30252)))
        End If

        ' Leading zero bytes are replaced by (i + offset) And &HFF, and the loop stops at the
        ' first non-zero byte. ComputeBlockHash applies the same rule before it encrypts.
        For i As Integer = EmbeddedData.ReadInt32(30256) To entropicBits.Length - 1 Step EmbeddedData.ReadInt32(30264)
            If entropicBits(i) = 0 Then
                entropicBits(i) = CByte((i + EmbeddedData.ReadInt32(30260)) And &HFF)
            Else
                Exit For
            End If
        Next

        ' The comparison covers entropicBits.Length bytes, so the decrypted block must be at least
        ' that long from its offset.
        Dim retVal As Boolean = ArrayUtil.CompareBytesInConstantTime(rehash, EmbeddedData.ReadInt32(30268), entropicBits, EmbeddedData.ReadInt32(30272), entropicBits.Length)
        Return retVal

    End Function

    Friend Shared Function GenerateRandomBytes(ByVal byteCount As Integer) As Byte()
        Dim rawHash(byteCount - 1) As Byte
        Dim rngCrypto As New System.Security.Cryptography.RNGCryptoServiceProvider
        ' GetNonZeroBytes guarantees that no byte is zero. A byteCount of 0 gives an empty array,
        ' while a negative count makes the array declaration throw.
        rngCrypto.GetNonZeroBytes(rawHash)
        Return rawHash
    End Function

    Friend Shared Function GetSignatureLength(ByVal rawTagData As Byte()) As Integer
        ' The length is a 16-bit value in machine byte order, read from the key at an offset and
        ' then scaled. The key must hold two bytes at that offset, or BitConverter throws.
        Return BitConverter.ToInt16(rawTagData, EmbeddedData.ReadInt32(30276)) * EmbeddedData.ReadInt32(30280)
    End Function

    ''' <summary>
    ''' The bytes are laid out as name first and signature last, the layout that VerifySignature
    ''' splits apart.
    ''' </summary>
    Friend Shared Function ConcatToBase64(ByVal ncName As Byte(), ByVal ncHmac As Byte()) As String
        Dim nameHmacInput(ncName.Length + ncHmac.Length - 1) As Byte
        ncName.CopyTo(nameHmacInput, EmbeddedData.ReadInt32(30284))
        ncHmac.CopyTo(nameHmacInput, ncName.Length)
        Return System.Convert.ToBase64String(nameHmacInput)
    End Function


    ''' <summary>
    ''' The layout is the same as in ConcatToBase64, but the result is base64url and a separator
    ''' from the resource strings is inserted at dashPosition. throwIfMalformed is passed on to
    ''' ArrayUtil.Insert.
    ''' </summary>
    Friend Shared Function ConcatEncode(ByVal ncName As Byte(), ByVal ncHmac As Byte(), ByVal dashPosition As Integer, ByVal throwIfMalformed As Boolean) As String
        Dim nameHmacInput(ncName.Length + ncHmac.Length - 1) As Byte
        ncName.CopyTo(nameHmacInput, EmbeddedData.ReadInt32(30288))
        ncHmac.CopyTo(nameHmacInput, ncName.Length)

        Dim unBasedNameWithHmac As String = ArrayUtil.ToBase64UrlString(nameHmacInput)
        unBasedNameWithHmac = ArrayUtil.Insert(unBasedNameWithHmac, StringResources.ReadString(487), dashPosition, throwIfMalformed)
        Return unBasedNameWithHmac
    End Function


    ''' <summary>
    ''' SampleHash copies every step-th byte of a full hash into a fixed-size buffer and stops short
    ''' of the hash's last bytes. Shorter signature lengths use this sample instead of the whole
    ''' hash.
    ''' </summary>
    Private Shared Function SampleHash(ByVal ncName As Byte()) As Byte()
        Dim fullHash As Byte() = CryptoUtil.ComputeHash(ncName, CUInt(EmbeddedData.ReadInt32(30292)))
        Dim sample(EmbeddedData.ReadInt32(30296) - 1) As Byte
        Dim target As Integer = EmbeddedData.ReadInt32(30300)
        For i As Integer = EmbeddedData.ReadInt32(30304) To fullHash.Length - EmbeddedData.ReadInt32(30316) - 1 Step EmbeddedData.ReadInt32(30312)
            sample(target) = fullHash(i)
            target += EmbeddedData.ReadInt32(30308)
        Next
        Return sample
    End Function

    ''' <summary>
    ''' ComputeBlockHash produces the encrypted block that VerifySignature later decrypts and
    ''' compares.
    ''' </summary>
    Friend Shared Function ComputeBlockHash(ByVal originalKey As Byte(), ByVal ncName As Byte()) As Byte()
        Dim entropicBits() As Byte = Nothing

        If GetSignatureLength(originalKey) <= EmbeddedData.ReadInt32(30320) Then
            entropicBits = SampleHash(ncName)
        Else
            entropicBits = CryptoUtil.ComputeHash(ncName, CUInt(EmbeddedData.ReadInt32(30324)))
        End If

        For i As Integer = EmbeddedData.ReadInt32(30328) To entropicBits.Length - 1 Step EmbeddedData.ReadInt32(30336)
            If entropicBits(i) = 0 Then
                entropicBits(i) = CByte((i + EmbeddedData.ReadInt32(30332)) And &HFF)
            Else
                Exit For
            End If
        Next

        Dim encrypted As Byte() = BlockCipher.EncryptBlock(entropicBits, originalKey)
        Return encrypted
    End Function

    Friend Shared Function ExtractPayload(ByVal originalKey As Byte()) As Byte()
        ' ReductionResult.Reduce does the work, and this method only returns the bytes of its
        ' result.
        Dim result As ReductionResult = ReductionResult.Reduce(originalKey)
        Return result.GetBytes()
    End Function

End Class
