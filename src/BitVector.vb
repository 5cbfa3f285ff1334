' Stores a fixed-length sequence of bits packed into an array of UShort words, with operations to
' set, clear, toggle and test single bits, shift the whole vector, read and write bit ranges as
' integers or byte chunks, convert to and from text, and compare vectors. Each instance holds
' _bitLength and the _words array, plus _freeBits and _lastWordMask, which Initialize and
' SetLength derive from the length and word count. The single-bit, counting, inverting and string
' methods all rely on those derived fields matching the array. Range reads and writes work one bit
' at a time through TestBit and AssignBit, and the byte-chunk methods split a range and call the
' range methods. Loop bounds, steps, masks and result codes come from EmbeddedData at run time
' instead of literals.
Imports System.Text.RegularExpressions

''' <summary>
''' Public members take and return UShort, UInteger and ULong, which are not CLS-compliant types, so
''' the type is marked non-compliant.
''' </summary>
<CLSCompliant(False)>
Friend NotInheritable Class BitVector
    Implements IComparable, IComparable(Of BitVector), IEquatable(Of BitVector)

#Region "Member Variables"
    ''' <summary>
    ''' Logical length in bits; it can be smaller than the storage held in _words.
    ''' </summary>
    Protected _bitLength As Integer
    Protected _words() As UShort
    ''' <summary>
    ''' Storage capacity of _words minus _bitLength; the bit-offset methods add it to every offset,
    ''' and the string converters cut this much off their output.
    ''' </summary>
    Protected _freeBits As Integer
    ''' <summary>
    ''' Applied to one word by Count, Invert and SetAll so that only the bits this mask keeps are
    ''' counted, flipped or set in that word.
    ''' </summary>
    Protected _lastWordMask As UShort
#End Region 'Member Variables

#Region "Construction"
    Public Sub New(ByVal size As Integer)
        ' The starting array length comes from EmbeddedData, not from size; Initialize grows the
        ' array afterward if size needs more words.
        Me.Initialize(size, New UShort(EmbeddedData.ReadInt32(9548) - 1) {})
    End Sub

    Public Sub New(ByVal words() As UShort)
        ' Length is inferred from the array: the word count times an embedded factor, so every
        ' stored bit is treated as part of the vector.
        Me.Initialize(words.Length * EmbeddedData.ReadInt32(9552),
                      ArrayOps.DuplicateArray(Of UShort)(words))
    End Sub

    Public Sub New(ByVal size As Integer, ByVal words() As UShort)
        Me.Initialize(size, ArrayOps.DuplicateArray(Of UShort)(words))
    End Sub

    Public Sub New(ByVal other As BitVector)
        ' Takes its words through other.GetWords() rather than reading other._words directly.
        Me.Initialize(other.Length, other.GetWords())
    End Sub

    Public Sub New(ByVal size As Integer, ByVal words() As UShort, ByVal copy As Boolean)
        ' When copy is False and the array is already long enough, Initialize stores the caller's
        ' array as it is, so later changes through either reference are seen by both.
        If (copy) Then
            words = ArrayOps.DuplicateArray(Of UShort)(words)
        End If

        Me.Initialize(size, words)
    End Sub
#End Region 'Construction

#Region "Properties"
    Default Public ReadOnly Property Item(ByVal index As Integer) As UShort
        Get
            ' Returns a raw storage word by array index, not a bit by offset; an index outside
            ' _words raises IndexOutOfRangeException from the array access.
            Return Me._words(index)
        End Get
    End Property

    Public ReadOnly Property Length As Integer
        Get
            Return _bitLength
        End Get
    End Property

    Public ReadOnly Property WordCount As Integer
        Get
            Return _words.Length
        End Get
    End Property

    Public ReadOnly Property [Any] As Boolean
        Get
            ' Exits on the first word that differs from the embedded comparison value, so the scan
            ' stops early on a match.
            For e As Integer = Me._words.Length - EmbeddedData.ReadInt32(8756) To EmbeddedData.ReadInt32(8772) Step EmbeddedData.ReadInt32(8768)
                If (Me._words(e) <> EmbeddedData.ReadInt32(8760)) Then
                    Return EmbeddedData.ReadInt32(8764) <> 0
                End If
            Next e

            Return EmbeddedData.ReadInt32(8776) <> 0
        End Get
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' Converts Any to 1 or 0 and compares it with an embedded value, so the result is
            ' defined entirely through Any.
            Return If(Me.Any, 1, 0) = EmbeddedData.ReadInt32(8780)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Dim total As Integer = EmbeddedData.ReadInt32(8784)
            ' Sums the set bits of each word the loop covers with CountBits.
            For e As Integer = Me._words.Length - EmbeddedData.ReadInt32(8788) To EmbeddedData.ReadInt32(8796) Step EmbeddedData.ReadInt32(8792)
                total += CountBits(Me._words(e))
            Next e

            ' This word is ANDed with _lastWordMask first, so bits the mask clears are left out of
            ' the total.
            total += CountBits(Me._words(EmbeddedData.ReadInt32(8800)) And Me._lastWordMask)
            Return total
        End Get
    End Property
#End Region 'Properties

#Region "Length adjustment"
    ''' <summary>
    ''' Resizing keeps existing words through ReDim Preserve: growing appends zero words, and
    ''' shrinking drops words from the end of the array. This must keep the same _freeBits and
    ''' _lastWordMask formulas as Initialize, or the bit-offset methods will disagree with vectors
    ''' built by a constructor.
    ''' </summary>
    Public Sub SetLength(ByVal size As Integer)
        Me._bitLength = size

        Dim extra As Integer = (size + EmbeddedData.ReadInt32(8804)) \ EmbeddedData.ReadInt32(8808)
        ReDim Preserve Me._words(extra - EmbeddedData.ReadInt32(8812) + EmbeddedData.ReadInt32(8816) - 1)

        Me._freeBits = Me._words.Length * EmbeddedData.ReadInt32(8820) - Me._bitLength
        If (Me._freeBits = EmbeddedData.ReadInt32(8824)) Then
            Me._lastWordMask = CUShort(EmbeddedData.ReadInt32(8828) And &HFFFF)
        Else
            ' The shift count is ANDed with an embedded value and the shifted result is cut to 16
            ' bits before CUShort, so the conversion cannot overflow.
            Me._lastWordMask = Not CUShort(CUShort((EmbeddedData.ReadInt32(8832) << (Me._freeBits And EmbeddedData.ReadInt32(8836))) And &HFFFF) - EmbeddedData.ReadInt32(8840))
        End If
    End Sub

#End Region

#Region "Shifts"
    Public Shared Operator >>(ByVal source As BitVector, ByVal shift As Integer) As BitVector
        ' Both operators build a new vector from source through the copy constructor and shift
        ' that instance, leaving source's own fields unchanged.
        Dim result As New BitVector(source)
        result.ShiftRightInPlace(shift)
        Return result
    End Operator

    Public Shared Operator <<(ByVal source As BitVector, ByVal shift As Integer) As BitVector
        Dim result As New BitVector(source)
        result.ShiftLeftInPlace(shift)
        Return result
    End Operator

    Public Sub ShiftLeftInPlace(ByVal shift As Integer)
        If (shift > EmbeddedData.ReadInt32(8844)) Then
            ' The shift is split into a whole-word part (shift divided by an embedded value) and a
            ' remainder within a word, handled in two passes.
            Dim extra As Integer = shift \ EmbeddedData.ReadInt32(8848)
            If (extra > EmbeddedData.ReadInt32(8852)) Then
                For j As Integer = EmbeddedData.ReadInt32(8856) To Me._words.Length - EmbeddedData.ReadInt32(8860) - extra Step EmbeddedData.ReadInt32(8864)
                    ' A left shift moves each word to a lower index (it reads j + extra), so lower
                    ' indices hold the more significant end of the vector.
                    Me._words(j) = Me._words(j + extra)
                Next j
                For k As Integer = Me._words.Length - EmbeddedData.ReadInt32(8868) - extra + EmbeddedData.ReadInt32(8872) To Me._words.Length - EmbeddedData.ReadInt32(8876) Step EmbeddedData.ReadInt32(8884)
                    ' Fills the words at the high-index end that the whole-word move left vacated.
                    Me._words(k) = CUShort(EmbeddedData.ReadInt32(8880) And &HFFFF)
                Next k
            End If

            shift = shift Mod EmbeddedData.ReadInt32(8888)
            If (shift > EmbeddedData.ReadInt32(8892)) Then
                For m As Integer = EmbeddedData.ReadInt32(8896) To Me._words.Length - EmbeddedData.ReadInt32(8900) Step EmbeddedData.ReadInt32(8924)
                    Me._words(m) = CUShort((CInt(Me._words(m)) << (shift And EmbeddedData.ReadInt32(8904))) And &HFFFF)
                    If (m < Me._words.Length - EmbeddedData.ReadInt32(8908)) Then
                        ' Carries bits across the word boundary: the next word is shifted right by
                        ' the embedded width minus the remaining shift and ORed in, and the test
                        ' before it means the last word receives no carry.
                        Me._words(m) = Me._words(m) Or CUShort(CInt(Me._words(m + EmbeddedData.ReadInt32(8912))) >> ((EmbeddedData.ReadInt32(8916) - shift) And EmbeddedData.ReadInt32(8920)))
                    End If
                Next m
            End If
        ElseIf (shift < EmbeddedData.ReadInt32(8928)) Then
            ' A negative shift is passed to ShiftRightInPlace with an embedded value minus shift
            ' as the amount; ShiftRightInPlace sends negative amounts back here the same way.
            Me.ShiftRightInPlace(EmbeddedData.ReadInt32(8932) - shift)
        Else ' shift = 0
            ' do nothing
        End If
    End Sub

    Public Sub ShiftRightInPlace(ByVal shift As Integer)
        If (shift > EmbeddedData.ReadInt32(8936)) Then
            Dim extra As Integer = shift \ EmbeddedData.ReadInt32(8940)
            If (extra > EmbeddedData.ReadInt32(8944)) Then
                For j As Integer = Me._words.Length - EmbeddedData.ReadInt32(8948) To extra Step EmbeddedData.ReadInt32(8952)
                    ' Mirror of the left shift: words move to higher indices, reading from j -
                    ' extra.
                    Me._words(j) = Me._words(j - extra)
                Next j
                For k As Integer = extra - EmbeddedData.ReadInt32(8956) To EmbeddedData.ReadInt32(8968) Step EmbeddedData.ReadInt32(8964)
                    ' Fills the words at the low-index end that the whole-word move left vacated.
                    Me._words(k) = CUShort(EmbeddedData.ReadInt32(8960) And &HFFFF)
                Next k
            End If

            shift = shift Mod EmbeddedData.ReadInt32(8972)
            If (shift > EmbeddedData.ReadInt32(8976)) Then
                For m As Integer = Me._words.Length - EmbeddedData.ReadInt32(8980) To EmbeddedData.ReadInt32(9008) Step EmbeddedData.ReadInt32(9004)
                    Me._words(m) = CUShort(CInt(Me._words(m)) >> (shift And EmbeddedData.ReadInt32(8984)))
                    If (m > EmbeddedData.ReadInt32(8988)) Then
                        ' Carry goes the other way: bits from the previous word are shifted left
                        ' into this word, and the test before it means the first word receives no
                        ' carry.
                        Me._words(m) = Me._words(m) Or CUShort((CInt(Me._words(m - EmbeddedData.ReadInt32(8992))) << ((EmbeddedData.ReadInt32(8996) - shift) And EmbeddedData.ReadInt32(9000))) And &HFFFF)
                    End If
                Next m
            End If
        ElseIf (shift < EmbeddedData.ReadInt32(9012)) Then
            Me.ShiftLeftInPlace(EmbeddedData.ReadInt32(9016) - shift)
        Else ' shift = 0
            ' do nothing
        End If
    End Sub
#End Region

#Region "Bitwise mutation operations"
#Region "Invert"
    Public Sub Invert()
        For e As Integer = Me._words.Length - EmbeddedData.ReadInt32(9020) To EmbeddedData.ReadInt32(9032) Step EmbeddedData.ReadInt32(9028)
            ' Each word is XORed with an embedded value and cut to 16 bits before CUShort.
            Me._words(e) = CUShort((CInt(Me._words(e)) Xor EmbeddedData.ReadInt32(9024)) And &HFFFF)
        Next e

        ' This word is then XORed with _lastWordMask, so only the positions that mask keeps change
        ' in this extra step.
        Me._words(EmbeddedData.ReadInt32(9036)) = Me._words(EmbeddedData.ReadInt32(9040)) Xor Me._lastWordMask
    End Sub

    Public Sub ToggleBit(ByVal offset As Integer)
        ' Only offsets at or beyond _bitLength are rejected here; the same guard is repeated in
        ' ClearBit, SetBit and TestBit.
        If (offset >= Me._bitLength) Then Throw New IndexOutOfRangeException()

        Dim b As Integer, shift As Integer
        ' The word index comes from the distance between _bitLength and offset, while the bit
        ' position inside the word comes from offset plus _freeBits, so the padding counted in
        ' _freeBits moves where every offset lands. ClearBit, SetBit and TestBit repeat this
        ' mapping and must stay identical.
        b = (Me._bitLength - EmbeddedData.ReadInt32(9044) - offset) \ EmbeddedData.ReadInt32(9048)
        shift = (offset + Me._freeBits) Mod EmbeddedData.ReadInt32(9052)
        Dim mask As UShort
        mask = CUShort((EmbeddedData.ReadInt32(9056) << (shift And EmbeddedData.ReadInt32(9060))) And &HFFFF)

        ' XOR flips only the masked bit and leaves the rest of the word as it was.
        Me._words(b) = Me._words(b) Xor mask
    End Sub
#End Region 'Invert

#Region "Clear"
    Public Sub ClearAll()
        For e As Integer = Me._words.Length - EmbeddedData.ReadInt32(9064) To EmbeddedData.ReadInt32(9076) Step EmbeddedData.ReadInt32(9072)
            ' Every word in the loop gets the same embedded value; _lastWordMask is not applied
            ' here, unlike SetAll.
            Me._words(e) = CUShort(EmbeddedData.ReadInt32(9068) And &HFFFF)
        Next e
    End Sub

    Public Sub ClearBit(ByVal offset As Integer)
        If (offset >= Me._bitLength) Then Throw New IndexOutOfRangeException()

        Dim b As Integer, shift As Integer
        b = (Me._bitLength - EmbeddedData.ReadInt32(9080) - offset) \ EmbeddedData.ReadInt32(9084)
        shift = (offset + Me._freeBits) Mod EmbeddedData.ReadInt32(9088)
        Dim mask As UShort
        mask = CUShort((EmbeddedData.ReadInt32(9092) << (shift And EmbeddedData.ReadInt32(9096))) And &HFFFF)

        ' And Not mask clears only the selected bit.
        Me._words(b) = Me._words(b) And Not mask
    End Sub
#End Region 'Clear

#Region "Set"
    Public Sub SetAll()
        For e As Integer = Me._words.Length - EmbeddedData.ReadInt32(9100) To EmbeddedData.ReadInt32(9112) Step EmbeddedData.ReadInt32(9108)
            Me._words(e) = CUShort(EmbeddedData.ReadInt32(9104) And &HFFFF)
        Next e

        ' This word is set to _lastWordMask itself, so it carries only the bits that mask allows.
        Me._words(EmbeddedData.ReadInt32(9116)) = Me._lastWordMask
    End Sub

    Public Sub SetBit(ByVal offset As Integer)
        If (offset >= Me._bitLength) Then Throw New IndexOutOfRangeException()

        Dim b As Integer, shift As Integer
        b = (Me._bitLength - EmbeddedData.ReadInt32(9120) - offset) \ EmbeddedData.ReadInt32(9124)
        shift = (offset + Me._freeBits) Mod EmbeddedData.ReadInt32(9128)
        Dim mask As UShort
        mask = CUShort((EmbeddedData.ReadInt32(9132) << (shift And EmbeddedData.ReadInt32(9136))) And &HFFFF)

        Me._words(b) = Me._words(b) Or mask
    End Sub
#End Region ' Set

    Public Sub AssignBit(ByVal offset As Integer, ByVal value As Boolean)
        If (value) Then
            ' Both branches go through the range-checked single-bit methods, so AssignBit throws
            ' for the same offsets they reject.
            Me.SetBit(offset)
        Else
            Me.ClearBit(offset)
        End If
    End Sub

    Public Function TestBit(ByVal offset As Integer) As Boolean
        If (offset >= Me._bitLength) Then Throw New IndexOutOfRangeException()

        Dim b As Integer, shift As Integer
        b = (Me._bitLength - EmbeddedData.ReadInt32(9140) - offset) \ EmbeddedData.ReadInt32(9144)
        shift = (offset + Me._freeBits) Mod EmbeddedData.ReadInt32(9148)
        Dim mask As UShort
        mask = CUShort((EmbeddedData.ReadInt32(9152) << (shift And EmbeddedData.ReadInt32(9156))) And &HFFFF)

        ' Turns the masked word into 1 or 0 by comparing it with an embedded value, then compares
        ' that with another embedded value to produce the Boolean.
        Return If((Me._words(b) And mask) = EmbeddedData.ReadInt32(9160), 1, 0) = EmbeddedData.ReadInt32(9164)
    End Function
#End Region 'Bitwise mutation operations

#Region "Get set section"
    ''' <summary>
    ''' Builds the value one bit at a time, visiting highBit first, so the first bit read is shifted
    ''' furthest by the later steps. Each bit goes through TestBit, so any offset in the range at or
    ''' beyond _bitLength throws.
    ''' </summary>
    Public Function ReadBits(ByVal highBit As Integer, ByVal lowBit As Integer) As ULong
        Dim result As ULong = CULng(EmbeddedData.ReadInt32(9168))
        For e As Integer = highBit To lowBit Step -EmbeddedData.ReadInt32(9180)
            result = result << EmbeddedData.ReadInt32(9172)
            If (Me.TestBit(e)) Then
                result = result Or CULng(EmbeddedData.ReadInt32(9176))
            End If
        Next e

        Return result
    End Function

    Public Function ReadBytes(ByVal highBit As Integer, ByVal lowBit As Integer, ByVal bitsPerByte As Integer) As Byte()
        ' bitTotal is the width of the inclusive range from lowBit to highBit, adjusted by an
        ' embedded value.
        Dim bitTotal As Integer = highBit - lowBit + EmbeddedData.ReadInt32(9184)
        Dim bytes As Byte()
        ' Integer division means bits left over after the last full chunk are not returned, and a
        ' bitsPerByte of zero raises DivideByZeroException.
        Dim extra As Integer = bitTotal \ bitsPerByte
        bytes = New Byte(extra - EmbeddedData.ReadInt32(9188) + EmbeddedData.ReadInt32(9192) - 1) {}

        For i As Integer = EmbeddedData.ReadInt32(9196) To extra - EmbeddedData.ReadInt32(9200) Step EmbeddedData.ReadInt32(9208)
            Dim byteHigh As Integer = highBit - i * bitsPerByte
            Dim byteLow As Integer = byteHigh - bitsPerByte + EmbeddedData.ReadInt32(9204)
            ' Chunks are taken from highBit downward, so bytes(0) holds the bits nearest highBit;
            ' CByte raises OverflowException if a chunk's value does not fit in a byte, which can
            ' happen when bitsPerByte is larger than a byte's width.
            bytes(i) = CByte(Me.ReadBits(byteHigh, byteLow))
        Next i

        Return bytes
    End Function

    Public Sub WriteBits(ByVal highBit As Integer,
                         ByVal lowBit As Integer,
                         ByVal value As ULong)
        ' Starts at lowBit, so the lowest part of value goes to lowBit first.
        For e As Integer = lowBit To highBit Step EmbeddedData.ReadInt32(9220)
            ' The remainder of value by an embedded divisor decides whether the bit is set or
            ' cleared, and value is then shifted right for the next position.
            Me.AssignBit(e, Convert.ToBoolean(value Mod EmbeddedData.ReadInt32(9212)))
            value = value >> EmbeddedData.ReadInt32(9216)
        Next e
    End Sub

    Public Sub WriteBits(ByVal highBit As Integer,
                         ByVal lowBit As Integer,
                         ByVal value As Byte)
        Me.WriteBits(highBit, lowBit, CULng(value))
    End Sub

    Public Sub WriteBits(ByVal highBit As Integer,
                         ByVal lowBit As Integer,
                         ByVal value As Integer)
        ' CULng raises OverflowException for a negative Integer, so negative values cannot be
        ' written through this overload.
        Me.WriteBits(highBit, lowBit, CULng(value))
    End Sub

    Public Sub WriteBits(ByVal highBit As Integer,
                         ByVal lowBit As Integer,
                         ByVal value As UInteger)
        Me.WriteBits(highBit, lowBit, CULng(value))
    End Sub

    Public Sub WriteBytes(ByVal highBit As Integer,
                          ByVal lowBit As Integer,
                          ByVal bitsPerByte As Integer, ByVal data() As Byte)
        Dim bitTotal As Integer = highBit - lowBit + EmbeddedData.ReadInt32(9224)
        ' ReDim Preserve on the ByVal parameter builds a new local array, so the caller's array is
        ' not resized; data is cut or zero-padded to the chunk count before writing.
        ReDim Preserve data(bitTotal \ bitsPerByte - EmbeddedData.ReadInt32(9228) + EmbeddedData.ReadInt32(9232) - 1)
        For i As Integer = EmbeddedData.ReadInt32(9236) To data.Length - EmbeddedData.ReadInt32(9240) Step EmbeddedData.ReadInt32(9248)
            Dim byteHigh As Integer = highBit - i * bitsPerByte
            Dim byteLow As Integer = byteHigh - bitsPerByte + EmbeddedData.ReadInt32(9244)
            ' Chunks are laid out from highBit downward, matching ReadBytes, so data(0) lands
            ' nearest highBit.
            Me.WriteBits(byteHigh, byteLow, data(i))
        Next i

        ' Bits in the range that no full chunk covered; when there are any, the lowest ones
        ' starting at lowBit receive an embedded value instead of data.
        Dim remainingBits As Integer = bitTotal - data.Length * bitsPerByte
        If (remainingBits > EmbeddedData.ReadInt32(9252)) Then
            Me.WriteBits(lowBit + remainingBits - EmbeddedData.ReadInt32(9256), lowBit, EmbeddedData.ReadInt32(9260))
        End If
    End Sub
#End Region 'Functions to put stuff in

#Region "Converters"
    Public Function GetWords() As UShort()
        ' Returns the result of ArrayOps.DuplicateArray on the storage, which the copy constructor
        ' relies on.
        Return ArrayOps.DuplicateArray(Of UShort)(Me._words)
    End Function

    Public Function ToBinaryString() As String
        Dim result As String = ""

        For e As Integer = EmbeddedData.ReadInt32(9264) To Me._words.Length - EmbeddedData.ReadInt32(9268) Step EmbeddedData.ReadInt32(9296)
            Dim g As Integer = EmbeddedData.ReadInt32(9272)
            ' Do...Loop While runs its body before testing, so every word visits at least one bit
            ' position.
            Do
                Dim mask As UShort = CUShort((EmbeddedData.ReadInt32(9276) << (g And EmbeddedData.ReadInt32(9280))) And &HFFFF)
                If ((Me._words(e) And mask) <> EmbeddedData.ReadInt32(9284)) Then
                    ' Each tested bit appends one of two resource strings depending on whether the
                    ' bit is set.
                    result &= StringResources.ReadString(22855)
                Else
                    result &= StringResources.ReadString(5025)
                End If
                g += EmbeddedData.ReadInt32(9288)
            Loop While g >= EmbeddedData.ReadInt32(9292)
        Next e
        ' The result is cut to its length minus _freeBits, so the padding counted in _freeBits is
        ' left out of the text.
        result = result.Substring(EmbeddedData.ReadInt32(9300), result.Length - Me._freeBits)

        Return result
    End Function

    Public Function ToWordString() As String
        Dim result As String = ""
        For e As Integer = EmbeddedData.ReadInt32(9304) To Me._words.Length - EmbeddedData.ReadInt32(9308) Step EmbeddedData.ReadInt32(9312)
            ' Each word is formatted with a format string from StringResources and appended in
            ' array order.
            result &= Me._words(e).ToString(StringResources.ReadString(2234))
        Next e
        ' The amount trimmed is _freeBits divided by an embedded value rather than _freeBits
        ' itself, since each formatted word covers more than one bit.
        result = result.Substring(EmbeddedData.ReadInt32(9316), result.Length - Me._freeBits \ EmbeddedData.ReadInt32(9320))
        Return result
    End Function

    Public Shared Function ParseBinary(ByVal text As String) As BitVector
        ' Input must match the resource pattern first, and a mismatch throws ArgumentException
        ' with the bad text appended; a Nothing text makes Regex.IsMatch throw
        ' ArgumentNullException.
        If (Not Regex.IsMatch(text, StringResources.ReadString(22858))) Then
            Throw New ArgumentException(StringResources.ReadString(22873) & text)
        End If

        Dim bitTotal As Integer = text.Length
        ' The number of words comes from the text length rounded up using embedded values.
        Dim extra As Integer = (bitTotal + EmbeddedData.ReadInt32(9324)) \ EmbeddedData.ReadInt32(9328)
        ' Right-padding puts the filler at the end of the last chunk, and the vector keeps
        ' text.Length as its length, so the filler falls into the free bits.
        text = text.PadRight(extra * EmbeddedData.ReadInt32(9332), ChrW(EmbeddedData.ReadInt32(9336)))

        Dim words() As UShort = New UShort(extra - EmbeddedData.ReadInt32(9340) + EmbeddedData.ReadInt32(9344) - 1) {}
        For i As Integer = EmbeddedData.ReadInt32(9348) To extra - EmbeddedData.ReadInt32(9352) Step EmbeddedData.ReadInt32(9368)
            ' Convert.ToUInt16 with a base argument only accepts bases 2, 8, 10 and 16, and it
            ' throws if a chunk holds a digit the base does not allow.
            words(i) = Convert.ToUInt16(text.Substring(i * EmbeddedData.ReadInt32(9356), EmbeddedData.ReadInt32(9360)), EmbeddedData.ReadInt32(9364)) ' BinaryString
        Next i

        Return New BitVector(bitTotal, words)
    End Function

    Public Shared Function ParseHex(ByVal hex As String) As BitVector
        If (Not Regex.IsMatch(hex, StringResources.ReadString(22920))) Then
            Throw New ArgumentException(StringResources.ReadString(22949) & hex)
        End If

        ' Each hex character counts as an embedded number of bits, so the length is the character
        ' count times that factor.
        Dim bitTotal As Integer = hex.Length * EmbeddedData.ReadInt32(9372)
        Dim extra As Integer = (bitTotal + EmbeddedData.ReadInt32(9376)) \ EmbeddedData.ReadInt32(9380)
        hex = hex.PadRight(extra * EmbeddedData.ReadInt32(9384), ChrW(EmbeddedData.ReadInt32(9388)))

        Dim words() As UShort = New UShort(extra - EmbeddedData.ReadInt32(9392) + EmbeddedData.ReadInt32(9396) - 1) {}
        For i As Integer = EmbeddedData.ReadInt32(9400) To extra - EmbeddedData.ReadInt32(9404) Step EmbeddedData.ReadInt32(9420)
            ' Same chunking as ParseBinary, reading fixed-width substrings with an embedded base.
            words(i) = Convert.ToUInt16(hex.Substring(i * EmbeddedData.ReadInt32(9408), EmbeddedData.ReadInt32(9412)), EmbeddedData.ReadInt32(9416)) ' HexString
        Next i
        Return New BitVector(bitTotal, words)
    End Function
#End Region 'Converters

#Region "IComparable Members"
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' TryCast gives Nothing for any object that is not a BitVector, so such arguments compare
        ' as a null vector.
        Return Compare(Me, TryCast(obj, BitVector))
    End Function

    Public Function CompareTo(ByVal other As BitVector) As Integer Implements IComparable(Of BitVector).CompareTo
        Return Compare(Me, other)
    End Function
#End Region

#Region "IEquatable Members"
    Public Overloads Function Equals(ByVal other As BitVector) As Boolean Implements IEquatable(Of BitVector).Equals
        ' Equality is defined as Compare returning the embedded equal code, so it follows the same
        ' length-first ordering.
        Return Compare(Me, other) = EmbeddedData.ReadInt32(9424)
    End Function

    Public Shared Function AreEqual(ByVal first As BitVector, ByVal second As BitVector) As Boolean
        Return BitVector.Compare(first, second) = EmbeddedData.ReadInt32(9428)
    End Function
#End Region

#Region "Comparer"

    Public Shared Function Compare(ByVal first As BitVector, ByVal second As BitVector) As Integer
        ' The reference check comes first, so two Nothing arguments, or the same instance twice,
        ' compare equal before either null test runs.
        If (CObj(first) Is CObj(second)) Then Return EmbeddedData.ReadInt32(9432)
        If (second Is Nothing) Then Return EmbeddedData.ReadInt32(9436)
        If (first Is Nothing) Then Return EmbeddedData.ReadInt32(9440)

        ' Length decides first; the word contents are only compared when both vectors have the
        ' same _bitLength.
        If (first._bitLength > second._bitLength) Then Return EmbeddedData.ReadInt32(9444)
        If (first._bitLength < second._bitLength) Then Return EmbeddedData.ReadInt32(9448)
        For i As Integer = first._words.Length - EmbeddedData.ReadInt32(9452) To EmbeddedData.ReadInt32(9468) Step EmbeddedData.ReadInt32(9464)
            ' Words are widened to UInteger and compared unsigned, one word at a time; the first
            ' difference decides, and padding bits in the words take part as stored.
            If (CUInt(first._words(i)) > CUInt(second._words(i))) Then
                Return EmbeddedData.ReadInt32(9456)
            ElseIf (CUInt(first._words(i)) < CUInt(second._words(i))) Then
                Return EmbeddedData.ReadInt32(9460)
            End If
        Next i

        Return EmbeddedData.ReadInt32(9472)
    End Function

#End Region 'Comparer

#Region "Initializers"
    Protected Sub Initialize(ByVal size As Integer, ByVal words() As UShort)
        Dim extra As Integer = (size + EmbeddedData.ReadInt32(9476)) \ EmbeddedData.ReadInt32(9480)
        ' The array is only grown, never shrunk, so a longer caller array keeps its extra words
        ' and _freeBits grows to cover them.
        If (words.Length < extra) Then
            ' ReDim Preserve creates a new array, so after growing, the instance no longer shares
            ' the array passed in.
            ReDim Preserve words(extra - EmbeddedData.ReadInt32(9484) + EmbeddedData.ReadInt32(9488) - 1)
        End If

        Me._bitLength = size
        Me._words = words

        ' Same formula as SetLength; both derived fields depend only on the word count and
        ' _bitLength.
        Me._freeBits = Me._words.Length * EmbeddedData.ReadInt32(9492) - Me._bitLength
        If (Me._freeBits = EmbeddedData.ReadInt32(9496)) Then
            Me._lastWordMask = CUShort(EmbeddedData.ReadInt32(9500) And &HFFFF)
        Else
            Me._lastWordMask = Not CUShort(CUShort((EmbeddedData.ReadInt32(9504) << (Me._freeBits And EmbeddedData.ReadInt32(9508))) And &HFFFF) - EmbeddedData.ReadInt32(9512))
        End If
    End Sub
#End Region 'Initializers

#Region "Bit Counting"
    ''' <summary>
    ''' Counts set bits by testing each bit position with a shifted mask; the Do...Loop While checks
    ''' at least one position even if the bound is below the start.
    ''' </summary>
    Private Shared Function CountBits(ByVal value As UShort) As Integer
        Dim c As Integer = EmbeddedData.ReadInt32(9516)
        Dim mask As UShort
        Dim i As Integer = EmbeddedData.ReadInt32(9520)
        Do
            mask = CUShort((EmbeddedData.ReadInt32(9524) << (i And EmbeddedData.ReadInt32(9528))) And &HFFFF)
            If (value And mask) <> EmbeddedData.ReadInt32(9532) Then
                c += EmbeddedData.ReadInt32(9536)
            End If
            i += EmbeddedData.ReadInt32(9540)
        Loop While i <= EmbeddedData.ReadInt32(9544)
        Return c
    End Function
#End Region 'Bit Counting
End Class
