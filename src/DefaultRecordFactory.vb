''' <summary>
''' Holds one shared lookup that reports the byte values 8, 16 and 32 as supported, matches keys
''' against a regular-expression pattern read from string resources, and builds Calvenex96Tag
''' objects. The instance is created when the class initializes, and Register hands that same object
''' to TagRegistry. The two-argument Fetch passes a version read from embedded data to the
''' three-argument overload. That overload returns Nothing when Calvenex96Tag.IsValidWord rejects
''' the header word, or when the constructed tag's IsValid check fails. FetchByName defers entirely
''' to Calvenex96Tag.FromString.
''' </summary>
Friend NotInheritable Class DefaultRecordFactory
    Inherits LookupBase

    Protected Shared _defaultInstance As DefaultRecordFactory = New DefaultRecordFactory()

    Protected Sub New()
    End Sub

    Public Shared ReadOnly Property [Default]() As DefaultRecordFactory
        Get
            Return _defaultInstance
        End Get
    End Property

    Public Shared Sub Register()
        TagRegistry.Register(_defaultInstance)
    End Sub

    Public Overrides Function IsSupported(value As Byte) As Boolean
        Select Case value
            Case 8, 16, 32
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Overrides Function HasKey(key As String) As Boolean
        Return Global.System.Text.RegularExpressions.Regex.IsMatch(key, StringResources.ReadString(3675))

    End Function

    Public Overrides Function Fetch(headerWord As UShort, dataWords As UShort()) As NonEpcTag
        Return Fetch(EmbeddedData.ReadInt32(2944), headerWord, dataWords)
    End Function

    Public Overrides Function Fetch(version As Integer, headerWord As UShort, dataWords As UShort()) As NonEpcTag
        If Not Calvenex96Tag.IsValidWord(headerWord) Then
            Return Nothing
        End If

        Dim tag As New Calvenex96Tag(headerWord, dataWords)
        If Not tag.IsValid() Then
            tag = Nothing
        End If
        Return tag
    End Function

    Public Overrides Function FetchByName(name As String) As NonEpcTag
        Return Calvenex96Tag.FromString(name)
    End Function

End Class
