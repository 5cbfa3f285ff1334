''' <summary>
''' Builds the employee badge tags, as DefaultRecordFactory builds Calvenex96Tag.
''' </summary>
Friend NotInheritable Class EmployeeRecordFactory
    Inherits LookupBase

    ''' <summary>
    ''' The one shared instance. The constructor is private, so Register always hands TagRegistry
    ''' this same object.
    ''' </summary>
    Private Shared _defaultInstance As EmployeeRecordFactory = New EmployeeRecordFactory()

    Private Sub New()
    End Sub

    Public Shared Sub Register()
        ' Until this runs, TagRegistry does not know this factory. Calling it again passes the
        ' same instance each time.
        TagRegistry.Register(_defaultInstance)
    End Sub

    Public Overrides Function IsSupported(value As Byte) As Boolean
        ' Defers to DefaultRecordFactory.Default, so both factories accept exactly the same
        ' values.
        Return DefaultRecordFactory.Default.IsSupported(value)
    End Function

    Public Overrides Function HasKey(key As String) As Boolean
        ' Accepts a key when it matches either the scheme pattern or the third URN pattern of
        ' CalvenexEmployeeTag.
        Return Global.System.Text.RegularExpressions.Regex.IsMatch(key, CalvenexEmployeeTag.SchemePattern) OrElse
            Global.System.Text.RegularExpressions.Regex.IsMatch(key, CalvenexEmployeeTag.UrnPattern3)
    End Function

    Public Overrides Function Fetch(headerWord As UShort, dataWords As UShort()) As NonEpcTag
        ' Fills in CalvenexEmployeeTag.DefaultPartition and goes through the header and IsValid
        ' checks of the other overload.
        Return Fetch(CalvenexEmployeeTag.DefaultPartition, headerWord, dataWords)
    End Function

    ''' <summary>
    ''' Returns Nothing when the header word is rejected or the built tag fails IsValid.
    ''' </summary>
    Public Overrides Function Fetch(partition As Integer, headerWord As UShort, dataWords As UShort()) As NonEpcTag
        ' The header is checked first, so no tag is built for a rejected header word.
        If Not CalvenexEmployeeTag.IsValidHeader(headerWord) Then
            Return Nothing
        End If

        Dim tag As New CalvenexEmployeeTag(headerWord, dataWords)
        If Not tag.IsValid() Then
            tag = Nothing
        End If
        Return tag
    End Function

    Public Overrides Function FetchByName(name As String) As NonEpcTag
        ' Parsing is left entirely to ParseUrn, and its result is returned as it is.
        Return CalvenexEmployeeTag.ParseUrn(name)
    End Function

End Class
