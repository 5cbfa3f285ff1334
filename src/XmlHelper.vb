' Serializes objects to XML and back through XmlSerializer, either on a TextWriter or TextReader
' or on strings. String serialization goes through the nested StringBuilderWriter, so the XML
' declaration names UTF-8. String deserialization wraps the text in a StringReader and calls the
' reader overloads. GetTypeName trims a type's full name by splitting it on a stored separator.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Text

Friend Module XmlHelper

    ''' <summary>
    ''' Splits Type.ToString() on one separator character read from EmbeddedData and returns the
    ''' piece counted back from the end by a stored amount. If obj is Nothing, GetType throws
    ''' NullReferenceException.
    ''' </summary>
    Public Function GetTypeName(ByVal obj As Object) As String
        Dim fullName = obj.GetType().ToString()
        Dim separators(EmbeddedData.ReadInt32(18912) - 1) As Char
        separators(EmbeddedData.ReadInt32(18916)) = ChrW(EmbeddedData.ReadInt32(18920))
        Dim retval = fullName.Split(separators)
        Return retval(retval.Length - EmbeddedData.ReadInt32(18924))
    End Function

    ''' <summary>
    ''' Works the same as the object overload but takes the Type directly, so no instance is needed.
    ''' </summary>
    Public Function GetTypeName(ByVal type As Type) As String
        Dim fullName = type.ToString()
        Dim separators(EmbeddedData.ReadInt32(18928) - 1) As Char
        separators(EmbeddedData.ReadInt32(18932)) = ChrW(EmbeddedData.ReadInt32(18936))
        Dim retval = fullName.Split(separators)
        Return retval(retval.Length - EmbeddedData.ReadInt32(18940))
    End Function

    Public Sub Serialize(Of T)(ByVal writer As TextWriter, ByVal obj As T)
        ' The runtime type of obj drives the serializer instead of T, so a derived instance is
        ' written with its own members and root name.
        Dim x As New XmlSerializer(obj.GetType())
        Dim ns As New XmlSerializerNamespaces()
        ' Mapping an empty prefix to an empty namespace stops XmlSerializer from emitting the
        ' default xsi and xsd declarations on the root.
        ns.Add("", "")
        x.Serialize(writer, obj, ns)
    End Sub

    Public Function SerializeToString(Of T)(ByVal obj As T) As String
        ' The writer reports UTF-8, and the serializer copies that into the XML declaration even
        ' though the returned string is UTF-16 in memory.
        Dim writer = New StringBuilderWriter()
        XmlHelper.Serialize(writer, obj)
        Return writer.ToString()
    End Function

    Public Function Deserialize(ByVal reader As TextReader, ByVal targetType As Type) As Object
        Dim x As New XmlSerializer(targetType)
        Return x.Deserialize(reader)
    End Function

    Public Function Deserialize(ByVal xml As String, ByVal targetType As Type) As Object
        Return XmlHelper.Deserialize(New StringReader(xml), targetType)
    End Function

    ''' <summary>
    ''' The serializer is built for T itself, so the result casts to T. Malformed XML surfaces as
    ''' InvalidOperationException from Deserialize.
    ''' </summary>
    Public Function Deserialize(Of T As New)(ByVal reader As TextReader) As T
        Dim x As New XmlSerializer(GetType(T))
        Return DirectCast(x.Deserialize(reader), T)
    End Function

    Public Function Deserialize(Of T As New)(ByVal xml As String) As T
        Return XmlHelper.Deserialize(Of T)(New StringReader(xml))
    End Function

    ''' <summary>
    ''' Works like EncodingStringWriter but defaults to UTF-8 and keeps its own reference to the
    ''' builder, so callers can read Builder or Text. Every constructor funnels into the
    ''' two-argument one.
    ''' </summary>
    Friend NotInheritable Class StringBuilderWriter
        Inherits StringWriter

        Protected _builder As StringBuilder
        Protected _encoding As Encoding

        Public Sub New()
            MyClass.New(New StringBuilder(), System.Text.Encoding.UTF8)
        End Sub

        Public Sub New(ByVal sb As StringBuilder)
            MyClass.New(sb, System.Text.Encoding.UTF8)
        End Sub

        Public Sub New(ByVal enc As Encoding)
            MyClass.New(New StringBuilder(), enc)
        End Sub

        Public Sub New(ByVal sb As StringBuilder, ByVal enc As Encoding)
            MyBase.New(sb)
            _builder = sb
            _encoding = enc
        End Sub

        Public ReadOnly Property Builder() As StringBuilder
            Get
                Return _builder
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return _builder.ToString()
            End Get
        End Property

        Public Overrides ReadOnly Property Encoding() As Encoding
            Get
                Return _encoding
            End Get
        End Property
    End Class


End Module
