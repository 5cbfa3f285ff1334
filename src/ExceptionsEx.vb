''' <summary>
''' Builds a family of resolver exceptions whose messages are assembled from string resources each
''' time they are read. ResolverException keeps the detail text and sets HResult from embedded data.
''' DetailedResolverException adds a reference, an offending value and an operation name, and
''' composes Message from the overridable FullDescription and Operation. OffsetResolverException
''' fixes the operation and can append two extra values, while NamedResolverException formats
''' Message around a name.
''' </summary>
Friend Class ResolverException
    Inherits System.Exception

    Protected _detail As String

    Public Sub New(ByVal detail As String)
        ' The base message is a resource string, not the detail; subclasses override Message to
        ' show the detail.
        MyBase.New(StringResources.ReadString(24429))
        Me.HResult = EmbeddedData.ReadInt32(9772)
        _detail = detail
    End Sub

    Public ReadOnly Property Detail() As String
        Get
            Return _detail
        End Get
    End Property
End Class


Friend Class DetailedResolverException : Inherits ResolverException

    Protected _reference As String
    Protected _value As Object
    Protected _operation As String

    Public Sub New(ByVal detail As String, ByVal reference As String)
        Me.New(detail, reference, Nothing, Nothing)
    End Sub 'New
    Public Sub New(ByVal detail As String, ByVal reference As String, ByVal value As Object)
        Me.New(detail, reference, value, Nothing)
    End Sub 'New
    ''' <summary>
    ''' The shorter constructors chain here and pass Nothing for what they omit; a Nothing operation
    ''' later falls back to a resource text.
    ''' </summary>
    Public Sub New(ByVal detail As String, ByVal reference As String, ByVal value As Object, ByVal operation As String)

        MyBase.New(detail)

        Me._reference = reference
        Me._value = value
        Me._operation = operation
    End Sub

    Public Overrides ReadOnly Property Message() As String
        Get
            ' Both parts come from overridable properties, so a subclass can change either half
            ' without overriding Message.
            Dim text As String = String.Format(StringResources.ReadString(24456), Me.FullDescription, Me.Operation)
            Return text
        End Get
    End Property

    Public ReadOnly Property Reference() As String
        Get
            Return _reference
        End Get
    End Property


    Public ReadOnly Property Value() As Object
        Get
            Return _value
        End Get
    End Property


    Protected Overridable ReadOnly Property FullDescription() As String
        Get
            Dim description As String = ""
            If (Not String.IsNullOrEmpty(Me._detail)) Then
                description = Me._detail
            End If
            ' A null or empty detail adds nothing, but a reference part is always added: either a
            ' separator plus the reference or a fallback text.
            If (Not String.IsNullOrEmpty(Me._reference)) Then
                description = description & StringResources.ReadString(1587) & Me._reference
            Else
                description &= StringResources.ReadString(24471)
            End If
            If (Me._value IsNot Nothing) Then
                Dim argument As String
                ' ToString on a Byte() gives only its type name, so each byte is formatted with a
                ' resource pattern, joined, and wrapped in a resource prefix and suffix.
                If TypeOf Me._value Is Byte() Then
                    argument = StringResources.ReadString(24496) & ArrayOps.JoinFormatString(Of Byte)(StringResources.ReadString(312), CType(Me._value, Byte()), StringResources.ReadString(24499)) & StringResources.ReadString(24502)
                Else
                    argument = Me._value.ToString()
                End If
                description &= String.Format(StringResources.ReadString(24505), argument)
            End If
            Return description
        End Get
    End Property

    Protected Overridable ReadOnly Property Operation() As String
        Get
            If (Me._operation IsNot Nothing) Then
                Return Me._operation
            End If
            Return StringResources.ReadString(24518)
        End Get
    End Property


End Class

Friend NotInheritable Class OffsetResolverException : Inherits DetailedResolverException

    Protected _firstValue As Object
    Protected _secondValue As Object

    Public Sub New(ByVal detail As String, ByVal reference As String, ByVal value As Object, ByVal firstValue As Object, ByVal secondValue As Object)
        ' The operation is fixed to a resource text, and callers cannot supply their own.
        MyBase.New(detail, reference, value, StringResources.ReadString(24564))
        _firstValue = firstValue
        _secondValue = secondValue
    End Sub

    Protected Overrides ReadOnly Property Operation() As String
        Get
            Dim text As String = MyBase.Operation
            ' Both values must be non-null; if only one is supplied, the base operation text is
            ' returned unchanged.
            If _firstValue IsNot Nothing AndAlso _secondValue IsNot Nothing Then
                text &= String.Format(StringResources.ReadString(24539), _firstValue, _secondValue)
            End If
            Return text
        End Get
    End Property
End Class

Friend NotInheritable Class NamedResolverException : Inherits ResolverException

    Protected _name As String

    Public Sub New(ByVal detail As String, ByVal name As String)
        MyBase.New(detail)
        Me._name = name
    End Sub 'New

    Public ReadOnly Property Name() As String
        Get
            Return Me._name
        End Get
    End Property


    Public Overrides ReadOnly Property Message() As String
        Get
            Dim str As String
            ' Only Nothing is checked, unlike the IsNullOrEmpty test in FullDescription. An empty
            ' detail still gets the separator prefix, while Nothing gives an empty string.
            If (Me._detail IsNot Nothing) Then
                str = StringResources.ReadString(1587) & Me._detail
            Else
                str = ""
            End If
            Return String.Format(StringResources.ReadString(24595), Me.Name, str)
        End Get
    End Property

End Class
