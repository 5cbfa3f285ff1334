Imports System.Windows.Forms

''' <summary>
''' Logs messages to a WindowsForm GUI.
''' </summary>
Friend NotInheritable Class ListViewLogTarget
    Inherits LoggerBase

#Region " Fields "

    ''' <summary>
    ''' At most this many rows are kept; the oldest rows are dropped first.
    ''' </summary>
    Private Const MAX_ITEMS As Integer = 200

    ''' <summary>
    ''' The control into which logs are written.
    ''' </summary>
    Private _listView As ListView

    Private _autoScroll As Boolean = True

#End Region

#Region " Construction "

    ''' <summary>
    ''' Creates an instance of this type.
    ''' </summary>
    Public Sub New(ByVal level As LogLevel2, ByVal listView As ListView)

        MyBase.New(level)

        ' Names and widths pair by index, so both arrays must stay the same length.
        Dim colNames() As String = {"Timestamp", "Level", "Message"}
        Dim colWidths() As Integer = {100, 100, 400}

        _listView = listView
        ' Any existing columns on the supplied control are replaced, and Details view is forced
        ' because columns only show in that view.
        With _listView
            .Columns.Clear()
            For i As Integer = 0 To colNames.Length - 1
                .Columns.Add(colNames(i), colWidths(i), HorizontalAlignment.Left)
            Next
            .FullRowSelect = True
            .View = View.Details
        End With

    End Sub

#End Region

#Region " Methods "

    Public Sub Clear()
        _listView.Items.Clear()
    End Sub

#End Region

#Region " Properties "

    Public Property AutoScroll() As Boolean
        Get
            Return _autoScroll
        End Get
        Set(ByVal value As Boolean)
            _autoScroll = value
        End Set
    End Property

#End Region

#Region " Writing to Output "

    ''' <summary>
    ''' Formats the logging message and invokes the AddItem method to write
    ''' the message to the insert control.
    ''' </summary>
    ''' 
    ''' <param name="timestamp">The time the logging message occurred.</param>
    ''' <param name="level">The verbosity level of the logging message.</param>
    ''' <param name="message">The logging message.</param>
    ''' <param name="args">Arguments to the message to be formatted.</param>
    ''' 
    Protected Friend Overrides Function TryWrite(ByVal timestamp As Date, ByVal level As LogLevel2, ByVal message As String, ByVal ParamArray args() As Object) As Boolean

        Try
            ' String.Format throws when the message has more placeholders than args. The exception
            ' is caught here, so nothing is shown and False is returned.
            Dim msg As String = String.Format(message, args)
            AddItem(timestamp, level, msg)
            Return True
        Catch ex As Exception

        End Try
        Return False

    End Function

    Protected Delegate Sub AddItemDelegate(ByVal Timestamp As Date, ByVal Level As LogLevel2, ByVal Message As String)

    ''' <summary>
    ''' Writes to the logging control.  
    ''' </summary>
    ''' 
    ''' <param name="timestamp">The time the logging message occurred.</param>
    ''' <param name="level">The verbosity level of the logging message.</param>
    ''' <param name="message">The logging message.</param>
    ''' 
    Protected Friend Sub AddItem(ByVal timestamp As Date, ByVal level As LogLevel2, ByVal message As String)

        Try
            ' Calls from other threads are queued to the UI thread and re-enter this method there.
            ' BeginInvoke does not wait, so TryWrite returns True before the row exists.
            If _listView.InvokeRequired Then

                Dim cd = New AddItemDelegate(AddressOf AddItem)
                Dim args() As Object = {timestamp, level, message}
                _listView.BeginInvoke(cd, args)
            Else

                ' Layout is suspended while rows are removed and added, so the control lays out
                ' once per message.
                _listView.SuspendLayout()

                ' Trimming to one below the cap before adding keeps the list at 200 rows or fewer
                ' after the Add.
                While (_listView.Items.Count > MAX_ITEMS - 1)
                    _listView.Items.RemoveAt(0)
                End While

                Dim bc As System.Drawing.Color
                ' Fatal and Error share one colour; any level not listed gets White.
                Select Case level
                    Case LogLevel2.Fatal
                        bc = System.Drawing.Color.LightPink
                    Case LogLevel2.Error
                        bc = System.Drawing.Color.LightPink
                    Case LogLevel2.Warn
                        bc = System.Drawing.Color.LightGoldenrodYellow
                    Case LogLevel2.Debug
                        bc = System.Drawing.Color.White
                    Case LogLevel2.Info
                        bc = System.Drawing.Color.Gainsboro
                    Case Else
                        bc = System.Drawing.Color.White
                End Select

                ' Timestamps use a 24-hour clock to the second.
                Dim lvwtm = New ListViewItem({timestamp.ToString("yyyy-MM-dd HH:mm:ss"), level.ToString, message})
                lvwtm.BackColor = bc
                Dim v As ListViewItem = _listView.Items.Add(lvwtm)
                _listView.ResumeLayout()
                If _autoScroll Then v.EnsureVisible()

            End If
        Catch ex As Exception

        End Try

    End Sub

#End Region

End Class
