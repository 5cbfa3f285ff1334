''' <summary>
''' Wraps a byte channel number and checks it against an upper limit from embedded data on every
''' set, constructor included, throwing ArgumentOutOfRangeException above it. The conversions treat
''' it as a Byte; the Integer conversion goes through CByte, which rejects values outside 0 to 255
''' first.
''' </summary>
Friend NotInheritable Class ChannelId
    Protected _channel As Byte

    Public Sub New(ByVal id As Byte)
        Me.Channel = id
    End Sub 'New

    Public Property Channel() As Byte
        Get
            Return _channel
        End Get
        Set(ByVal value As Byte)
            If value > EmbeddedData.ReadInt32(8528) Then
                Throw New ArgumentOutOfRangeException(StringResources.ReadString(22254), StringResources.ReadString(22265))
            End If
            _channel = value
        End Set
    End Property 'Channel

    Public Shared Widening Operator CType(ByVal id As ChannelId) As Byte
        Return id.Channel
    End Operator

    Public Shared Narrowing Operator CType(ByVal id As Byte) As ChannelId
        Return New ChannelId(id)
    End Operator

    Public Shared Narrowing Operator CType(ByVal id As Integer) As ChannelId
        Return New ChannelId(CByte(id))
    End Operator
End Class 'ChannelId
