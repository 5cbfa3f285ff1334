Friend NotInheritable Class BitVector2
    Implements System.ICloneable
    Implements System.IComparable
    Implements IEquatable(Of BitVector2)

#Region " Private Values "

    Private m_Length As Integer
    ''' <summary>
    ''' Bit i lives in byte i \ 8 at position i Mod 8, and byte 0 is least significant.
    ''' </summary>
    Private m_Bytes As Byte()

#End Region


#Region " Class General "

    ''' <summary>
    ''' Creates a new array with the desired number of bits.
    ''' </summary>
    ''' <param name="numberOfBits">Number of desired bits.</param>
    Public Sub New(ByVal numberOfBits As Integer)
        m_Length = numberOfBits
        ' Rounds up to whole bytes: 12 bits need 2 bytes, and 0 bits give an empty array.
        Dim byteCount As Integer = (numberOfBits + 7) \ 8
        ReDim m_Bytes(byteCount - 1)
        ClearAll()
    End Sub


    ''' <summary>
    ''' Creates a copy of an existing array.
    ''' </summary>
    ''' <param name="source">The bit array to copy.</param>
    Public Sub New(ByVal source As BitVector2)
        m_Length = source.Length
        ReDim m_Bytes(source.m_Bytes.Length - 1)
        System.Array.Copy(source.m_Bytes, _
                          m_Bytes, _
                          source.m_Bytes.Length)
    End Sub

    ''' <summary>
    ''' Creates a bit array from an existing array of bytes.
    ''' </summary>
    ''' <param name="bytes">An existing byte array. This will be copied.</param>
    Public Sub New(ByVal bytes As Byte())
        ' The bytes are copied, so later changes to the caller's array do not reach this vector.
        m_Length = bytes.Length * 8
        ReDim m_Bytes(bytes.Length - 1)
        System.Array.Copy(bytes, m_Bytes, bytes.Length)
    End Sub

    ''' <summary>
    ''' Creates a bit array from a hex string.
    ''' </summary>
    ''' <param name="hex">A hex string.</param>
    Public Sub New(ByVal hex As String)
        ' Length comes from the digit count before padding, so an odd digit count leaves four
        ' unused high bits in the top byte.
        m_Length = hex.Length * 4
        If hex.Length Mod 2 = 1 Then hex = "0" & hex
        ReDim m_Bytes(hex.Length \ 2 - 1)
        For index As Integer = 0 To hex.Length \ 2 - 1
            Try
                m_Bytes(index) = _
                  Byte.Parse(hex.Substring(index * 2, 2), Globalization.NumberStyles.HexNumber)
            Catch
                ' Any digit that Byte.Parse rejects is reported as ArithmeticException, not
                ' FormatException.
                Throw New System.ArithmeticException("input Is Not In proper format.")
            End Try
        Next
        ' Reversing puts the last two hex digits in byte 0, so bit 0 is the lowest bit of the
        ' final digit. For example, "ABC" gives Length 12, is padded to "0ABC", and is stored as
        ' {&HBC, &H0A}.
        System.Array.Reverse(m_Bytes)
    End Sub

    ''' <summary>
    ''' Indicates if all bits in this array are false.
    ''' </summary>
    Public ReadOnly Property AnyNonZeroByte() As Boolean
        Get
            ' Returns True only when every byte is zero, and also when there are no bytes.
            For Each b As Byte In m_Bytes
                If b Then Return False
            Next
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Indicates if all bits in this array are true.
    ''' </summary>
    Public ReadOnly Property IsSignNegative() As Boolean
        Get
            ' Returns True only when every byte is &HFF, padding bits included, and also when
            ' there are no bytes.
            For Each b As Byte In m_Bytes
                If b <> &HFF Then Return False
            Next
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of bits that are set to true.
    ''' </summary>
    Public ReadOnly Property PopCount() As Integer
        Get
            Dim count As Integer = 0
            ' Counts every bit of every byte, including padding above Length.
            For index As Integer = 0 To m_Bytes.Length - 1
                For bit As Integer = 0 To 7
                    Dim mask As Byte = 1 << (bit And 7)
                    If ((m_Bytes(index) And mask) <> 0) Then
                        count += 1
                    End If
                Next
            Next
            Return count
        End Get
    End Property

    ''' <summary>
    ''' Gets the total number of bits in this array.
    ''' </summary>
    Public ReadOnly Property Length() As Integer
        Get
            Return m_Length
        End Get
    End Property

    ''' <summary>
    ''' Inserts bit space to this array to accommodate the desired number of bits.
    ''' </summary>
    ''' <param name="numberOfBits">Number of desired bits.</param>
    Public Sub Resize(ByVal numberOfBits As Integer)
        m_Length = numberOfBits
        Dim byteCount As Integer = (numberOfBits + 7) \ 8
        ' Preserve keeps the low bytes. Added bytes start at zero, and shrinking drops whole high
        ' bytes only.
        ReDim Preserve m_Bytes(byteCount - 1)

    End Sub

    ''' <summary>
    ''' Creates a new bit array that is a left shift of the original.
    ''' </summary>
    ''' <param name="source">The bit array to be shifted. It is unaffected in this process.</param>
    ''' <param name="count">The number of spaces to shift the array.</param>
    ''' <returns>A newly shifted array.</returns>
    Public Shared Function ShiftedLeft(ByVal source As BitVector2, ByVal count As Integer) As BitVector2
        Dim result As New BitVector2(source)
        result.ShiftLeftInPlace(count)
        Return result
    End Function

    ''' <summary>
    ''' Creates a new bit array that is a right shift of the original.
    ''' </summary>
    ''' <param name="source">The bit array to be shifted. It is unaffected in this process.</param>
    ''' <param name="count">The number of spaces to shift the array.</param>
    ''' <returns>A newly shifted array.</returns>
    Public Shared Function ShiftedRight(ByVal source As BitVector2, ByVal count As Integer) As BitVector2
        Dim result As New BitVector2(source)
        result.ShiftRightInPlace(count)
        Return result
    End Function

    ''' <summary>
    ''' Shifts the array to the left in place.
    ''' </summary>
    ''' <param name="count">The number of spaces to shift the array.</param>
    Public Sub ShiftLeftInPlace(ByVal count As Integer)
        If count > 0 Then
            Dim byteShift As Integer = count \ 8
            Dim index As Integer
            If byteShift > 0 Then
                For index = m_Bytes.Length - 1 To byteShift Step -1
                    m_Bytes(index) = m_Bytes(index - byteShift)
                Next
                For j As Integer = Math.Min(byteShift, m_Bytes.Length) - 1 To 0 Step -1
                    m_Bytes(j) = 0
                Next
            End If
            count = count Mod 8
            If count > 0 Then
                ' The loop runs from the top byte down, so byte index-1 is read before it has been
                ' shifted itself. Bits move toward higher indexes, and bits leaving the top byte
                ' are dropped.
                For index = m_Bytes.Length - 1 To 0 Step -1
                    m_Bytes(index) = m_Bytes(index) << (count And 7)
                    ' And binds looser than subtraction, so this is (8 - count) And 7. With count
                    ' from 1 to 7 it is the carry width from the lower byte.
                    If index > 0 Then m_Bytes(index) = m_Bytes(index) Or m_Bytes(index - 1) >> (8 - count And 7)
                Next
            End If
        ElseIf count < 0 Then
            ' A negative count shifts the other way.
            ShiftRightInPlace(-count)
        End If
    End Sub

    ''' <summary>
    ''' Shifts the array to the right in place.
    ''' </summary>
    ''' <param name="count">The number of spaces to shift the array.</param>
    Public Sub ShiftRightInPlace(ByVal count As Integer)
        If count > 0 Then
            Dim byteShift As Integer = count \ 8
            Dim index As Integer
            If byteShift > 0 Then
                For index = 0 To m_Bytes.Length - byteShift - 1
                    m_Bytes(index) = m_Bytes(index + byteShift)
                Next
                For j As Integer = Math.Max(m_Bytes.Length - byteShift, 0) To m_Bytes.Length - 1
                    m_Bytes(j) = 0
                Next
            End If
            count = count Mod 8
            If count > 0 Then
                ' The loop runs upward, so byte index+1 is read before it has been shifted. Bits
                ' move toward lower indexes, and the top byte fills with zeros.
                For index = 0 To m_Bytes.Length - 1
                    m_Bytes(index) = m_Bytes(index) >> (count And 7)
                    If index < m_Bytes.Length - 1 Then
                        m_Bytes(index) = m_Bytes(index) Or m_Bytes(index + 1) << (8 - count And 7)
                    End If
                Next
            End If
        ElseIf count < 0 Then
            ShiftLeftInPlace(-count)
        End If
    End Sub

    ''' <summary>
    ''' Inverts all bits in place.
    ''' </summary>
    Public Sub [Not]()
        For index As Integer = 0 To m_Bytes.Length - 1
            m_Bytes(index) = m_Bytes(index) Xor &HFF
        Next
        ' For Length Mod 8 = r the mask is the low r bits, for example &H0F when Length is 12.
        ' When r is 0 the mask is &HFF.
        Dim mask As Byte = 1 << (m_Length Mod 8 And 7)
        If (mask = 1) Then
            mask = &HFF
        Else
            mask = CByte(mask - 1)
        End If
        m_Bytes(m_Bytes.Length - 1) = m_Bytes(m_Bytes.Length - 1) And mask
    End Sub
    ''' <summary>
    ''' Inverts the bit at the specified index.
    ''' </summary>
    Public Sub FlipBit(ByVal index As Integer)
        ' Only indexes at or above Length are rejected here.
        If (index >= m_Length) Then Throw New System.IndexOutOfRangeException
        Dim byteIndex As Integer = index \ 8
        Dim mask As Byte = 1 << (index Mod 8 And 7)
        m_Bytes(byteIndex) = m_Bytes(byteIndex) Xor mask
    End Sub

    ''' <summary>
    ''' Clears all bits in the array to false.
    ''' </summary>
    Public Sub ClearAll()
        For index As Integer = 0 To m_Bytes.Length - 1
            m_Bytes(index) = &H0
        Next
    End Sub
    ''' <summary>
    ''' Clears the desired bit to false.
    ''' </summary>
    Public Sub ClearBit(ByVal index As Integer)
        If (index >= m_Length) Then Throw New System.IndexOutOfRangeException
        Dim byteIndex As Integer = index \ 8
        Dim mask As Byte = 1 << (index Mod 8 And 7)
        m_Bytes(byteIndex) = m_Bytes(byteIndex) And Not mask
    End Sub

    ''' <summary>
    ''' Sets all bits to true.
    ''' </summary>
    Public Sub SetAll()
        For index As Integer = 0 To m_Bytes.Length - 1
            m_Bytes(index) = &HFF
        Next
        ' The last byte is assigned the mask rather than combined with it, so a 12-bit vector ends
        ' with &H0F.
        Dim mask As Byte = 1 << (m_Length Mod 8 And 7)
        If (mask = 1) Then
            mask = &HFF
        Else
            mask = CByte(mask - 1)
        End If
        m_Bytes(m_Bytes.Length - 1) = mask
    End Sub
    ''' <summary>
    ''' Sets the desired bit to true.
    ''' </summary>
    Public Sub SetBit(ByVal index As Integer)
        If (index >= m_Length) Then Throw New System.IndexOutOfRangeException
        Dim byteIndex As Integer = index \ 8
        Dim mask As Byte = 1 << (index Mod 8 And 7)
        m_Bytes(byteIndex) = m_Bytes(byteIndex) Or mask
    End Sub
    ''' <summary>
    ''' Sets the desired bit to a value.
    ''' </summary>
    Public Sub AssignBit(ByVal index As Integer, ByVal value As Integer)
        If (index >= m_Length) Then Throw New System.IndexOutOfRangeException
        Dim byteIndex As Integer = index \ 8
        Dim mask As Byte = 1 << (index Mod 8 And 7)
        Dim current As Byte = m_Bytes(byteIndex)
        current = current And Not mask
        If value <> 0 Then current = current Or mask
        m_Bytes(byteIndex) = current
    End Sub

    ''' <summary>
    ''' Gets the bit value at the desired index.
    ''' </summary>
    ''' <param name="index">Index of the desired bit.</param>
    ''' <returns>1 if the bit at the index specified is set, otherwise 0.</returns>
    Public Function GetBit(ByVal index As Integer) As Integer
        If (index >= m_Length) Then Throw New System.IndexOutOfRangeException
        Dim byteIndex As Integer = index \ 8
        Dim mask As Byte = 1 << (index Mod 8 And 7)
        If (m_Bytes(byteIndex) And mask) <> 0 Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Sets part of the array to a value.
    ''' </summary>
    Public Sub WriteBits(ByVal value As ULong, ByVal endBit As Integer, ByVal startBit As Integer)
        ' The lowest bit of value goes to startBit and each later bit goes one index higher. For
        ' example, value 5 with endBit 2 and startBit 0 sets bits 0 and 2 and clears bit 1.
        For index As Integer = startBit To endBit
            AssignBit(index, value Mod 2)
            value = value >> 1
        Next
    End Sub
    Public Sub WriteBits(ByVal value As Byte, ByVal endBit As Integer, ByVal startBit As Integer)
        WriteBits(CULng(value), endBit, startBit)
    End Sub
    ''' <summary>
    ''' CULng throws OverflowException for a negative Integer.
    ''' </summary>
    Public Sub WriteBits(ByVal value As Integer, ByVal endBit As Integer, ByVal startBit As Integer)
        WriteBits(CULng(value), endBit, startBit)
    End Sub
    Public Sub WriteBits(ByVal value As UInteger, ByVal endBit As Integer, ByVal startBit As Integer)
        WriteBits(CULng(value), endBit, startBit)
    End Sub

    ''' <summary>
    ''' Gets the unsigned long value at a desired range.
    ''' </summary>
    ''' <param name="endBit">The end of the range to get the value.</param>
    ''' <param name="startBit">The start of the range to get the value.</param>
    Public Function ReadBits(ByVal endBit As Integer, ByVal startBit As Integer) As ULong
        Dim bitIndex As Integer
        Dim result As ULong = 0
        ' Bits are read from endBit down, so endBit becomes the most significant bit of the
        ' result. This mirrors WriteBits, so ReadBits(2, 0) returns 5 after the write above.
        For bitIndex = endBit To startBit Step -1
            result = result << 1
            If GetBit(bitIndex) Then
                result = result Or 1
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Gets a byte array from the image of the bits in this array.
    ''' </summary>
    ''' <returns>The newly created byte array.</returns>
    Public Function ToByteArray() As Byte()
        Dim bytes(m_Bytes.Length - 1) As Byte
        m_Bytes.CopyTo(bytes, 0)
        Return bytes
    End Function

    ''' <summary>
    ''' Gets a String representing the binary image of this array.
    ''' </summary>
    ''' <returns>The newly created String.</returns>
    Public Function ToBinaryString() As String
        Dim result As String = ""
        Dim index As Integer
        ' Output is most significant byte first with all eight bits of each byte, so a 12-bit
        ' vector yields 16 characters.
        For index = m_Bytes.Length - 1 To 0 Step -1
            Dim bit As Integer
            For bit = 7 To 0 Step -1
                Dim mask As Byte = 1 << (bit Mod 8 And 7)
                If (CBool(m_Bytes(index) And mask)) Then
                    result &= "1"
                Else
                    result &= "0"
                End If
            Next
        Next
        Return result
    End Function

    Public Function ToHexString() As String
        Dim result As String = ""
        Dim index As Integer
        ' Two digits per byte with the top byte first, so "ABC" read in comes back as "0ABC".
        For index = m_Bytes.Length - 1 To 0 Step -1
            result &= m_Bytes(index).ToString("X2")
        Next
        Return result
    End Function

#End Region

#Region " IClonable/IComparable/IEquatable Implementation "

    Public Shadows Function Clone() As Object Implements System.ICloneable.Clone
        Return New BitVector2(Me)
    End Function

    ''' <summary>
    ''' Bytes are compared from byte 0, the least significant, upward, and the first difference
    ''' decides. If all shared bytes match, the vector with fewer bytes ranks lower. Nothing or a
    ''' different type ranks below this one.
    ''' </summary>
    Public Shadows Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim otherVector As BitVector2 = TryCast(obj, BitVector2)
        If (otherVector Is Nothing) Then Return 1
        Dim minLength As Integer = Math.Min(m_Bytes.Length, otherVector.m_Bytes.Length)
        For index As Integer = 0 To minLength - 1
            If CUInt(m_Bytes(index)) < CUInt(otherVector.m_Bytes(index)) Then
                Return -1
            ElseIf CUInt(m_Bytes(index)) > CUInt(otherVector.m_Bytes(index)) Then
                Return 1
            End If
        Next
        If m_Bytes.Length < otherVector.m_Bytes.Length Then
            Return -1
        ElseIf m_Bytes.Length > otherVector.m_Bytes.Length Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Equal means the same byte count and the same byte values; Length in bits is not compared.
    ''' Nothing gives False.
    ''' </summary>
    Public Shadows Function Equals(ByVal other As BitVector2) As Boolean Implements System.IEquatable(Of BitVector2).Equals
        Return CompareTo(other) = 0
    End Function

#End Region

End Class
