Imports System.Text.RegularExpressions

''' <summary>
''' Compares COM port names like "COM1" in a natural order.
''' </summary>
Friend NotInheritable Class ComNumberComparer
    Implements IComparer

    ''' <summary>
    ''' The pattern is anchored and case-sensitive and allows one to three digits, so "com1" and
    ''' "COM1000" do not match.
    ''' </summary>
    Private Const c_comPattern As String = "\ACOM[0-9]{1,3}\Z"

    ''' <summary>
    ''' Compares two objects and returns a result.
    ''' </summary>
    ''' 
    ''' <param name="x">The first object to compare.</param>
    ''' <param name="y">The second object to compare.</param>
    ''' 
    ''' <returns>A 32-bit signed integer that compares.</returns>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

        Dim valx As Integer
        Dim valy As Integer

        Dim xs As String = CStr(x)
        Dim ys As String = CStr(y)

        ' Names that do not match sort after COM names.
        If Not Regex.IsMatch(xs, c_comPattern) Then
            If Not Regex.IsMatch(ys, c_comPattern) Then Return String.CompareOrdinal(xs, ys)
            Return 1
        End If
        If Not Regex.IsMatch(ys, c_comPattern) Then
            Return -1
        End If

        ' "COM10" gives 10 and "COM2" gives 2, so COM2 sorts before COM10, unlike plain string
        ' order.
        valx = CInt(xs.Substring(3))
        valy = CInt(ys.Substring(3))

        Return valx.CompareTo(valy)

    End Function

End Class
