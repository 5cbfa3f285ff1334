' Reads a packed binary record into the fields of LicenseManager2 and turns the loaded state back
' into text. LoadFromBuffer moves one offset cursor through the buffer. It reads a flags header
' first, then reads each optional field only when its presence bit is set, so the order of the
' reads here fixes the layout. Text exposes Label and keeps one Flags bit in step with Label's
' length. ReadText either returns Label or serializes the instance with adjusted Flags and joins
' the result with DataBytes, restoring Flags afterwards.
Option Explicit On
Imports System.IO
Imports System.Text
Imports System.Reflection

Partial Public Class LicenseManager2

#Region " Methods and Functions "
    ''' <summary>
    ''' Each field gets a default before its presence bit is tested, so a field missing from this
    ''' buffer never keeps a value from an earlier load. No field carries a tag, only a position. A
    ''' truncated buffer makes a BitConverter or copy call throw partway through, and the fields
    ''' read before that point stay overwritten.
    ''' </summary>
    Friend Sub LoadFromBuffer(ByVal source As Byte())

        Dim offset As Integer = EmbeddedData.ReadInt32(25635)

        ' The header is read as unsigned 32 bits. Every later test widens it with CLng, so the top
        ' bit is masked as a positive value and not as a sign.
        Flags = CType(BitConverter.ToUInt32(source, offset), StatusFlags)
        offset += EmbeddedData.ReadInt32(25639)

        Attributes = CType(EmbeddedData.ReadInt32(25643), EventMask)
        ' When this bit is clear, Attributes keeps the default from the line above. It can still
        ' be replaced later from AttributeBytes.
        If (CLng(Flags) And EmbeddedData.ReadInt32(25647)) <> 0 Then
            Attributes = CType(BitConverter.ToInt32(source, offset), EventMask)
            offset += EmbeddedData.ReadInt32(25651)
        End If

        CreatedTime = Date.MinValue
        If (CLng(Flags) And EmbeddedData.ReadInt32(25655)) <> 0 Then
            Dim createdTicks As Long = BitConverter.ToInt64(source, offset)
            ' FromFileTime treats the Int64 as a Windows file time and converts it to local time.
            ' Without this bit, CreatedTime stays at Date.MinValue.
            CreatedTime = Date.FromFileTime(createdTicks)
            offset += EmbeddedData.ReadInt32(25659)
        End If

        ExpirationDate = Date.MaxValue
        If (CLng(Flags) And EmbeddedData.ReadInt32(25663)) <> 0 Then
            Dim expirationTicks As Long = BitConverter.ToInt64(source, offset)
            ExpirationDate = Date.FromFileTime(expirationTicks)
            offset += EmbeddedData.ReadInt32(25667)
        End If

        Data = Nothing
        If (CLng(Flags) And EmbeddedData.ReadInt32(25671)) <> 0 Then
            ' The length prefix is a signed 16-bit value. For example, a prefix of 3 allocates a
            ' three-byte array, copies the three bytes after the prefix and leaves offset just
            ' past them.
            Dim dataLength As Integer = BitConverter.ToInt16(source, offset)
            offset += EmbeddedData.ReadInt32(25675)
            Data = New Byte(dataLength - 1) {}
            Buffer.BlockCopy(source, offset, Data, EmbeddedData.ReadInt32(25679), dataLength)
            offset += dataLength
        End If

        Priority = CShort(EmbeddedData.ReadInt32(25683))
        If (CLng(Flags) And EmbeddedData.ReadInt32(25687)) <> 0 Then
            Priority = BitConverter.ToInt16(source, offset)
            offset += EmbeddedData.ReadInt32(25691)
        End If

        Generation = CShort(EmbeddedData.ReadInt32(25695))
        If (CLng(Flags) And EmbeddedData.ReadInt32(25699)) <> 0 Then
            Generation = BitConverter.ToInt16(source, offset)
            offset += EmbeddedData.ReadInt32(25703)
        End If

        BuildNumber = CShort(EmbeddedData.ReadInt32(25707))
        If (CLng(Flags) And EmbeddedData.ReadInt32(25711)) <> 0 Then
            BuildNumber = BitConverter.ToInt16(source, offset)
            offset += EmbeddedData.ReadInt32(25715)
        End If

        AttributeBits = CShort(EmbeddedData.ReadInt32(25719))
        If (CLng(Flags) And EmbeddedData.ReadInt32(25723)) <> 0 Then
            AttributeBits = BitConverter.ToInt16(source, offset)
            offset += EmbeddedData.ReadInt32(25727)
        End If

        MajorVersion = CShort(EmbeddedData.ReadInt32(25731))
        If (CLng(Flags) And EmbeddedData.ReadInt32(25735)) <> 0 Then
            ' MajorVersion is read from a single byte, unlike its 16-bit neighbours.
            MajorVersion = source(offset)
            offset += EmbeddedData.ReadInt32(25739)
        End If

        Alignment = CShort(EmbeddedData.ReadInt32(25743))
        If (CLng(Flags) And EmbeddedData.ReadInt32(25747)) <> 0 Then
            Alignment = BitConverter.ToInt16(source, offset)
            offset += EmbeddedData.ReadInt32(25751)
        End If

        GraceDaysValue = CShort(EmbeddedData.ReadInt32(25755))
        If (CLng(Flags) And EmbeddedData.ReadInt32(25759)) <> 0 Then
            GraceDaysValue = BitConverter.ToInt16(source, offset)
            offset += EmbeddedData.ReadInt32(25763)
        End If

        Sequence = CShort(EmbeddedData.ReadInt32(25767))
        If (CLng(Flags) And EmbeddedData.ReadInt32(25771)) <> 0 Then
            Sequence = BitConverter.ToInt16(source, offset)
            offset += EmbeddedData.ReadInt32(25775)
        End If

        ActivationNote = String.Empty
        If (CLng(Flags) And EmbeddedData.ReadInt32(25779)) <> 0 Then
            Dim noteLength As Integer = BitConverter.ToUInt16(source, offset)
            offset += EmbeddedData.ReadInt32(25783)
            ' When the length is at or below the threshold, only the prefix is consumed and
            ' ActivationNote stays empty. Label and Hash below follow the same rule.
            If noteLength > EmbeddedData.ReadInt32(25787) Then
                ActivationNote = Encoding.UTF8.GetString(source, offset, noteLength)
                offset += noteLength
            End If
        End If

        DataBytes = Nothing
        ' This field needs one bit set and a second bit clear. Its size comes from KeyBytes and
        ' not from the buffer, so KeyBytes must be loaded before this call or the slice will not
        ' match what was written.
        If (CLng(Flags) And EmbeddedData.ReadInt32(25791)) <> 0 AndAlso (CLng(Flags) And EmbeddedData.ReadInt32(25795)) = 0 Then
            Dim sigLength As Integer = CryptoUtil.GetSignatureLength(KeyBytes)
            DataBytes = New Byte(sigLength \ EmbeddedData.ReadInt32(25799) - 1) {}
            Buffer.BlockCopy(source, offset, DataBytes, EmbeddedData.ReadInt32(25803), sigLength \ EmbeddedData.ReadInt32(25807))
            offset += sigLength \ EmbeddedData.ReadInt32(25811)
        End If

        AssemblyId = Nothing
        If (CLng(Flags) And EmbeddedData.ReadInt32(25815)) <> 0 Then
            AssemblyId = New AssemblyName()
            ' The stream covers only the bytes after offset. The reader's position is therefore
            ' relative to offset, and it is added back once the reads finish.
            Dim stream As MemoryStream = New MemoryStream(source, offset, source.Length - offset, EmbeddedData.ReadInt32(25819) <> 0)
            Dim reader As BinaryReader = New BinaryReader(stream, Encoding.UTF8)
            AssemblyFlags = CType(reader.ReadByte(), NameFlags)
            If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(25823)) <> 0 Then
                ' ReadString expects the BinaryReader length prefix, not the UInt16 prefix used by
                ' the other strings.
                AssemblyId.Name = reader.ReadString()
            End If
            Dim major As Integer = EmbeddedData.ReadInt32(25827)
            Dim minor As Integer = EmbeddedData.ReadInt32(25831)
            Dim build As Integer = EmbeddedData.ReadInt32(25835)
            Dim revision As Integer = EmbeddedData.ReadInt32(25839)
            If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(25843)) <> 0 Then
                major = reader.ReadInt32()
            End If
            If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(25847)) <> 0 Then
                minor = reader.ReadInt32()
            End If
            If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(25851)) <> 0 Then
                build = reader.ReadInt32()
            End If
            If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(25855)) <> 0 Then
                revision = reader.ReadInt32()
            End If
            ' Version parts whose bits are clear keep their EmbeddedData defaults. The Version
            ' constructor throws if any part is negative.
            AssemblyId.Version = New Version(major, minor, build, revision)
            If (CInt(AssemblyFlags) And EmbeddedData.ReadInt32(25859)) <> 0 Then
                Dim token As Byte() = reader.ReadBytes(EmbeddedData.ReadInt32(25863))
                If token IsNot Nothing Then
                    AssemblyId.SetPublicKeyToken(token)
                End If
            End If
            ' The cursor advances by exactly what the reader consumed, including the flags byte.
            offset += CInt(stream.Position)
        End If

        Hash = Nothing
        If (CLng(Flags) And EmbeddedData.ReadInt32(25867)) <> 0 Then
            Dim hashLength As Integer = BitConverter.ToUInt16(source, offset)
            offset += EmbeddedData.ReadInt32(25871)
            If hashLength > EmbeddedData.ReadInt32(25875) Then
                Hash = Encoding.UTF8.GetString(source, offset, hashLength)
                offset += hashLength
            End If
        End If

        AttributeBytes = Nothing
        If (CLng(Flags) And EmbeddedData.ReadInt32(25879)) <> 0 Then
            ' The length prefix here is a single byte, so this block holds at most 255 bytes.
            Dim attrLength As Integer = source(offset)
            offset += EmbeddedData.ReadInt32(25883)
            AttributeBytes = New Byte(attrLength - 1) {}
            Array.Copy(source, offset, AttributeBytes, EmbeddedData.ReadInt32(25887), attrLength)
            offset += attrLength
            ' Unless this bit is set, Attributes is rebuilt from the bytes just read, which
            ' overrides the value read near the top.
            If (CLng(Flags) And EmbeddedData.ReadInt32(25891)) = 0 Then
                Attributes = ArrayUtil.ToEventMask(AttributeBytes)
            End If
        ElseIf CInt(Attributes) <> 0 Then
            ' When no block is stored, the bytes are derived from Attributes instead. On a
            ' little-endian machine, Attributes = 5 gives {5, 0, 0, 0}.
            AttributeBytes = BitConverter.GetBytes(CInt(Attributes))
        End If

        Duration = New TimeSpan()
        If (CLng(Flags) And EmbeddedData.ReadInt32(25895)) <> 0 Then
            ' The stored Int64 is a tick count, so a value of 10,000,000 gives one second.
            Duration = New TimeSpan(BitConverter.ToInt64(source, offset))
            offset += EmbeddedData.ReadInt32(25899)
        End If

        Label = Nothing
        If (CLng(Flags) And EmbeddedData.ReadInt32(25903)) <> 0 Then
            Dim labelLength As Integer = BitConverter.ToUInt16(source, offset)
            offset += EmbeddedData.ReadInt32(25907)
            If labelLength > EmbeddedData.ReadInt32(25911) Then
                Label = Encoding.UTF8.GetString(source, offset, labelLength)
                offset += labelLength
            End If
        End If

        Attempts2 = EmbeddedData.ReadInt32(25915)
        If (CLng(Flags) And EmbeddedData.ReadInt32(25919)) <> 0 Then
            Attempts2 = BitConverter.ToInt32(source, offset)
            offset += EmbeddedData.ReadInt32(25923)
        End If

        Validation = CType(EmbeddedData.ReadInt32(25927), DeviceFlag)
        If (CLng(Flags) And EmbeddedData.ReadInt32(25931)) <> 0 Then
            Validation = CType(source(offset), DeviceFlag)
            offset += EmbeddedData.ReadInt32(25935)
        End If

        ' From here on, presence is tested against this byte instead of Flags. LastCheck and Blob
        ' therefore depend on it and are not controlled by the header.
        StatusFlags = CType(EmbeddedData.ReadInt32(25939), Global.StatusFlags)
        If (CLng(Flags) And EmbeddedData.ReadInt32(25943)) <> 0 Then
            StatusFlags = CType(source(offset), Global.StatusFlags)
            offset += EmbeddedData.ReadInt32(25947)
        End If

        LastCheck = Date.MaxValue
        If (CInt(StatusFlags) And EmbeddedData.ReadInt32(25951)) <> 0 Then
            Dim checkTicks As Long = BitConverter.ToInt64(source, offset)
            LastCheck = Date.FromFileTime(checkTicks)
            offset += EmbeddedData.ReadInt32(25955)
        End If

        Blob = Nothing
        If (CInt(StatusFlags) And EmbeddedData.ReadInt32(25959)) <> 0 Then
            Dim blobLength As Integer = BitConverter.ToInt16(source, offset)
            offset += EmbeddedData.ReadInt32(25963)
            Blob = New Byte(blobLength - 1) {}
            Buffer.BlockCopy(source, offset, Blob, EmbeddedData.ReadInt32(25967), blobLength)
            offset += blobLength
        End If

        ' This keeps a reference to the caller's array, not a copy.
        LicenseBytes2 = source
    End Sub

    ''' <summary>
    ''' The getter validates before returning Label. The setter requires an initialized instance and
    ''' updates Label's presence bit as well.
    ''' </summary>
    Public Property Text As String
        Get
            Me.Validate2()
            Return Label
        End Get
        Set(ByVal value As String)
            If Not IsInitialized Then Throw New InvalidOperationException(StringResources.ReadString(40016))
            Label = value
            If Not Label Is Nothing Then
                ' The bit is set only when Label is longer than the threshold. The same clearing
                ' mask is used for a short Label and for Nothing, so both serialize without a
                ' label.
                If Label.Length > EmbeddedData.ReadInt32(25971) Then
                    Flags = CType(CLng(Flags) Or (EmbeddedData.ReadInt32(25975) And &HFFFFFFFFL), StatusFlags)
                Else
                    Flags = CType(CLng(Flags) And EmbeddedData.ReadInt32(25979), StatusFlags)
                End If
            Else
                Flags = CType(CLng(Flags) And EmbeddedData.ReadInt32(25979), StatusFlags)
            End If
        End Set

    End Property

    Public Function ReadText() As String

        ' Validate2 runs outside the Try block, so an exception it throws reaches the caller and
        ' is not turned into an empty result.
        Me.Validate2()
        Try
            ' If this bit is set, Label is returned as it is and nothing is serialized.
            If (CLng(Flags) And EmbeddedData.ReadInt32(25983)) <> 0 Then
                Return Label
            End If
            ' Serialize reads Flags, so Flags is changed temporarily and then restored in Finally.
            Dim O As StatusFlags = Flags
            Dim PB As Byte(), PH As Byte()
            Try
                If Not DataBytes Is Nothing Then
                    ' One mask clears bits and the other sets bits. The pair must be applied in
                    ' this order.
                    Flags = CType(CLng(Flags) And EmbeddedData.ReadInt32(25987), StatusFlags)
                    Flags = CType(CLng(Flags) Or (EmbeddedData.ReadInt32(25991) And &HFFFFFFFFL), StatusFlags)
                    PB = Me.Serialize()
                    PH = BitConverter.GetBytes(CUInt(Flags))
                    ' The adjusted flags are written into the serialized bytes at a fixed
                    ' position, so the output carries them even after Flags is restored.
                    PH.CopyTo(PB, EmbeddedData.ReadInt32(25995))
                    Dim Result As String
                    ' The signature length from KeyBytes decides whether the output is plain
                    ' Base64 or uses ConcatEncode with its extra arguments.
                    If CryptoUtil.GetSignatureLength(KeyBytes) <> EmbeddedData.ReadInt32(25999) Then
                        Result = CryptoUtil.ConcatToBase64(PB, DataBytes)
                    Else
                        Result = CryptoUtil.ConcatEncode(PB, DataBytes, EmbeddedData.ReadInt32(26003), EmbeddedData.ReadInt32(26007) <> 0)
                    End If
                    Return Result
                End If
            Finally
                ' This always runs, so Flags is restored whether serialization succeeds, throws or
                ' returns early.
                Flags = O
            End Try
        Catch
        End Try
        ' This is reached when DataBytes is Nothing or when any exception inside the Try block is
        ' swallowed. Callers cannot tell these two cases apart.
        Return String.Empty
    End Function

#End Region

End Class
