' Represents a message whose body holds no fields. Only the id given to the constructor, the name
' and the type and size values read from EmbeddedData set it apart. Parsing passes the reader to
' the base class's ReadFrom, and the three body overrides read and write nothing.
Imports System.Xml

Friend NotInheritable Class CloseConnectionMessage
    Inherits ProtocolMessage

    Protected Friend Const MessageName As String = "CLOSE_CONNECTION"
    Protected Friend Const TypeCode As UInt16 = 14

#Region "Parameters"
    '  Constructors
    Public Sub New(ByVal messageId As UInt32)
        MyBase.New(messageId)
    End Sub


    '  Parse constructor
    Protected Friend Sub New(ByVal reader As BigEndianReader)
        MyBase.New()

        ReadFrom(reader)
    End Sub

#End Region

    '  Public properties
    Public Overrides ReadOnly Property Name() As String
        Get
            Return MessageName
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolCode() As UInt16
        Get
            Return CUShort(EmbeddedData.ReadInt32(5652))
        End Get
    End Property

    ''' <summary>
    ''' The size comes from a stored value because there are no fields to measure.
    ''' </summary>
    Public Overrides ReadOnly Property PayloadSize() As UInt32
        Get
            Return CUInt(EmbeddedData.ReadInt32(5656))
        End Get
    End Property

    '  Implementation
    Protected Overrides Sub ReadBody(ByVal reader As BigEndianReader, ByVal bodyLength As UInt32)

    End Sub

    Protected Overrides Sub WriteBody(ByVal writer As PacketWriter)

    End Sub

    Protected Overrides Sub WriteXmlBody(ByVal xmlOut As XmlWriter)

    End Sub

End Class
