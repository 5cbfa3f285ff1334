' Represents a 96-bit GID EPC tag made of an 8-bit header followed by a general manager number, an
' object class and a serial number. The three public properties read and write their fields
' through the base class's GetField and SetField. Each call passes a field name, two stored
' integers and that field's inclusive Min/Max bounds. Parse turns a tag URI into an instance
' through the public constructor, and GetTagPattern turns the fields back into the dotted body.
' CompareTo and Equals both route through the shared Compare.
Imports System.Text.RegularExpressions


<CLSCompliant(False)> Friend NotInheritable Class Gid96Tag
    Inherits EpcTag
    Implements IComparable(Of Gid96Tag)
    Implements IEquatable(Of Gid96Tag)

    ' constants
    Public Const GidHeader As Byte = &H35                   ' 53 = GID
    ''' <summary>
    ''' 8 header bits plus 28 + 24 + 36 field bits make up the 96.
    ''' </summary>
    Public Const BitLength As Integer = 12 * 8              ' 96 = length in bits

    Public Const SchemeName4 As String = "GID-96"
    Public Const LowerSchemeName As String = "gid-96"
    Public Const ShortSchemeName As String = "gid" ' use if you want to use checkTagSchemaString but want to accept all GID*
    ''' <summary>
    ''' The patterns bound only the digit count and forbid leading zeros, so nine digits can still
    ''' exceed 268435455; the numeric limits are the Min/Max constants below.
    ''' </summary>
    Protected Const ManagerNumberPattern As String = "(0|[1-9][0-9]{0,8})"         ' generalManagerNumber: <= 268435455
    Protected Const ObjectClassPattern As String = "(0|[1-9][0-9]{0,7})"           ' objectClass: <= 16777215
    Protected Const SerialNumberPattern As String = "(0|[1-9][0-9]{0,10})"         ' serialNumber: <= 68719476735
    Public Const TagValuePattern As String = ManagerNumberPattern & _
            "\." & ObjectClassPattern & "\." & SerialNumberPattern
    Public Const UriPattern As String = "^urn:epc:tag:gid-96:" & TagValuePattern & "$"
    Public Const MinManagerNumber As ULong = 0                                 ' <= 268435455
    ''' <summary>
    ''' Each maximum is the all-ones value of its field width: &amp;HFFFFFFF is 2^28 - 1 =
    ''' 268435455, &amp;HFFFFFF is 2^24 - 1 = 16777215 and &amp;HFFFFFFFFF is 2^36 - 1 =
    ''' 68719476735.
    ''' </summary>
    Public Const MaxManagerNumber As ULong = &HFFFFFFF                         '    generalManagerNumberMax
    Public Const MinObjectClass As ULong = 0                                   ' <= 16777215
    Public Const MaxObjectClass As ULong = &HFFFFFF                            '    objectClassMax
    Public Const MinSerialNumber As ULong = 0                                  ' <= 68719476735
    Public Const MaxSerialNumber As ULong = &HFFFFFFFFF                        '    serialNumberMax

    Protected Const ManagerNumberBits As Integer = 28
    Protected Const ObjectClassBits As Integer = 24
    Protected Const SerialNumberBits As Integer = 36

    ''' <summary>
    ''' The base constructor receives the 96-bit length and GID header before the fields are
    ''' assigned. Each assignment goes through a property setter, and so through SetField with that
    ''' field's bounds.
    ''' </summary>
    Public Sub New(ByVal managerNumber As ULong, _
            ByVal objectClass As ULong, _
            ByVal serialNumber As ULong)
        MyBase.New(BitLength, GidHeader)
        Me.ManagerNumber = managerNumber
        Me.ObjectClass = objectClass
        Me.SerialNumber = serialNumber
    End Sub
    ' Constructor with EPC ID as ushort and data as ushort array
    Protected Friend Sub New(ByVal epcId As UShort, ByVal data() As UShort)
        SetParts(&H30, epcId, data, &H35)
    End Sub

    ''' <summary>
    ''' The getter and setter pass GetField and SetField the same name string and bounds, but read
    ''' their two integer arguments from different offsets.
    ''' </summary>
    Public Property ManagerNumber() As ULong
        Get
            With Me
                Return .GetField( _
                        StringResources.ReadString(28648), _
                        EmbeddedData.ReadInt32(11968), _
                        EmbeddedData.ReadInt32(11972), _
                        MinManagerNumber, _
                        MaxManagerNumber)
            End With
        End Get
        Set(ByVal value As ULong)
            With Me
                .SetField( _
                        StringResources.ReadString(28648), _
                        EmbeddedData.ReadInt32(11984), _
                        EmbeddedData.ReadInt32(11988), _
                        MinManagerNumber, _
                        MaxManagerNumber, _
                        value)
            End With
        End Set
    End Property
    Public Property ObjectClass() As ULong
        Get
            With Me
                Return .GetField( _
                        StringResources.ReadString(28693), _
                        EmbeddedData.ReadInt32(12000), _
                        EmbeddedData.ReadInt32(12004), _
                        MinObjectClass, _
                        MaxObjectClass)
            End With
        End Get
        Set(ByVal value As ULong)
            With Me
                .SetField( _
                        StringResources.ReadString(28693), _
                        EmbeddedData.ReadInt32(12016), _
                        EmbeddedData.ReadInt32(12020), _
                        MinObjectClass, _
                        MaxObjectClass, _
                        value)
            End With
        End Set
    End Property
    Public Property SerialNumber() As ULong
        Get
            With Me
                Return .GetField( _
                                                        StringResources.ReadString(2690), _
                                                        EmbeddedData.ReadInt32(12032), _
                                                        EmbeddedData.ReadInt32(12036), _
                                                        MinSerialNumber, _
                                                        MaxSerialNumber)
            End With
        End Get
        Set(ByVal value As ULong)
            ' Set 36 bit field
            With Me
                .SetField( _
                                    StringResources.ReadString(2690), _
                                    EmbeddedData.ReadInt32(12052), _
                                    EmbeddedData.ReadInt32(12056), _
                                    MinSerialNumber, _
                                    MaxSerialNumber, _
                                    value)
            End With
        End Set
    End Property

    ''' <summary>
    ''' The body is the bare dotted value with no URN prefix, identical to GetTagPattern.
    ''' </summary>
    Public Overrides Function GetBody() As String
        ' no urn must override
        Return GetTagPattern()
    End Function
    ''' <summary>
    ''' Joins the fields in decimal, so manager 5, object class 10 and serial 42 give "5.10.42".
    ''' That is the same shape TagValuePattern accepts.
    ''' </summary>
    Public Overrides Function GetTagPattern() As String
        ' no urn must override
        Return String.Concat( _
            Me.ManagerNumber.ToString(), _
            ".", _
            Me.ObjectClass.ToString, _
            ".", _
            Me.SerialNumber.ToString)
    End Function

    ''' <summary>
    ''' An argument that is not an EpcTag2 becomes Nothing through TryCast before it reaches
    ''' Compare.
    ''' </summary>
    Public Function CompareTo4(ByVal obj As Object) As Integer
        ' NOTE: Make sure to use the correct overload
        Return Gid96Tag.Compare(Me, TryCast(obj, EpcTag2))
    End Function
    Public Overloads Function CompareTo(ByVal other As Gid96Tag) As Integer Implements System.IComparable(Of Gid96Tag).CompareTo
        ' NOTE: Make sure to use the correct overload
        Return Gid96Tag.Compare(Me, other)
    End Function
    ''' <summary>
    ''' Equality holds exactly when Compare reports 0, which keeps it consistent with CompareTo.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As Gid96Tag) As Boolean Implements System.IEquatable(Of Gid96Tag).Equals
        ' NOTE: Make sure to use the correct overload
        Return Gid96Tag.Compare(Me, other) = 0
    End Function
    ''' <summary>
    ''' Shadows the base Compare and hands both sides to BitVector3.Compare, so ordering and
    ''' equality for this type rest on that comparison.
    ''' </summary>
    Public Shared Shadows Function Compare( _
        ByVal left As EpcTag2, _
        ByVal right As EpcTag2) As Integer

        ' NOTE: Make sure to use the correct overload
        Return BitVector3.Compare(left, right)
    End Function
    Public Shared Shadows Function Parse(ByVal tagUri As String) As EpcTag
        ' The anchored pattern needs the exact lowercase prefix "urn:epc:tag:gid-96:" and three
        ' dotted decimal parts. Any other input throws NamedResolverException with the scheme name
        ' and the input.
        If Regex.Match(tagUri, Gid96Tag.UriPattern).Success Then
            ' Splitting "urn:epc:tag:gid-96:5.10.42" on colons yields five items, so items(4) is
            ' "5.10.42" and the dot split gives "5", "10" and "42".
            Dim items As String() = tagUri.Split(":"c)
            Dim values As String() = items(4).Split("."c)
            ' Uses implicit string-to-ULong conversion; the regex has already ensured digits only,
            ' and the values then pass through the constructor's setters with their bounds.
            Dim managerNumber As ULong = values(0)
            Dim objectClass As ULong = values(1)
            Dim serialNumber As ULong = values(2)

            Return New Gid96Tag(managerNumber, objectClass, serialNumber)
        Else
            Throw New NamedResolverException(SchemeName4, tagUri)
        End If
    End Function

    Protected Overrides ReadOnly Property SchemeName() As String
        ' no urn must override
        Get
            Return SchemeName4
        End Get
    End Property
    Protected Overrides ReadOnly Property TagUriBody() As String
        ' no urn must override
        Get
            ' Differs from SchemeName only by case.
            Return LowerSchemeName ' "gid-96"
        End Get
    End Property
    Protected Overrides ReadOnly Property IdUriBody() As String
        ' no urn must override
        Get
            ' Produces "urn:epc::gid-96", with an empty segment between the two colons.
            Return "urn:epc::" & LowerSchemeName
        End Get
    End Property


End Class
