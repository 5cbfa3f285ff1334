' Builds a byte array from the current license state in two passes over the same flag bits. The
' first pass tests bits in Flags, sets further bits in it and adds each present field's size to a
' running length. A buffer of exactly that length is then allocated, and the second pass copies
' each field in a fixed order while advancing a write position. Both passes must agree field by
' field, because the buffer is sized only from the first, and Serialize also calls itself once to
' obtain the bytes that DataBytes is hashed from, so Flags is shared state that this call changes.
Partial Public Class LicenseManager2

    ''' <summary>
    ''' Returns the serialized bytes and leaves Flags holding every bit set during counting, so
    ''' callers see a changed mask after the call.
    ''' </summary>
    Friend Function Serialize() As Byte()

        'Declarations
        Dim data() As Byte = Nothing
        ' Counting starts from a fixed base before any optional block is added; the final buffer
        ' has exactly the summed size.
        Dim length As Integer = EmbeddedData.ReadInt32(26011)

        'Add valid members to mask
        If (CInt(Flags) And EmbeddedData.ReadInt32(26015)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26019), StatusFlags)
            length += EmbeddedData.ReadInt32(26023)
        End If

        ' The digest block is built only when one bit is set and another is clear.
        If (CInt(Flags) And EmbeddedData.ReadInt32(26027)) <> 0 Then
            If (CInt(Flags) And EmbeddedData.ReadInt32(26031)) = 0 Then
                ' The mask is saved so the recursive call below runs on a changed mask and the
                ' caller's bits can be restored afterwards.
                Dim oldmask As StatusFlags = Flags
                Flags = CType(CInt(Flags) And EmbeddedData.ReadInt32(26035), StatusFlags)
                Flags = CType(CInt(Flags) And EmbeddedData.ReadInt32(26039), StatusFlags)
                Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26043), StatusFlags)
                If DataBytes Is Nothing Then
                    ' The inner call sees the mask from the three assignments above while
                    ' DataBytes is still Nothing, so it ends only if that mask fails one of the
                    ' two tests above; otherwise it recurses again.
                    Dim ci As Byte() = Serialize()
                    ' DataBytes is computed once from KeyBytes and the inner serialization, and
                    ' later calls reuse it while it stays non-null.
                    DataBytes = CryptoUtil.ComputeBlockHash(KeyBytes, ci)
                End If
                ' Restores the saved mask plus one bit, dropping the temporary changes made for
                ' the inner call.
                Flags = CType(CInt(oldmask) Or EmbeddedData.ReadInt32(26047), StatusFlags)
                length += DataBytes.Length
            End If
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26051)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26055), StatusFlags)
            length += EmbeddedData.ReadInt32(26059)
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26063)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26067), StatusFlags)
            length += EmbeddedData.ReadInt32(26071)
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26075)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26079), StatusFlags)
            length += Data.Length + EmbeddedData.ReadInt32(26083)
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26087)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26091), StatusFlags)
            ' A Nothing ActivationNote makes GetBytes throw ArgumentNullException.
            Dim outbytes As Byte() = System.Text.Encoding.UTF8.GetBytes(ActivationNote)
            ' The length prefix is two bytes in platform byte order; for the note "abc" it is 03
            ' 00 on a little-endian machine, followed by the three UTF-8 bytes. A note longer than
            ' 65535 bytes does not fit the prefix.
            Dim outlen As Byte() = BitConverter.GetBytes(CType(outbytes.Length, UShort))
            ' The whole block is built here so its exact size is known for length and the write
            ' pass can copy it unchanged.
            data = New Byte(outbytes.Length + EmbeddedData.ReadInt32(26095) - 1) {}
            outlen.CopyTo(data, EmbeddedData.ReadInt32(26099))
            outbytes.CopyTo(data, EmbeddedData.ReadInt32(26103))
            length += data.Length
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26107)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26111), StatusFlags)
            length += EmbeddedData.ReadInt32(26115)
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26119)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26123), StatusFlags)
            length += EmbeddedData.ReadInt32(26127)
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26131)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26135), StatusFlags)
            length += EmbeddedData.ReadInt32(26139)
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26143)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26147), StatusFlags)
            length += EmbeddedData.ReadInt32(26151)
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26155)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26159), StatusFlags)
            length += EmbeddedData.ReadInt32(26163)
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26167)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26171), StatusFlags)
            length += EmbeddedData.ReadInt32(26175)
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26179)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26183), StatusFlags)
            length += EmbeddedData.ReadInt32(26187)
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26191)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26195), StatusFlags)
            length += EmbeddedData.ReadInt32(26199)
        End If

        Dim assemblydata As Byte() = Nothing
        ' The assembly identity block is assembled in a separate stream because its size depends
        ' on which identity parts are present.
        If (CInt(Flags) And EmbeddedData.ReadInt32(26203)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26207), StatusFlags)
            ' AssemblyFlags is reset to a fixed starting value on each call, then gains one bit
            ' for each identity part that will be written.
            AssemblyFlags = CType(EmbeddedData.ReadInt32(26211), NameFlags)
            If AssemblyId IsNot Nothing Then
                If Not ArrayUtil.IsNullOrEmpty(AssemblyId.Name) Then
                    AssemblyFlags = CType(CInt(AssemblyFlags) Or EmbeddedData.ReadInt32(26215), NameFlags)
                End If
                ' Each version component is recorded only when it lies at or above a lower bound
                ' and below an upper bound; a component outside that range is left out of the
                ' block.
                If AssemblyId.Version.Major < EmbeddedData.ReadInt32(26219) Then
                    If AssemblyId.Version.Major >= EmbeddedData.ReadInt32(26223) Then
                        AssemblyFlags = CType(CInt(AssemblyFlags) Or EmbeddedData.ReadInt32(26227), NameFlags)
                    End If
                End If
                If AssemblyId.Version.Minor < EmbeddedData.ReadInt32(26231) Then
                    If AssemblyId.Version.Minor >= EmbeddedData.ReadInt32(26235) Then
                        AssemblyFlags = CType(CInt(AssemblyFlags) Or EmbeddedData.ReadInt32(26239), NameFlags)
                    End If
                End If
                If AssemblyId.Version.Build < EmbeddedData.ReadInt32(26243) Then
                    If AssemblyId.Version.Build >= EmbeddedData.ReadInt32(26247) Then
                        AssemblyFlags = CType(CInt(AssemblyFlags) Or EmbeddedData.ReadInt32(26251), NameFlags)
                    End If
                End If
                If AssemblyId.Version.Revision < EmbeddedData.ReadInt32(26255) Then
                    If AssemblyId.Version.Revision >= EmbeddedData.ReadInt32(26259) Then
                        AssemblyFlags = CType(CInt(AssemblyFlags) Or EmbeddedData.ReadInt32(26263), NameFlags)
                    End If
                End If
                ' A present public key token adds its bit here.
                If Not ArrayUtil.IsNullOrEmpty(AssemblyId.GetPublicKeyToken()) Then
                    AssemblyFlags = CType(CInt(AssemblyFlags) Or EmbeddedData.ReadInt32(26267), NameFlags)
                End If
            End If
            ' With UTF8 the writer stores the name as a 7-bit encoded length followed by UTF-8
            ' bytes, and each Integer version component as four little-endian bytes.
            Dim ms As New IO.MemoryStream
            Dim writer As New IO.BinaryWriter(ms, System.Text.Encoding.UTF8)
            ' Only one byte of AssemblyFlags is stored, and CByte raises OverflowException if the
            ' value exceeds 255.
            writer.Write(CByte(AssemblyFlags))
            If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(26271)) <> 0 Then
                writer.Write(AssemblyId.Name)
            End If
            If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(26275)) <> 0 Then
                writer.Write(AssemblyId.Version.Major)
            End If
            If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(26279)) <> 0 Then
                writer.Write(AssemblyId.Version.Minor)
            End If
            If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(26283)) <> 0 Then
                writer.Write(AssemblyId.Version.Build)
            End If
            If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(26287)) <> 0 Then
                writer.Write(AssemblyId.Version.Revision)
            End If
            If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(26291)) <> 0 Then
                Dim publickeytoken As Byte() = AssemblyId.GetPublicKeyToken
                ' A missing token is replaced by a zero-filled array of fixed length, so the block
                ' keeps the same shape.
                If publickeytoken Is Nothing Then publickeytoken = New Byte(EmbeddedData.ReadInt32(26295) - 1) {}
                writer.Write(publickeytoken)
            End If
            ' The bytes are taken from the stream and their count joins length before the writer
            ' is closed.
            assemblydata = ms.ToArray
            length += assemblydata.Length
            writer.Close()
        End If

        Dim cfAssembly As Byte() = Nothing
        If (CInt(Flags) And EmbeddedData.ReadInt32(26299)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26303), StatusFlags)
            ' Hash uses the same two-byte length prefix layout as the note block.
            Dim outbytes As Byte() = System.Text.Encoding.UTF8.GetBytes(Hash)
            Dim outlen As Byte() = BitConverter.GetBytes(CType(outbytes.Length, UShort))
            cfAssembly = New Byte(outbytes.Length + EmbeddedData.ReadInt32(26307) - 1) {}
            outlen.CopyTo(cfAssembly, EmbeddedData.ReadInt32(26311))
            outbytes.CopyTo(cfAssembly, EmbeddedData.ReadInt32(26315))
            length += cfAssembly.Length
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26319)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26323), StatusFlags)
            ' The field costs one length byte plus its contents; the write pass stores that single
            ' prefix byte.
            length += AttributeBytes.Length + EmbeddedData.ReadInt32(26327)
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26331)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26335), StatusFlags)
            length += EmbeddedData.ReadInt32(26339)
        End If

        Dim cfNamespace As Byte() = Nothing
        If (CInt(Flags) And EmbeddedData.ReadInt32(26343)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26347), StatusFlags)
            ' Label uses the same two-byte length prefix layout as the note block.
            Dim outbytes As Byte() = System.Text.Encoding.UTF8.GetBytes(Label)
            Dim outlen As Byte() = BitConverter.GetBytes(CType(outbytes.Length, UShort))
            cfNamespace = New Byte(outbytes.Length + EmbeddedData.ReadInt32(26351) - 1) {}
            outlen.CopyTo(cfNamespace, EmbeddedData.ReadInt32(26355))
            outbytes.CopyTo(cfNamespace, EmbeddedData.ReadInt32(26359))
            length += cfNamespace.Length
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26363)) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26367), StatusFlags)
            length += EmbeddedData.ReadInt32(26371)
        End If

        ' Validation decides one bit: set and counted when nonzero, cleared otherwise, so a bit
        ' left set by the caller cannot cause a write of a zero value.
        If CInt(Validation) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26375), StatusFlags)
            length += EmbeddedData.ReadInt32(26379)
        Else
            Flags = CType(CInt(Flags) And EmbeddedData.ReadInt32(26383), StatusFlags)
        End If

        ' The same set-or-clear rule applies to the StatusFlags member.
        If CInt(StatusFlags) <> 0 Then
            Flags = CType(CInt(Flags) Or EmbeddedData.ReadInt32(26387), StatusFlags)
            length += EmbeddedData.ReadInt32(26391)
        Else
            Flags = CType(CInt(Flags) And EmbeddedData.ReadInt32(26395), StatusFlags)
        End If

        ' Bits of the StatusFlags member, not Flags, decide whether LastCheck and Blob are
        ' counted, and the write pass tests the same bits.
        If (CInt(StatusFlags) And EmbeddedData.ReadInt32(26399)) <> 0 Then
            length += EmbeddedData.ReadInt32(26403)
        End If

        If (CInt(StatusFlags) And EmbeddedData.ReadInt32(26407)) <> 0 Then
            length += Blob.Length + EmbeddedData.ReadInt32(26411)
        End If

        'Declare return data of the correct size
        Dim b() As Byte = New Byte(length - 1) {}

        'Create buffer objects for fast serialization
        Dim bufferD As Byte() = Nothing
        ' These buffers hold the BitConverter output for one field at a time before it is copied
        ' into b.
        Dim bufferI As Byte() = Nothing
        Dim bufferS As Byte() = Nothing
        ' The write position starts here and advances by each field's size in turn.
        Dim tpos As Integer = EmbeddedData.ReadInt32(26415)

        'Begin serialization;
        'Add mask

        bufferI = BitConverter.GetBytes(CUInt(Flags))
        ' The mask goes first as a four-byte UInt32 in platform byte order, so a reader learns
        ' from it which blocks follow.
        bufferI.CopyTo(b, tpos)
        ' Every advance must equal the bytes just copied; otherwise the next field overlaps or
        ' leaves a gap, and writing past length makes CopyTo throw ArgumentException.
        tpos += EmbeddedData.ReadInt32(26419)
        If (CInt(Flags) And EmbeddedData.ReadInt32(26423)) <> 0 Then

            bufferI = BitConverter.GetBytes(CInt(Attributes))
            bufferI.CopyTo(b, tpos)
            tpos += EmbeddedData.ReadInt32(26427)
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26431)) <> 0 Then

            ' ToFileTime converts to UTC and yields a Long of 100-nanosecond intervals since 1601,
            ' written as eight bytes; an earlier date throws ArgumentOutOfRangeException.
            bufferI = BitConverter.GetBytes(CreatedTime.ToFileTime)
            bufferI.CopyTo(b, tpos)
            tpos += EmbeddedData.ReadInt32(26435)
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26439)) <> 0 Then

            bufferI = BitConverter.GetBytes(ExpirationDate.ToFileTime)
            bufferI.CopyTo(b, tpos)
            tpos += EmbeddedData.ReadInt32(26443)
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26447)) <> 0 Then

            bufferS = BitConverter.GetBytes(CShort(Data.Length))
            bufferS.CopyTo(b, tpos)
            tpos += EmbeddedData.ReadInt32(26451)
            Data.CopyTo(b, tpos)
            tpos += Data.Length
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26455)) <> 0 Then

            ' The number of bytes GetBytes produces follows Priority's declared type, and the
            ' advance constant must match it; the same holds for the next three fields.
            bufferD = BitConverter.GetBytes(Priority)
            bufferD.CopyTo(b, tpos)
            tpos += EmbeddedData.ReadInt32(26459)
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26463)) <> 0 Then

            bufferD = BitConverter.GetBytes(Generation)
            bufferD.CopyTo(b, tpos)
            tpos += EmbeddedData.ReadInt32(26467)
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26471)) <> 0 Then

            bufferD = BitConverter.GetBytes(BuildNumber)
            bufferD.CopyTo(b, tpos)
            tpos += EmbeddedData.ReadInt32(26475)
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26479)) <> 0 Then

            bufferD = BitConverter.GetBytes(AttributeBits)
            bufferD.CopyTo(b, tpos)
            tpos += EmbeddedData.ReadInt32(26483)
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26487)) <> 0 Then

            ' MajorVersion is stored as a single byte, and CByte raises OverflowException above
            ' 255.
            b(tpos) = CByte(MajorVersion)
            tpos += EmbeddedData.ReadInt32(26491)
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26495)) <> 0 Then

            bufferI = BitConverter.GetBytes(Alignment)
            bufferI.CopyTo(b, tpos)
            tpos += EmbeddedData.ReadInt32(26499)
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26503)) <> 0 Then

            bufferI = BitConverter.GetBytes(GraceDaysValue)
            bufferI.CopyTo(b, tpos)
            tpos += EmbeddedData.ReadInt32(26507)
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26511)) <> 0 Then

            bufferI = BitConverter.GetBytes(Sequence)
            bufferI.CopyTo(b, tpos)
            tpos += EmbeddedData.ReadInt32(26515)
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26519)) <> 0 Then
            ' Copies the note block prepared during counting, prefix included.
            data.CopyTo(b, tpos)
            tpos += data.Length
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26523)) <> 0 Then
            ' DataBytes is written only when it is present and longer than a minimum length.
            If DataBytes IsNot Nothing AndAlso DataBytes.Length > EmbeddedData.ReadInt32(26527) Then
                DataBytes.CopyTo(b, tpos)
                tpos += DataBytes.Length
            End If
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26531)) <> 0 Then
            ' Copies the assembly identity block prepared during counting.
            assemblydata.CopyTo(b, tpos)
            tpos += assemblydata.Length
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26535)) <> 0 Then
            cfAssembly.CopyTo(b, tpos)
            tpos += cfAssembly.Length
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26539)) <> 0 Then
            ' The single-byte prefix means AttributeBytes longer than 255 bytes makes CByte throw;
            ' ten bytes give a prefix byte of 10 followed by those ten bytes.
            b(tpos) = CByte(AttributeBytes.Length)
            tpos += EmbeddedData.ReadInt32(26543)
            AttributeBytes.CopyTo(b, tpos)
            tpos += AttributeBytes.Length
        End If

        If (CInt(Flags) And EmbeddedData.ReadInt32(26547)) <> 0 Then

            ' Duration is stored as its Long tick count, eight bytes.
            bufferI = BitConverter.GetBytes(Duration.Ticks)
            bufferI.CopyTo(b, tpos)
            tpos += EmbeddedData.ReadInt32(26551)
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26555)) <> 0 Then
            ' Copies the Label block prepared during counting.
            cfNamespace.CopyTo(b, tpos)
            tpos += cfNamespace.Length
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26559)) <> 0 Then

            bufferI = BitConverter.GetBytes(Attempts2)
            bufferI.CopyTo(b, tpos)
            tpos += EmbeddedData.ReadInt32(26563)
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26567)) <> 0 Then

            ' Validation and then the StatusFlags member are each written as one byte, in that
            ' order.
            b(tpos) = CByte(Validation)
            tpos += EmbeddedData.ReadInt32(26571)
        End If
        If (CInt(Flags) And EmbeddedData.ReadInt32(26575)) <> 0 Then

            b(tpos) = CByte(StatusFlags)
            tpos += EmbeddedData.ReadInt32(26579)
        End If
        ' LastCheck and Blob are gated by the StatusFlags member, matching the counting pass.
        If (CInt(StatusFlags) And EmbeddedData.ReadInt32(26583)) <> 0 Then

            bufferI = BitConverter.GetBytes(LastCheck.ToFileTime)
            bufferI.CopyTo(b, tpos)
            tpos += EmbeddedData.ReadInt32(26587)
        End If
        If (CInt(StatusFlags) And EmbeddedData.ReadInt32(26591)) <> 0 Then

            ' Blob gets a two-byte Short prefix, so a length above 32767 overflows CShort.
            bufferS = BitConverter.GetBytes(CShort(Blob.Length))
            bufferS.CopyTo(b, tpos)
            tpos += EmbeddedData.ReadInt32(26595)
            Blob.CopyTo(b, tpos)
            tpos += Blob.Length
        End If
        ' If the advances sum to less than length, the trailing bytes of the returned buffer stay
        ' zero.
        Return b
    End Function

End Class
