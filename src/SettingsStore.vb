''' <summary>
''' Key-value settings stored through the owning component
''' </summary>
Friend NotInheritable Class SettingsStore

    ''' <summary>
    ''' The owner supplies the raw stored bytes to Load and receives the serialized bytes from Save.
    ''' </summary>
    Friend _owner As LicenseManager2
    ''' <summary>
    ''' Set by Load itself, so EnsureLoaded reads from the owner at most once.
    ''' </summary>
    Private _loaded As Boolean
    Friend _entries As Hashtable = New Hashtable()

    Public Sub New(ByVal owner As LicenseManager2)
        Me._owner = owner
    End Sub

    ''' <summary>
    ''' Initialize goes through this guard, so repeated calls do not reload and do not overwrite
    ''' entries that have changed in memory.
    ''' </summary>
    Private Sub EnsureLoaded()
        If Not _loaded Then
            Load()
            _loaded = True
        End If
    End Sub

    Public Sub SaveNow()
        Dim saved As Boolean = Save()
    End Sub

    ''' <summary>
    ''' Serializes the entries and hands them to the owner. When GetBytes yields Nothing, a new
    ''' buffer whose length comes from EmbeddedData is written in its place. Every path that does
    ''' not throw returns True.
    ''' </summary>
    Friend Function Save() As Boolean
        Dim data As Byte() = GetBytes()
        If data Is Nothing Then
            data = New Byte(EmbeddedData.ReadInt32(30544) - 1) {}
        End If
        If data IsNot Nothing Then
            _owner.WriteStoredBytes(data)
        End If
        Return True
    End Function

    Friend Sub Load()
        _loaded = True
        Dim data As Byte() = _owner.ReadStoredBytes()
        ' Stored data that is Nothing or empty leaves the current entries untouched instead of
        ' clearing them.
        If data IsNot Nothing Then
            If data.Length > 0 Then
                SetBytes(data)
            End If
        End If
    End Sub

    Friend Sub Flush()
        Dim saved As Boolean = Save()
    End Sub

    Friend Sub Initialize()
        EnsureLoaded()
    End Sub

    Friend Sub Persist()
        Save()
    End Sub

    ''' <summary>
    ''' Writes each key followed by its value's text, with a Nothing value written as Nothing, in
    ''' the Hashtable's own enumeration order.
    ''' </summary>
    Private Function GetBytes() As Byte()
        Dim buffer As New MessageBuffer()
        Dim key As String
        Dim value As Object
        For Each key In _entries.Keys
            buffer.WriteString(key.ToString())
            value = _entries(key)
            buffer.WriteString(If(value Is Nothing, Nothing, value.ToString()))
        Next
        Return buffer.GetBytes()
    End Function

    Private Sub SetBytes(ByVal data As Byte())
        ' Any entries already held are replaced, not merged. The decoded parts alternate key and
        ' value, so parts a, 1, b, 2 give a=1 and b=2.
        _entries.Clear()
        If data IsNot Nothing Then
            Dim text As String = System.Text.Encoding.UTF8.GetString(data, 0, data.Length)
            Dim parts As ArrayList = SplitEscaped(text)
            Dim index As Integer = 0
            While index < parts.Count
                _entries(parts(index)) = parts(index + 1)
                index += 2
            End While
        End If
    End Sub

    ''' <summary>
    ''' Splits on one separator character. A separator directly after the escape character is passed
    ''' over and stays inside the current piece. Writing the separator as S, "aSSb" gives "a",
    ''' Nothing, "b". Two resource strings are swapped for an empty string and for the first string
    ''' respectively. The final piece is unescaped but not swapped, and a trailing separator adds no
    ''' empty item.
    ''' </summary>
    Friend Shared Function SplitEscaped(ByVal text As String) As ArrayList
        Dim result As New ArrayList()
        If text Is Nothing OrElse text.Length = 0 Then
            Return result
        End If
        Dim position As Integer = 0
        Dim start As Integer = position
        While position < text.Length
            Dim separatorIndex As Integer = text.IndexOf(ChrW(EmbeddedData.ReadInt32(30580)), position)
            If separatorIndex = -1 Then
                Dim tail As String = text.Substring(start, text.Length - start)
                tail = ArrayUtil.Unescape(tail)
                result.Add(tail)
                Exit While
            End If
            If separatorIndex > 0 Then
                If AscW(text(separatorIndex - 1)) = EmbeddedData.ReadInt32(30596) Then
                    position = separatorIndex + 1
                    Continue While
                End If
            End If
            If separatorIndex = start Then
                result.Add(Nothing)
            Else
                Dim item As String = text.Substring(start, separatorIndex - start)
                item = ArrayUtil.Unescape(item)
                If item = StringResources.ReadString(45923) Then
                    item = String.Empty
                ElseIf item = StringResources.ReadString(45926) Then
                    item = StringResources.ReadString(45923)
                End If
                Dim added As Integer = result.Add(item)
            End If
            position = separatorIndex + 1
            start = position
        End While
        Return result
    End Function

End Class
