Option Explicit On
Option Strict On

''' <summary>
''' Writes into a MemoryStream. Multi-byte integers are byte-reversed when LittleEndian is False.
''' Bytes, Boolean, SByte and Char pass through unchanged.
''' </summary>
Friend NotInheritable Class EndianWriter
     Inherits System.IO.BinaryWriter

#Region " Public "
    Public Sub New()
        MyBase.New(New System.IO.MemoryStream())
        _littleEndian = EmbeddedData.ReadInt32(18776) <> 0
    End Sub

    Public Sub New(ByVal isLittleEndian As Boolean)
        MyBase.New(New System.IO.MemoryStream())
        _littleEndian = EmbeddedData.ReadInt32(18780) <> 0
        _littleEndian = isLittleEndian
    End Sub


    ''' <summary>
    ''' The stream wraps the caller's array and cannot grow. Writes land directly in that array, and
    ''' writing past its end throws NotSupportedException.
    ''' </summary>
    Public Sub New(ByVal bytes() As Byte)
        MyBase.New(New System.IO.MemoryStream(bytes))
        _littleEndian = EmbeddedData.ReadInt32(18784) <> 0
    End Sub


    Public Sub New(ByVal bytes() As Byte, _
                   ByVal isLittleEndian As Boolean)
        MyBase.New(New System.IO.MemoryStream(bytes))
        _littleEndian = EmbeddedData.ReadInt32(18788) <> 0
        _littleEndian = isLittleEndian
    End Sub
#End Region

#Region " Private "
    Private Sub ApplyEndianness(ByVal buffer() As Byte)
        If Not _littleEndian Then
            Array.Reverse(buffer)
        End If
    End Sub


#End Region

#Region " Protected "
    Protected _littleEndian As Boolean
#End Region

#Region " Instance Properties "
    Public Property LittleEndian() As Boolean
        Get
            Return _littleEndian
        End Get
        Set(ByVal value As Boolean)
            _littleEndian = value
        End Set
    End Property


    ''' <summary>
    ''' ToArray copies the whole stream contents regardless of Position. Over a caller's array that
    ''' is the full array, including bytes not yet written.
    ''' </summary>
    Public ReadOnly Property Data() As Byte()
        Get
            Return (CType(BaseStream, System.IO.MemoryStream)).ToArray()
        End Get
    End Property

#End Region

#Region " Overrides "
    Public Overrides Sub Write(ByVal value As Boolean)
        MyBase.Write(value)
    End Sub


    Public Overrides Sub Write(ByVal value As Byte)
        MyBase.Write(value)
    End Sub

    Public Overrides Sub Write(ByVal buffer() As Byte)
        MyBase.Write(buffer)
    End Sub

    Public Overrides Sub Write(ByVal buffer() As Byte, ByVal index As Integer, ByVal count As Integer)
        MyBase.Write(buffer, index, count)
    End Sub

    ''' <summary>
    ''' Chars go through the writer's encoding, which is UTF-8 for these constructors, so one Char
    ''' may produce several bytes.
    ''' </summary>
    Public Overrides Sub Write(ByVal ch As Char)
        MyBase.Write(ch)
    End Sub

    Public Overrides Sub Write(ByVal chars() As Char)
        MyBase.Write(chars)
    End Sub

    Public Overrides Sub Write(ByVal chars() As Char, ByVal index As Integer, ByVal count As Integer)
        MyBase.Write(chars, index, count)
    End Sub

    ''' <summary>
    ''' Example: 258 with LittleEndian False on a little-endian host writes 00 00 01 02. With True
    ''' it writes 02 01 00 00.
    ''' </summary>
    Public Overrides Sub Write(ByVal value As Integer)
        Dim buffer() As Byte = BitConverter.GetBytes(value)
        ApplyEndianness(buffer)
        MyBase.Write(buffer)
    End Sub

    Public Overrides Sub Write(ByVal value As Long)
        Dim buffer() As Byte = BitConverter.GetBytes(value)
        ApplyEndianness(buffer)
        MyBase.Write(buffer)
    End Sub

    Public Overrides Sub Write(ByVal value As SByte)
        MyBase.Write(value)
    End Sub

    Public Overrides Sub Write(ByVal value As Short)
        Dim buffer() As Byte = BitConverter.GetBytes(value)
        ApplyEndianness(buffer)
        MyBase.Write(buffer)
    End Sub

    ''' <summary>
    ''' Unlike the base Write(String), this writes no length prefix, so the reader must be given the
    ''' byte count separately, as ReadPrefixedString expects. The count is in bytes: "é" takes two
    ''' bytes in UTF-8. A value of Nothing throws in GetBytes.
    ''' </summary>
    Public Sub WriteString(ByVal value As String, _
                                                Optional ByVal encoding As System.Text.Encoding = Nothing)

        If encoding Is Nothing Then
            encoding = System.Text.Encoding.UTF8
        End If

        Write(encoding.GetBytes(value))

    End Sub

    Public Overrides Sub Write(ByVal value As UInteger)
        Dim buffer() As Byte = BitConverter.GetBytes(value)
        ApplyEndianness(buffer)
        MyBase.Write(buffer)
    End Sub

    Public Overrides Sub Write(ByVal value As ULong)
        Dim buffer() As Byte = BitConverter.GetBytes(value)
        ApplyEndianness(buffer)
        MyBase.Write(buffer)
    End Sub

    Public Overrides Sub Write(ByVal value As UShort)
        Dim buffer() As Byte = BitConverter.GetBytes(value)
        ApplyEndianness(buffer)
        MyBase.Write(buffer)
    End Sub


#End Region

#Region " Array Write Functions "
    ''' <summary>
    ''' An empty array writes nothing. Nothing throws when it is enumerated.
    ''' </summary>
    Public Sub WriteInt16Array(ByVal values() As Short)
        For Each item As Short In values
            Write(item)
        Next
    End Sub

    Public Sub WriteInt32Array(ByVal values() As Integer)
        For Each item As Integer In values
            Write(item)
        Next
    End Sub

    Public Sub WriteInt64Array(ByVal values() As Long)
        For Each item As Long In values
            Write(item)
        Next
    End Sub

    Public Sub WriteUInt16Array(ByVal values() As UShort)
        For Each item As UShort In values
            Write(item)
        Next
    End Sub

    Public Sub WriteUInt32Array(ByVal values() As UInteger)
        For Each item As UInteger In values
            Write(item)
        Next
    End Sub

    Public Sub WriteUInt64Array(ByVal values() As ULong)
        For Each item As ULong In values
            Write(item)
        Next
    End Sub
#End Region

#Region " List<T> Write Functions "
    Public Sub WriteByteList(ByVal values As List(Of Byte))
        Write(values.ToArray)
    End Sub

    ''' <summary>
    ''' ToArray copies the list, so later changes to the list do not affect what was written.
    ''' </summary>
    Public Sub WriteUInt16List(ByVal values As List(Of UShort))
        WriteUInt16Array(values.ToArray)
    End Sub

    Public Sub WriteUInt32List(ByVal values As List(Of UInteger))
        WriteUInt32Array(values.ToArray)
    End Sub

    Public Sub WriteUInt64List(ByVal values As List(Of ULong))
        WriteUInt64Array(values.ToArray)
    End Sub
#End Region

End Class
