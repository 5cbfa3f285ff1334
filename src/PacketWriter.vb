Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic

''' <summary>
''' Utility class for use in serialization.
''' </summary>
Friend NotInheritable Class PacketWriter
    ''' <summary>
    ''' The internal binary writer.
    ''' </summary>
    Protected _writer As System.IO.BinaryWriter = New System.IO.BinaryWriter(New System.IO.MemoryStream)

    ''' <summary>
    ''' Creates a binary writer for storing primitives.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Gets/sets the position of the underlying stream.
    ''' </summary>
    ''' <value>A long value representing the position of the stream.</value>
    ''' <returns>A long value representing the position of the stream.</returns>
    Public Property Position() As Long
        Get
            Return (_writer.BaseStream.Position)
        End Get
        Set(ByVal value As Long)
            ' Moving Position back makes later writes overwrite bytes already written. Writing
            ' past the current end makes the buffer longer.
            _writer.BaseStream.Position = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the resulting collection of bytes. 
    ''' </summary>
    ''' <returns>The bytes as a byte array.</returns>
    Public Function ToArray() As Byte()
        ' This returns the whole buffer from its start, however Position was moved, so bytes past
        ' a rewound Position still appear.
        Return DirectCast(_writer.BaseStream, System.IO.MemoryStream).ToArray()
    End Function

    ''' <summary>
    ''' Serializes a value.
    ''' </summary>
    ''' <param name="value">The value to serialize.</param>
    Public Sub Write(ByVal value As SByte)
        ' A single byte has no byte order, so it is written as is.
        _writer.Write(value)
    End Sub

    ''' <summary>
    ''' Serializes a value.
    ''' </summary>
    ''' <param name="value">The value to serialize.</param>
    Public Sub Write(ByVal value As Byte)
        _writer.Write(value)
    End Sub

    ''' <summary>
    ''' Serializes a value.
    ''' </summary>
    ''' <param name="value">The value to serialize.</param>
    Public Sub Write(ByVal value As Int16)
        Dim bytes As Byte() = BitConverter.GetBytes(value)

        ' BitConverter uses the host's byte order. On a little-endian host, reversing puts the
        ' most significant byte first, so 0x1234 is written as 12 34.
        Array.Reverse(bytes)

        _writer.Write(bytes)
    End Sub

    ''' <summary>
    ''' Serializes a value.
    ''' </summary>
    ''' <param name="value">The value to serialize.</param>
    Public Sub Write(ByVal value As UInt16)
        Dim bytes As Byte() = BitConverter.GetBytes(value)

        Array.Reverse(bytes)

        _writer.Write(bytes)
    End Sub

    ''' <summary>
    ''' Serializes a value.
    ''' </summary>
    ''' <param name="value">The value to serialize.</param>
    Public Sub Write(ByVal value As Int32)
        Dim bytes As Byte() = BitConverter.GetBytes(value)

        Array.Reverse(bytes)

        _writer.Write(bytes)
    End Sub

    ''' <summary>
    ''' Serializes a value.
    ''' </summary>
    ''' <param name="value">The value to serialize.</param>
    Public Sub Write(ByVal value As UInt32)
        Dim bytes As Byte() = BitConverter.GetBytes(value)

        Array.Reverse(bytes)

        _writer.Write(bytes)
    End Sub

    ''' <summary>
    ''' Serializes a value.
    ''' </summary>
    ''' <param name="value">The value to serialize.</param>
    Public Sub Write(ByVal value As Int64)
        Dim bytes As Byte() = BitConverter.GetBytes(value)

        Array.Reverse(bytes)

        _writer.Write(bytes)
    End Sub

    ''' <summary>
    ''' Serializes a value.
    ''' </summary>
    ''' <param name="value">The value to serialize.</param>
    Public Sub Write(ByVal value As UInt64)
        Dim bytes As Byte() = BitConverter.GetBytes(value)

        Array.Reverse(bytes)

        _writer.Write(bytes)
    End Sub

    ''' <summary>
    ''' Serializes a collection of bytes.
    ''' </summary>
    ''' <param name="values">The collection to serialize.</param>
    Public Sub Write(ByVal values As Byte())
        ' A null array writes nothing at all, not even a length, unlike the List overloads.
        If values Is Nothing Then
            Return
        End If

        _writer.Write(values)
    End Sub

    ''' <summary>
    ''' Serializes a collection of values.
    ''' </summary>
    ''' <param name="values">The collection to serialize.</param>
    Public Sub Write(ByVal values As Int16())
        If values Is Nothing Then
            Return
        End If

        ' Each value is written big-endian with no count in front, so the reader must know how
        ' many values follow.
        For Each item As Int16 In values
            Write(item)
        Next
    End Sub

    ''' <summary>
    ''' Serializes a collection of values.
    ''' </summary>
    ''' <param name="values">The collection to serialize.</param>
    Public Sub Write(ByVal values As UInt16())
        If values Is Nothing Then
            Return
        End If

        For Each item As UInt16 In values
            Write(item)
        Next
    End Sub

    ''' <summary>
    ''' Serializes a collection of values.
    ''' </summary>
    ''' <param name="values">The collection to serialize.</param>
    Public Sub Write(ByVal values As Int32())
        If values Is Nothing Then
            Return
        End If

        For Each item As Int32 In values
            Write(item)
        Next
    End Sub

    ''' <summary>
    ''' Serializes a collection of values.
    ''' </summary>
    ''' <param name="values">The collection to serialize.</param>
    Public Sub Write(ByVal values As UInt32())
        If values Is Nothing Then
            Return
        End If

        For Each item As UInt32 In values
            Write(item)
        Next
    End Sub

    ''' <summary>
    ''' Serializes a collection of values.
    ''' </summary>
    ''' <param name="values">The collection to serialize.</param>
    Public Sub Write(ByVal values As Int64())
        If values Is Nothing Then
            Return
        End If

        For Each item As Int64 In values
            Write(item)
        Next
    End Sub

    ''' <summary>
    ''' Serializes a collection of values.
    ''' </summary>
    ''' <param name="values">The collection to serialize.</param>
    Public Sub Write(ByVal values As UInt64())
        If values Is Nothing Then
            Return
        End If

        For Each item As UInt64 In values
            Write(item)
        Next
    End Sub

    ''' <summary>
    ''' Serializes a collection of values.
    ''' </summary>
    ''' <param name="list">The collection to serialize.</param>
    Public Sub Write(ByVal list As List(Of Byte))
        If (list Is Nothing) Then
            list = New List(Of Byte)
        End If

        ' The prefix is a big-endian UInt16 element count. CUShort throws OverflowException above
        ' 65535 items. A null list is written as the two bytes 00 00.
        Me.Write(CUShort(list.Count))

        Me.Write(list.ToArray())
    End Sub

    ''' <summary>
    ''' Serializes a collection of values.
    ''' </summary>
    ''' <param name="list">The collection to serialize.</param>
    Public Sub Write(ByVal list As List(Of UInt16))
        If (list Is Nothing) Then
            list = New List(Of UInt16)
        End If

        ' The prefix counts elements, not bytes: three UInt16 values give 00 03 followed by six
        ' bytes.
        Me.Write(CUShort(list.Count))

        Me.Write(list.ToArray())
    End Sub

    ''' <summary>
    ''' Serializes a collection of values.
    ''' </summary>
    ''' <param name="list">The collection to serialize.</param>
    Public Sub Write(ByVal list As List(Of UInt32))
        If (list Is Nothing) Then
            list = New List(Of UInt32)
        End If

        Me.Write(CUShort(list.Count))

        Me.Write(list.ToArray())
    End Sub

    ''' <summary>
    ''' Serializes a collection of values.
    ''' </summary>
    ''' <param name="list">The collection to serialize.</param>
    Public Sub Write(ByVal list As List(Of UInt64))
        If (list Is Nothing) Then
            list = New List(Of UInt64)
        End If
        Me.Write(CUShort(list.Count))

        Me.Write(list.ToArray())
    End Sub

    ''' <summary>
    ''' Serializes a value.
    ''' </summary>
    ''' <param name="value">The value to serialize.</param>
    Public Sub Write(ByVal value As String)
        If value Is Nothing Then
            value = ""
        End If

        ' The prefix is the number of UTF-8 bytes that follow: "é" gives a prefix of 2 followed
        ' by two bytes. A null string is written as 00 00.
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(value)
        Me.Write(CUShort(bytes.Length))

        Me.Write(bytes)
    End Sub

    ''' <summary>
    ''' Serializes a value.
    ''' </summary>
    ''' <param name="segment">The object to serialize.</param>
    Public Sub Write(ByVal segment As Segment)
        ' A null segment is written as the default Segment: 5 bits in one zero byte, so the bytes
        ' are 00 05 00.
        If (segment Is Nothing) Then
            segment = New Segment
        End If

        ' The bit count is written as a big-endian UInt16, and the data follows with no byte
        ' length. The reader works out the byte length from the bit count, which Assign keeps
        ' equal to the data length.
        Me.Write(segment.Index)
        Me.Write(segment.Data)
    End Sub

    ''' <summary>
    ''' Serializes a serializable object.
    ''' </summary>
    ''' <param name="element">The serializable object to serialize.</param>
    Public Sub Write(ByVal element As ProtocolElement)
        ' A null element writes nothing.
        If (element Is Nothing) Then
            Return
        End If
        element.WriteTo(Me)
    End Sub

    ''' <summary>
    ''' Serializes a collection of serializable objects.
    ''' </summary>
    ''' <param name="elements">The collection of serializable objects to serialize.</param>
    Public Sub Write(Of TElement As ProtocolElement)( _
        ByVal elements As List(Of TElement))

        If (elements Is Nothing) Then
            Return
        End If

        ' Elements are written back to back with no count in front, unlike List(Of Byte).
        For Each element As ProtocolElement In elements
            element.WriteTo(Me)
        Next
    End Sub

End Class
