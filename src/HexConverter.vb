''' <summary>
''' Turns a string of digits into an array of Byte or UInt16 by left-padding it and parsing
''' fixed-width slices, and shifts a Byte into an SByte. Every threshold, length, offset, pad
''' character and radix comes from EmbeddedData.ReadInt32, so the behaviour depends on those stored
''' values. Each parse failure surfaces as ArgumentException.
''' </summary>
<HideModuleName()> _
Friend Module HexConverter

    ''' <summary>
    ''' Values below the stored threshold convert directly, and others are shifted by a stored
    ''' offset first. CSByte raises OverflowException if the result falls outside -128 to 127 while
    ''' integer overflow checks are on.
    ''' </summary>
    Public Function ToSignedByte(ByVal value As Byte) As SByte
        If (value < EmbeddedData.ReadInt32(18792)) Then
            Return CSByte(value)
        Else
            Return CSByte(EmbeddedData.ReadInt32(18796) + value)
        End If
    End Function

    Public Function HexStringToBytes(ByVal hexString As String) As Byte()

        If (hexString Is Nothing) Then
            Return Nothing
        End If

        ' A string whose length matches the stored value goes straight to a new zero-filled array
        ' of stored size, with no padding or parsing.
        If (hexString.Length = EmbeddedData.ReadInt32(18800)) Then
            Return New Byte(EmbeddedData.ReadInt32(18804) - 1) {}
        End If

        ' Integer division rounds the element count. The string is then left-padded to a whole
        ' number of slices, and PadLeft leaves it unchanged when it is already at least that long.
        Dim crLength = (hexString.Length + EmbeddedData.ReadInt32(18808)) \ EmbeddedData.ReadInt32(18812)
        hexString = hexString.PadLeft(crLength * EmbeddedData.ReadInt32(18816), ChrW(EmbeddedData.ReadInt32(18820)))
        Dim output = New Byte(crLength - EmbeddedData.ReadInt32(18824) + EmbeddedData.ReadInt32(18828) - 1) {}
        Dim i As Integer

        Try
            ' Element i is parsed from the slice starting at i times the stored width.
            ' Convert.ToByte accepts only radix 2, 8, 10 or 16 and rejects values above 255.
            For i = EmbeddedData.ReadInt32(18832) To output.Length - EmbeddedData.ReadInt32(18836) Step EmbeddedData.ReadInt32(18852)
                output(i) = System.Convert.ToByte(hexString.Substring(i * EmbeddedData.ReadInt32(18840), EmbeddedData.ReadInt32(18844)), EmbeddedData.ReadInt32(18848))
            Next
        Catch ex As Exception
            ' Any failure, from a bad digit to an out-of-range slice, becomes one
            ' ArgumentException with a stored message, and the caught exception is not attached to
            ' it.
            Throw New ArgumentException(StringResources.ReadString(24874))
        End Try

        Return output
    End Function

    ''' <summary>
    ''' Follows the same steps as HexStringToBytes with its own constant slots, parsing each slice
    ''' with Convert.ToUInt16 so that values up to 65535 fit.
    ''' </summary>
    Public Function HexStringToUShorts(ByVal hexString As String) As UInt16()

        If (hexString Is Nothing) Then
            Return Nothing
        End If

        If (hexString.Length = EmbeddedData.ReadInt32(18856)) Then
            Return New UInt16(EmbeddedData.ReadInt32(18860) - 1) {}
        End If

        Dim crLength = (hexString.Length + EmbeddedData.ReadInt32(18864)) \ EmbeddedData.ReadInt32(18868)
        hexString = hexString.PadLeft(crLength * EmbeddedData.ReadInt32(18872), ChrW(EmbeddedData.ReadInt32(18876)))
        Dim output = New UInt16(crLength - EmbeddedData.ReadInt32(18880) + EmbeddedData.ReadInt32(18884) - 1) {}
        Dim i As Integer

        Try
            For i = EmbeddedData.ReadInt32(18888) To output.Length - EmbeddedData.ReadInt32(18892) Step EmbeddedData.ReadInt32(18908)
                output(i) = System.Convert.ToUInt16(hexString.Substring(i * EmbeddedData.ReadInt32(18896), EmbeddedData.ReadInt32(18900)), EmbeddedData.ReadInt32(18904))
            Next
        Catch ex As Exception
            Throw New ArgumentException(StringResources.ReadString(24874))
        End Try

        Return output
    End Function

End Module
