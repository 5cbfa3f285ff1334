' Wraps StringWriter so that its Encoding property reports an encoding chosen at construction
' instead of the base class's fixed UTF-16, while the text still accumulates in a StringBuilder.
Imports System.IO
Imports System.Text

Friend NotInheritable Class EncodingStringWriter
    Inherits StringWriter

    Private _encoding As Encoding

    Public Sub New(ByVal enc As Encoding)
        _encoding = enc
    End Sub

    Public Sub New(ByVal builder As System.Text.StringBuilder, ByVal enc As Encoding)
        MyBase.New(builder)
        _encoding = enc
    End Sub

    Public Overrides ReadOnly Property Encoding() As Encoding
        Get
            Return _encoding
        End Get
    End Property
End Class
