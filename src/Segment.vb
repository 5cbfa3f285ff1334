Option Strict On
Option Explicit On
Option Infer Off

Imports System

''' <summary>
''' Utility class for use in serialization.
''' </summary>
Friend NotInheritable Class Segment
    Protected _index As UInt16
    Protected _data As Byte()

    ''' <summary>
    ''' Creates an instance of a Bitarray object.
    ''' </summary>
    Public Sub New()
        ' The default is a 5-bit value held in one zero byte.
        Me.New(CUShort(5), New Byte(0) {})
    End Sub

    ''' <summary>
    ''' Creates an instance of a Bitarray object.
    ''' </summary>
    ''' <param name="bitCount">The length, in bits, of the array</param>
    ''' <param name="bytes">The value of the array</param>
    Public Sub New(ByVal bitCount As UInt16, ByVal bytes As Byte())
        Me.Assign(bitCount, bytes)
    End Sub

    ''' <summary>
    ''' Gets the number of bits contained within this instance.
    ''' </summary>
    ''' <value>An integer representing the number of bits stored in the array</value>
    ''' <returns>An integer representing the number of bits stored in the array</returns>
    Public ReadOnly Property Index() As UInt16
        Get
            Return _index
        End Get
    End Property

    ''' <summary>
    ''' Gets a copy of the current bits.
    ''' </summary>
    ''' <value>A byte array representing the current values of the bit array.</value>
    ''' <returns>A byte array representing the current values of the bit array.</returns>
    Public ReadOnly Property Data() As Byte()
        Get
            ' This returns the stored array itself, so changes made through it alter this segment.
            Return _data
        End Get
    End Property

    ''' <summary>
    ''' The length, in bytes, of the bit array.
    ''' </summary>
    ''' <value>An integer representing the length, in bytes, of the bit array.</value>
    ''' <returns>An integer representing the length, in bytes, of the bit array.</returns>
    Public ReadOnly Property ChunkCount() As UInt16
        Get
            Return GetChunkCount(_index)
        End Get
    End Property

    ''' <summary>
    ''' Initialized the internal value.  Also clones the value.
    ''' </summary>
    ''' <param name="bitCount">The length, in bits, of the value.</param>
    ''' <param name="bytes">The bit value to store.</param>
    Public Sub Assign( _
        ByVal bitCount As UInt16, ByVal bytes As Byte())
        _index = bitCount
        ' This sizes the data to exactly ceil(bitCount / 8) bytes. Extra bytes are cut off and
        ' missing ones are zero-filled: 12 bits from a 3-byte input keep 2 bytes. A null input
        ' gives a zero-filled array, and 0 bits gives an empty array.
        ReDim Preserve bytes(GetChunkCount(_index) - 1)
        _data = bytes
    End Sub

    ''' <summary>
    ''' Computes the length, in bytes, of the bit array.
    ''' </summary>
    ''' <param name="bitCount">The length, in bits, of the bit array.</param>
    ''' <returns>The length, in bytes, of the bit array.</returns>
    Public Shared Function GetChunkCount(ByVal bitCount As UInt16) As UInt16
        ' The sum is computed as Integer, so 65535 bits does not overflow and gives 8192. Other
        ' examples: 0 gives 0, 1 gives 1, 8 gives 1, 9 gives 2.
        Return CUShort((bitCount + 7) \ 8)
    End Function

End Class
