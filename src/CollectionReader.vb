Imports System.Reflection

''' <summary>
''' Reads LLRP parameters (TV and TLV) one after another and builds each by its class. The
''' classes are found by the type numbers they declare as constants; a custom parameter goes to
''' the registered vendor parsers, and one that nothing knows is kept as an UnknownTlv.
''' </summary>
Friend NotInheritable Class CollectionReader

    Friend Delegate Function VendorParser(ByVal reader As BigEndianReader) As VendorParameter

    Private Shared ReadOnly _vendorParsers As New List(Of VendorParser)
    Private Shared ReadOnly _constructors As Dictionary(Of UShort, ConstructorInfo) = FindConstructors()

    Private Sub New()
    End Sub

    Friend Shared Sub RegisterVendorParser(ByVal parser As VendorParser)
        SyncLock _vendorParsers
            If Not _vendorParsers.Contains(parser) Then
                _vendorParsers.Add(parser)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads parameters until length bytes have been used.
    ''' </summary>
    Friend Shared Function ReadElements(ByVal reader As BigEndianReader, ByVal length As Long) As List(Of ProtocolElement)
        Dim result As New List(Of ProtocolElement)
        Dim endPosition As Long = reader.Position + length
        While reader.Position < endPosition
            result.Add(ReadElement(reader))
        End While
        Return result
    End Function

    ''' <summary>
    ''' Reads one whole parameter, header included.
    ''' </summary>
    Friend Shared Function ReadElement(ByVal reader As BigEndianReader) As ProtocolElement
        Dim typeNumber As UShort = ProtocolElement.ReadId(reader)
        If typeNumber = VendorParameter.TypeNumber Then
            Dim parsers As VendorParser()
            SyncLock _vendorParsers
                parsers = _vendorParsers.ToArray()
            End SyncLock
            Dim start As Long = reader.Position
            For Each parser As VendorParser In parsers
                Dim custom As VendorParameter = parser(reader)
                If custom IsNot Nothing Then
                    Return custom
                End If
                reader.Position = start
            Next
        Else
            Dim constructor As ConstructorInfo = Nothing
            If _constructors.TryGetValue(typeNumber, constructor) Then
                Try
                    Return CType(constructor.Invoke(New Object() {reader}), ProtocolElement)
                Catch ex As TargetInvocationException
                    Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                End Try
            End If
        End If
        Return New UnknownTlv(reader)
    End Function

    ''' <summary>
    ''' Every standard parameter class declares its type number as its one constant named
    ''' Type..., NumericType..., MessageType... or FieldId, and is built from a reader.
    ''' </summary>
    Private Shared Function FindConstructors() As Dictionary(Of UShort, ConstructorInfo)
        Dim result As New Dictionary(Of UShort, ConstructorInfo)
        Dim flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.DeclaredOnly
        For Each type As Type In GetType(CollectionReader).Assembly.GetTypes()
            If type.IsAbstract OrElse Not GetType(ProtocolElement).IsAssignableFrom(type) OrElse GetType(VendorParameter).IsAssignableFrom(type) Then
                Continue For
            End If
            Dim constructor As ConstructorInfo = type.GetConstructor(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Type() {GetType(BigEndianReader)}, Nothing)
            If constructor Is Nothing Then
                Continue For
            End If
            For Each field As FieldInfo In type.GetFields(flags)
                If field.IsLiteral AndAlso field.FieldType IsNot GetType(String) AndAlso _
                    Text.RegularExpressions.Regex.IsMatch(field.Name, "^(Type|NumericType|MessageType|FieldId)") Then
                    result(CUShort(field.GetRawConstantValue())) = constructor
                    Exit For
                End If
            Next
        Next
        Return result
    End Function

End Class
