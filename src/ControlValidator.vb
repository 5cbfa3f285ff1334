' Attaches validation rules to Windows Forms controls and keeps one validator per registration in
' the list _Cols, in the order they were added. Each public Add method builds a validator for one
' rule kind. The private Add then stores that validator in the control's Tag and in _Cols, sets
' the starting text, wires the control's events and validates once. The event handlers find the
' validator again through Tag, so typing, selection changes and focus loss all rerun Validate.
' Validate stores the IsValueValid result in _isInvalid, recolours the control and raises
' ControlValidated. AllValid, FirstInvalidControl and IsInvalid only read those stored results and
' never revalidate.
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Queries walk _Cols in registration order, so the control reported or focused is the first
''' registered one whose stored result is False, not the one nearest the top of the form.
''' </summary>
Friend NotInheritable Class ControlValidator

    'Events
    Public Event InvalidControl As InvalidControlHandler
    ''' <summary>
    ''' Raised from every Validate call, including the first one made during registration. It passes
    ''' the control and its stored _isInvalid value.
    ''' </summary>
    Public Event ControlValidated As ValidatedHandler

    'Controls
    Private _Cols As New List(Of ValidatorBase)

    ''' <summary>
    ''' Validate paints a control this colour when its stored result is False, and skips painting
    ''' when this equals Color.Empty.
    ''' </summary>
    Public Shared ReadOnly HighlightColor As Color = Color.LightPink

    ''' <summary>
    ''' The maximum length handed to RequiredValidator comes from EmbeddedData, and the hint becomes
    ''' the control's starting Text.
    ''' </summary>
    Public Sub AddRequired(ByVal ctrl As Control, ByVal hint As String)
        Add(New RequiredValidator(Me, ctrl, EmbeddedData.ReadInt32(18944)), hint)
    End Sub

    'Integer Inclusive - checks minValue <= x <= maxValue
    Public Sub AddIntRange(ByVal ctrl As Control, ByVal initialValue As Integer, ByVal minValue As Integer, ByVal maxValue As Integer, _
        Optional ByVal allowSpecialValue As Boolean = False, Optional ByVal emptyIsValid As Boolean = False)
        ' Each rule has two overloads: one writes a typed start value through ToString (5 becomes
        ' "5"), the other writes the hint string as given. Both then validate that text
        ' immediately.
        Add(New Int32RangeValidator(Me, ctrl, minValue, maxValue, allowSpecialValue, emptyIsValid), initialValue.ToString)
    End Sub
    Public Sub AddIntRange(ByVal ctrl As Control, ByVal hint As String, ByVal minValue As Integer, ByVal maxValue As Integer, _
        Optional ByVal allowSpecialValue As Boolean = False, Optional ByVal emptyIsValid As Boolean = False)
        Add(New Int32RangeValidator(Me, ctrl, minValue, maxValue, allowSpecialValue, emptyIsValid), hint)
    End Sub

    Public Sub AddUIntRange(ByVal ctrl As Control, ByVal initialValue As UInteger, ByVal minValue As UInteger, ByVal maxValue As UInteger, _
        Optional ByVal allowSpecialValue As Boolean = False, Optional ByVal emptyIsValid As Boolean = False)
        Add(New UInt32RangeValidator(Me, ctrl, minValue, maxValue, allowSpecialValue, emptyIsValid), initialValue.ToString)
    End Sub
    Public Sub AddUIntRange(ByVal ctrl As Control, ByVal hint As String, ByVal minValue As UInteger, ByVal maxValue As UInteger, _
        Optional ByVal allowSpecialValue As Boolean = False, Optional ByVal emptyIsValid As Boolean = False)
        Add(New UInt32RangeValidator(Me, ctrl, minValue, maxValue, allowSpecialValue, emptyIsValid), hint)
    End Sub

    'allows for 13 digit codes
    Public Sub AddLongRange(ByVal ctrl As Control, ByVal initialValue As Long, ByVal minValue As Long, ByVal maxValue As Long, _
        Optional ByVal allowSpecialValue As Boolean = False, Optional ByVal emptyIsValid As Boolean = False)
        ' Same flow as AddIntRange, but the value is parsed as Long. The text box length limit is
        ' taken from the digit counts of minValue and maxValue.
        Add(New Int64RangeValidator(Me, ctrl, minValue, maxValue, allowSpecialValue, emptyIsValid), initialValue.ToString)
    End Sub
    Public Sub AddLongRange(ByVal ctrl As Control, ByVal hint As String, ByVal minValue As Long, ByVal maxValue As Long, _
        Optional ByVal allowSpecialValue As Boolean = False, Optional ByVal emptyIsValid As Boolean = False)
        Add(New Int64RangeValidator(Me, ctrl, minValue, maxValue, allowSpecialValue, emptyIsValid), hint)
    End Sub

    Public Sub AddULongRange(ByVal ctrl As Control, ByVal initialValue As ULong, ByVal minValue As ULong, ByVal maxValue As ULong, _
        Optional ByVal allowSpecialValue As Boolean = False, Optional ByVal emptyIsValid As Boolean = False)
        Add(New UInt64RangeValidator(Me, ctrl, minValue, maxValue, allowSpecialValue, emptyIsValid), initialValue.ToString)
    End Sub
    Public Sub AddULongRange(ByVal ctrl As Control, ByVal hint As String, ByVal minValue As ULong, ByVal maxValue As ULong, _
        Optional ByVal allowSpecialValue As Boolean = False, Optional ByVal emptyIsValid As Boolean = False)
        Add(New UInt64RangeValidator(Me, ctrl, minValue, maxValue, allowSpecialValue, emptyIsValid), hint)
    End Sub

    'Double Inclusive - checks minValue <= x <= maxValue
    Public Sub AddDoubleRange(ByVal ctrl As Control, ByVal initialValue As Double, ByVal minValue As Double, ByVal maxValue As Double, _
        Optional ByVal maxLength As Integer = 21, Optional ByVal allowSpecialValue As Boolean = False, _
        Optional ByVal emptyIsValid As Boolean = False)
        ' ToString uses the current culture, so 1.5 may become "1,5". Double.Parse reads it back
        ' in that same culture. maxLength (21 unless given) goes straight to TextBox.MaxLength.
        Add(New DoubleRangeValidator(Me, ctrl, minValue, maxValue, maxLength, allowSpecialValue, emptyIsValid), initialValue.ToString)
    End Sub
    Public Sub AddDoubleRange(ByVal ctrl As Control, ByVal hint As String, ByVal minValue As Double, ByVal maxValue As Double, _
        Optional ByVal maxLength As Integer = 21, Optional ByVal allowSpecialValue As Boolean = False, _
        Optional ByVal emptyIsValid As Boolean = False)
        Add(New DoubleRangeValidator(Me, ctrl, minValue, maxValue, maxLength, allowSpecialValue, emptyIsValid), hint)
    End Sub

    Public Sub AddIPAddress(ByVal ctrl As Control, ByVal txt As String)
        ' txt is only the starting Text; the IP rule takes no options.
        Add(New IPAddressValidator(Me, ctrl), txt)
    End Sub

    'Date Inclusive - checks minValue <= x <= maxValue
    Public Sub AddDateTimeRange(ByVal ctrl As Control, ByVal initialValue As Date, ByVal minValue As Date, ByVal maxValue As Date, _
        Optional ByVal emptyIsValid As Boolean = False)
        ' The start value is written in the current culture's date format, which Date.Parse in the
        ' validator reads back.
        Add(New DateTimeRangeValidator(Me, ctrl, minValue, maxValue, emptyIsValid), initialValue.ToString)
    End Sub
    Public Sub AddDateTimeRange(ByVal ctrl As Control, ByVal hint As String, ByVal minValue As Date, ByVal maxValue As Date, _
        Optional ByVal emptyIsValid As Boolean = False)
        Add(New DateTimeRangeValidator(Me, ctrl, minValue, maxValue, emptyIsValid), hint)
    End Sub

    'Regex
    Public Sub AddRegex(ByVal ctrl As Control, ByVal hint As String, ByVal pattern As String, Optional ByVal trimOnLeave As Boolean = False)
        Dim c As New RegexValidator(Me, ctrl, pattern)
        ' Set after construction but before Add, so the flag is in place before any LostFocus
        ' handler can run.
        c._trimOnLeave = trimOnLeave
        Add(c, hint)
    End Sub

    'Custom checks
    Public Sub AddCustom(ByVal ctrl As Control, ByVal hint As String, ByVal check As ValidationCheck, _
        Optional ByVal trimOnLeave As Boolean = False)
        ' Passing Nothing for the empty check makes CustomValidator.IsEmpty fall back to its
        ' EmbeddedData default.
        Dim c As New CustomValidator(Me, ctrl, check, Nothing)
        c._trimOnLeave = trimOnLeave
        Add(c, hint)
    End Sub
    Public Sub AddCustom(ByVal ctrl As Control, ByVal hint As String, ByVal check As ValidationCheck, _
        ByVal emptyCheckFunc As EmptyCheck)
        ' This overload leaves _trimOnLeave at the value the base constructor read.
        Add(New CustomValidator(Me, ctrl, check, emptyCheckFunc), hint)
    End Sub

    ''' <summary>
    ''' Reads stored results only. It returns True when every validator's _isInvalid is True, and
    ''' also when nothing has been registered.
    ''' </summary>
    Public Function AllValid() As Boolean
        Return FirstInvalidControl() Is Nothing
    End Function

    'validates form
    Public Sub FocusFirstInvalid()
        ' InvalidControl fires before Focus, so handlers run while focus is still on the previous
        ' control.
        Dim c As Control = FirstInvalidControl()
        If c IsNot Nothing Then
            RaiseEvent InvalidControl(c)
            c.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Returns the control of the first validator whose stored _isInvalid is False, or Nothing when
    ''' there is none.
    ''' </summary>
    Public Function FirstInvalidControl() As Control
        Dim c As Control
        For Each itm As ValidatorBase In _Cols
            If Not itm._isInvalid Then
                c = itm._control
                Return c
            End If
        Next
        Return Nothing
    End Function

    Public Function IsInvalid(ByVal ctrl As Control) As Boolean
        ' An unregistered control gets a default read from EmbeddedData. A registered one gets the
        ' first matching validator's stored _isInvalid as it is.
        Dim IsValid As Boolean = CBool(EmbeddedData.ReadInt32(18948))
        For Each itm As ValidatorBase In _Cols
            If ctrl Is itm._control Then
                IsValid = itm._isInvalid
                Exit For
            End If
        Next
        Return IsValid
    End Function

    ''' <summary>
    ''' Runs only the first validator registered for ctrl and does nothing for an unknown control.
    ''' Use it when the state a check depends on changes without raising TextChanged.
    ''' </summary>
    Public Sub Revalidate(ByVal ctrl As Control)
        For Each itm As ValidatorBase In _Cols
            If ctrl Is itm._control Then
                itm.Validate()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Private, but the nested validator classes can call it through _owner because nested types
    ''' see the containing class's private members.
    ''' </summary>
    Private Sub RaiseFieldValid(ByVal itm As ValidatorBase)
        RaiseEvent ControlValidated(itm._control, itm._isInvalid)
    End Sub

    Private Sub Add(ByVal itm As ValidatorBase, ByVal txt As String)
        ' Any existing Tag is overwritten. Every handler below finds the validator only through
        ' Tag.
        itm._control.Tag = itm
        ' Registering a control twice adds a second entry and a second set of handlers. Tag then
        ' points at the newer validator, so each event runs it twice, while the queries still find
        ' the older entry first.
        _Cols.Add(itm)
        ' Text is set before the handlers are attached, so this assignment does not reach
        ' CTextChanged. The explicit Validate at the end does the first check instead.
        itm._control.Text = txt
        AddHandler itm._control.KeyPress, AddressOf CKeyPress
        AddHandler itm._control.TextChanged, AddressOf CTextChanged
        ' A combo box selection can change without the validator seeing new text, and
        ' RequiredValidator checks SelectedIndex, so selection changes also revalidate.
        If TypeOf itm._control Is ComboBox Then
            AddHandler CType(itm._control, ComboBox).SelectedIndexChanged, AddressOf CSelectedIndexChanged
        End If
        AddHandler itm._control.LostFocus, AddressOf CLostFocus
        ' This first validation sets the starting colour and raises ControlValidated while
        ' registration is still running.
        itm.Validate()
    End Sub

    Private Sub CSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim ctrl As Control = TryCast(sender, Control)
        If ctrl IsNot Nothing Then
            Dim itm As ValidatorBase = TryCast(ctrl.Tag, ValidatorBase)
            If itm IsNot Nothing Then
                itm.Validate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only validators that override HandleKeyPress filter keys. The base version lets every key
    ''' through.
    ''' </summary>
    Private Sub CKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        Dim ctrl As Control = TryCast(sender, Control)
        If ctrl IsNot Nothing Then
            Dim itm As ValidatorBase = TryCast(ctrl.Tag, ValidatorBase)
            If itm IsNot Nothing Then
                itm.HandleKeyPress(ctrl, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fires on user edits and on later programmatic Text changes, including the trim in
    ''' CLostFocus.
    ''' </summary>
    Private Sub CTextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim ctrl As Control = TryCast(sender, Control)
        If ctrl IsNot Nothing Then
            Dim itm As ValidatorBase = TryCast(ctrl.Tag, ValidatorBase)
            If itm IsNot Nothing Then
                itm.Validate()
            End If
        End If
    End Sub

    Private Sub CLostFocus(ByVal sender As Object, ByVal e As EventArgs)
        Dim ctrl As Control = TryCast(sender, Control)
        If ctrl IsNot Nothing Then
            Dim itm As ValidatorBase = TryCast(ctrl.Tag, ValidatorBase)
            If itm._trimOnLeave Then
                ' Assigning the trimmed text raises TextChanged, which revalidates before the
                ' stored result is read on the next line.
                ctrl.Text = ctrl.Text.Trim
            End If
            ' CheckEmpty is called only when the stored _isInvalid is True.
            If itm._isInvalid Then
                itm.CheckEmpty()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Subclasses supply the rule through IsValueValid, and may override IsEmpty and
    ''' HandleKeyPress. Validate is not overridable, so storing the result, recolouring and raising
    ''' the event are shared by all of them.
    ''' </summary>
    Private MustInherit Class ValidatorBase

        Public _owner As ControlValidator
        Public _control As Control
        Public _originalBackColor As Color
        Public _trimOnLeave As Boolean
        ''' <summary>
        ''' Holds the last IsValueValid result as returned. True keeps the original colour; False
        ''' applies HighlightColor.
        ''' </summary>
        Public _isInvalid As Boolean

        Public Sub New(ByVal owner As ControlValidator, ByVal ctrl As Control)
            _owner = owner
            _control = ctrl
            ' Captured once at construction. If other code changes BackColor later, Validate
            ' restores this captured value over it.
            _originalBackColor = ctrl.BackColor
            ' Starting flags come from EmbeddedData. RequiredValidator and IPAddressValidator
            ' overwrite _trimOnLeave after MyBase.New returns.
            _trimOnLeave = CBool(EmbeddedData.ReadInt32(18960))
            _isInvalid = CBool(EmbeddedData.ReadInt32(18964))
        End Sub

        Public Sub Validate()
            ' Example: with HighlightColor LightPink, a False result paints the control LightPink
            ' and a True result restores _originalBackColor.
            _isInvalid = IsValueValid(_control)
            If _isInvalid Or HighlightColor = Color.Empty Then
                _control.BackColor = _originalBackColor
            Else
                _control.BackColor = HighlightColor
            End If
            _owner.RaiseFieldValid(Me)
        End Sub

        Public Sub CheckEmpty()
            Dim empty As Boolean = IsEmpty(_control)
        End Sub

        ''' <summary>
        ''' The default does nothing, so keys pass through unchanged.
        ''' </summary>
        Public Overridable Sub HandleKeyPress(ByVal ctrl As Control, ByVal e As KeyPressEventArgs)
        End Sub

        Public Overridable Function IsValueValid(ByVal ctrl As Control) As Boolean
            Return CBool(EmbeddedData.ReadInt32(18952))
        End Function

        ''' <summary>
        ''' Every subclass except CustomValidator uses this EmbeddedData default.
        ''' </summary>
        Public Overridable Function IsEmpty(ByVal ctrl As Control) As Boolean
            Return CBool(EmbeddedData.ReadInt32(18956))
        End Function
    End Class

    'Required fields
    Private NotInheritable Class RequiredValidator
        Inherits ValidatorBase

        ''' <summary>
        ''' The -1 default is compared with an EmbeddedData threshold, and MaxLength is set only
        ''' when the control is a TextBox.
        ''' </summary>
        Public Sub New(ByVal owner As ControlValidator, ByVal ctrl As Control, Optional ByVal maxLength As Integer = -1)
            MyBase.New(owner, ctrl)
            'set max length
            If maxLength >= EmbeddedData.ReadInt32(18980) Then
                Dim txtBox As TextBox = TryCast(ctrl, TextBox)
                If txtBox IsNot Nothing Then
                    txtBox.MaxLength = maxLength
                End If
            End If

            ' Overrides the flag the base constructor set.
            _trimOnLeave = CBool(EmbeddedData.ReadInt32(18984))
        End Sub

        Public Overrides Function IsValueValid(ByVal ctrl As Control) As Boolean
            Dim retVal As Boolean = CBool(EmbeddedData.ReadInt32(18968))
            'Combos
            If TypeOf ctrl Is ComboBox Then
                ' SelectedIndex is -1 when nothing is selected. It is compared against a threshold
                ' read from EmbeddedData.
                retVal = CType(ctrl, ComboBox).SelectedIndex > EmbeddedData.ReadInt32(18972)
            Else
                ' Trim runs first, so "   " counts as empty. The 1-or-0 emptiness flag is compared
                ' with a number from EmbeddedData.
                retVal = If(String.IsNullOrEmpty(ctrl.Text.Trim), 1, 0) = EmbeddedData.ReadInt32(18976)
            End If
            Return retVal
        End Function
    End Class

    'Validates Integers
    Private NotInheritable Class Int32RangeValidator
        Inherits ValidatorBase

        Public ReadOnly _maxLength As Integer

        Protected _minValue As Integer
        Protected _maxValue As Integer
        Protected _allowSpecialValue As Boolean
        Protected _emptyIsValid As Boolean

        Public Sub New(ByVal owner As ControlValidator, ByVal ctrl As Control, ByVal minValue As Integer, ByVal maxValue As Integer, _
            ByVal allowSpecialValue As Boolean, ByVal emptyIsValid As Boolean)
            MyBase.New(owner, ctrl)
            ' The length comes from the string forms of two EmbeddedData numbers, not from
            ' minValue or maxValue, so it is the same for every range.
            _maxLength = Math.Max(EmbeddedData.ReadInt32(19008).ToString.Length, EmbeddedData.ReadInt32(19012).ToString.Length)
            'set max length
            Dim txtBox As TextBox = TryCast(ctrl, TextBox)
            If txtBox IsNot Nothing Then
                txtBox.MaxLength = _maxLength
            End If

            _minValue = minValue
            _maxValue = maxValue
            _allowSpecialValue = allowSpecialValue
            _emptyIsValid = emptyIsValid
        End Sub

        ''' <summary>
        ''' No key filtering. Any character can be typed, and bad text is caught by the parse below.
        ''' </summary>
        Public Overrides Sub HandleKeyPress(ByVal ctrl As Control, ByVal e As KeyPressEventArgs)
        End Sub

        Public Overrides Function IsValueValid(ByVal ctrl As Control) As Boolean
            'Handle Empty Strings
            If String.IsNullOrEmpty(ctrl.Text) Then
                Return _emptyIsValid
            End If
            'Perform Testing
            Dim i As Integer
            Try
                ' The default style allows surrounding whitespace and a leading sign, so " -7 "
                ' parses to -7. "3.0" or "3000000000" throws and lands in the Catch.
                i = Integer.Parse(ctrl.Text)
            Catch ex As Exception
                Return CBool(EmbeddedData.ReadInt32(18988))
            End Try
            ' Inclusive at both ends: with range 1..10, "10" passes and "11" falls through to the
            ' special-value test.
            If _minValue <= i AndAlso i <= _maxValue Then
                Return CBool(EmbeddedData.ReadInt32(18992))
            End If
            ' The special value is tried only after the range test fails and only when
            ' allowSpecialValue is set.
            If _allowSpecialValue AndAlso i = EmbeddedData.ReadInt32(18996) Then
                Return CBool(EmbeddedData.ReadInt32(19000))
            End If
            Return CBool(EmbeddedData.ReadInt32(19004))
        End Function
    End Class

    'Validates UIntegers
    Private NotInheritable Class UInt32RangeValidator
        Inherits ValidatorBase

        Protected _minValue As UInteger
        Protected _maxValue As UInteger
        Protected _allowSpecialValue As Boolean
        Protected _emptyIsValid As Boolean

        Public Sub New(ByVal owner As ControlValidator, ByVal ctrl As Control, ByVal minValue As UInteger, ByVal maxValue As UInteger, _
            ByVal allowSpecialValue As Boolean, ByVal emptyIsValid As Boolean)
            MyBase.New(owner, ctrl)
            'set max length
            Dim txtBox As TextBox = TryCast(ctrl, TextBox)
            If txtBox IsNot Nothing Then
                ' maxLen starts from an EmbeddedData floor and is raised to the longer of the min
                ' and max strings. With 0..65535 the lengths are 1 and 5, so MaxLength is at least
                ' 5.
                Dim maxLen As Integer = EmbeddedData.ReadInt32(19044)
                Dim newLen As Integer

                newLen = minValue.ToString.Length
                If newLen > maxLen Then maxLen = newLen
                newLen = maxValue.ToString.Length
                If newLen > maxLen Then maxLen = newLen

                txtBox.MaxLength = maxLen
            End If

            _minValue = minValue
            _maxValue = maxValue
            _allowSpecialValue = allowSpecialValue
            _emptyIsValid = emptyIsValid
        End Sub

        Public Overrides Sub HandleKeyPress(ByVal ctrl As Control, ByVal e As KeyPressEventArgs)
            ' Control characters such as backspace, and digits, take one branch; every other key
            ' takes the other. Setting Handled to True suppresses the key.
            If Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar) Then
                e.Handled = CBool(EmbeddedData.ReadInt32(19016))
            Else
                e.Handled = CBool(EmbeddedData.ReadInt32(19020))
            End If
        End Sub

        Public Overrides Function IsValueValid(ByVal ctrl As Control) As Boolean
            'Handle Empty Strings
            If String.IsNullOrEmpty(ctrl.Text) Then
                Return _emptyIsValid
            End If
            'Perform Testing
            Dim i As String = ctrl.Text
            ' The pattern test runs before UInteger.TryParse, so text the pattern rejects never
            ' reaches the conversion.
            If Not Regex.IsMatch(i, StringResources.ReadString(38056)) Then
                Return CBool(EmbeddedData.ReadInt32(19024))
            End If
            Dim ui As UInteger
            ' TryParse also fails on overflow: "4294967296" is one above UInteger.MaxValue.
            If Not UInteger.TryParse(i, ui) Then
                Return CBool(EmbeddedData.ReadInt32(19024))
            End If
            If _minValue <= ui AndAlso ui <= _maxValue Then
                Return CBool(EmbeddedData.ReadInt32(19028))
            End If
            ' The EmbeddedData Int32 is compared with the parsed UInteger value.
            If _allowSpecialValue AndAlso ui = EmbeddedData.ReadInt32(19032) Then
                Return CBool(EmbeddedData.ReadInt32(19036))
            End If
            Return CBool(EmbeddedData.ReadInt32(19040))
        End Function
    End Class

    'Validates Longs
    Private NotInheritable Class Int64RangeValidator
        Inherits ValidatorBase

        Protected _minValue As Long
        Protected _maxValue As Long
        Protected _allowSpecialValue As Boolean
        Protected _emptyIsValid As Boolean

        Public Sub New(ByVal owner As ControlValidator, ByVal ctrl As Control, ByVal minValue As Long, ByVal maxValue As Long, _
            ByVal allowSpecialValue As Boolean, ByVal emptyIsValid As Boolean)
            MyBase.New(owner, ctrl)
            'set max length
            Dim txtBox As TextBox = TryCast(ctrl, TextBox)
            If txtBox IsNot Nothing Then
                ' For Long a minus sign counts toward the length: a min of -100 gives "-100", four
                ' characters.
                Dim maxLen As Integer = EmbeddedData.ReadInt32(19076)
                Dim newLen As Integer

                newLen = minValue.ToString.Length
                If newLen > maxLen Then maxLen = newLen
                newLen = maxValue.ToString.Length
                If newLen > maxLen Then maxLen = newLen

                txtBox.MaxLength = maxLen
            End If

            _minValue = minValue
            _maxValue = maxValue
            _allowSpecialValue = allowSpecialValue
            _emptyIsValid = emptyIsValid
        End Sub

        Public Overrides Sub HandleKeyPress(ByVal ctrl As Control, ByVal e As KeyPressEventArgs)
            If Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar) Then
                e.Handled = CBool(EmbeddedData.ReadInt32(19048))
            Else
                e.Handled = CBool(EmbeddedData.ReadInt32(19052))
            End If
        End Sub

        Public Overrides Function IsValueValid(ByVal ctrl As Control) As Boolean
            'Handle Empty Strings
            If String.IsNullOrEmpty(ctrl.Text) Then
                Return _emptyIsValid
            End If
            'Perform Testing
            Dim i As String = ctrl.Text
            If Not Regex.IsMatch(i, StringResources.ReadString(38056)) Then
                Return CBool(EmbeddedData.ReadInt32(19056))
            End If
            Dim l As Long
            ' "9223372036854775808", one above Long.MaxValue, fails TryParse and takes the same
            ' result as a pattern mismatch.
            If Not Long.TryParse(i, l) Then
                Return CBool(EmbeddedData.ReadInt32(19056))
            End If
            If _minValue <= l AndAlso l <= _maxValue Then
                Return CBool(EmbeddedData.ReadInt32(19060))
            End If
            If _allowSpecialValue AndAlso l = EmbeddedData.ReadInt32(19064) Then
                Return CBool(EmbeddedData.ReadInt32(19068))
            End If
            Return CBool(EmbeddedData.ReadInt32(19072))
        End Function
    End Class

    'Validates ULongs
    Private NotInheritable Class UInt64RangeValidator
        Inherits ValidatorBase

        Protected _minValue As ULong
        Protected _maxValue As ULong
        Protected _allowSpecialValue As Boolean
        Protected _emptyIsValid As Boolean

        Public Sub New(ByVal owner As ControlValidator, ByVal ctrl As Control, ByVal minValue As ULong, ByVal maxValue As ULong, _
            ByVal allowSpecialValue As Boolean, ByVal emptyIsValid As Boolean)
            MyBase.New(owner, ctrl)
            'set max length
            Dim txtBox As TextBox = TryCast(ctrl, TextBox)
            If txtBox IsNot Nothing Then
                ' ULong.MaxValue has 20 digits, which bounds how far maxLen can grow from the min
                ' and max strings.
                Dim maxLen As Integer = EmbeddedData.ReadInt32(19108)
                Dim newLen As Integer

                newLen = minValue.ToString.Length
                If newLen > maxLen Then maxLen = newLen
                newLen = maxValue.ToString.Length
                If newLen > maxLen Then maxLen = newLen

                txtBox.MaxLength = maxLen
            End If

            _minValue = minValue
            _maxValue = maxValue
            _allowSpecialValue = allowSpecialValue
            _emptyIsValid = emptyIsValid
        End Sub

        Public Overrides Sub HandleKeyPress(ByVal ctrl As Control, ByVal e As KeyPressEventArgs)
            If Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar) Then
                e.Handled = CBool(EmbeddedData.ReadInt32(19080))
            Else
                e.Handled = CBool(EmbeddedData.ReadInt32(19084))
            End If
        End Sub

        Public Overrides Function IsValueValid(ByVal ctrl As Control) As Boolean
            'Handle Empty Strings
            If String.IsNullOrEmpty(ctrl.Text) Then
                Return _emptyIsValid
            End If
            'Perform Testing
            Dim i As String = ctrl.Text
            If Not Regex.IsMatch(i, StringResources.ReadString(38056)) Then
                Return CBool(EmbeddedData.ReadInt32(19088))
            End If
            ' Only text the shared pattern accepts reaches ULong.TryParse.
            Dim ul As ULong
            If Not ULong.TryParse(i, ul) Then
                Return CBool(EmbeddedData.ReadInt32(19088))
            End If
            If _minValue <= ul AndAlso ul <= _maxValue Then
                Return CBool(EmbeddedData.ReadInt32(19092))
            End If
            ' Here the special value is the literal 0, tried only after the range fails. With
            ' range 1..99 and allowSpecialValue set, "0" reaches the inner Return.
            If _allowSpecialValue Then
                If ul = 0 Then
                    Return CBool(EmbeddedData.ReadInt32(19100))
                End If
            End If
            Return CBool(EmbeddedData.ReadInt32(19104))
        End Function
    End Class

    'Validates Doubles
    Private NotInheritable Class DoubleRangeValidator
        Inherits ValidatorBase

        Protected _minValue As Double
        Protected _maxValue As Double
        Protected _allowSpecialValue As Boolean
        Protected _emptyIsValid As Boolean

        Public Sub New(ByVal owner As ControlValidator, ByVal ctrl As Control, ByVal minValue As Double, ByVal maxValue As Double, _
            ByVal maxLength As Integer, ByVal allowSpecialValue As Boolean, ByVal emptyIsValid As Boolean)
            MyBase.New(owner, ctrl)
            'set max length
            Dim txtBox As TextBox = TryCast(ctrl, TextBox)
            If txtBox IsNot Nothing Then
                txtBox.MaxLength = maxLength
            End If

            _minValue = minValue
            _maxValue = maxValue
            _allowSpecialValue = allowSpecialValue
            _emptyIsValid = emptyIsValid
        End Sub

        ''' <summary>
        ''' No key filtering for doubles, so separators, signs and exponents can be typed.
        ''' </summary>
        Public Overrides Sub HandleKeyPress(ByVal ctrl As Control, ByVal e As KeyPressEventArgs)
        End Sub

        Public Overrides Function IsValueValid(ByVal ctrl As Control) As Boolean
            'Handle Empty Strings
            If String.IsNullOrEmpty(ctrl.Text) Then
                Return _emptyIsValid
            End If
            'Perform Testing
            Dim i As Double
            Try
                ' Double.Parse follows the current culture's decimal separator, and text such as
                ' "abc" throws. A parsed NaN fails both comparisons below, so it never passes the
                ' range test.
                i = Double.Parse(ctrl.Text)
            Catch ex As Exception
                Return CBool(EmbeddedData.ReadInt32(19112))
            End Try
            If _minValue <= i AndAlso i <= _maxValue Then
                Return CBool(EmbeddedData.ReadInt32(19116))
            End If
            If _allowSpecialValue Then
                ' Exact floating-point equality against a value read with ReadDouble.
                If i = EmbeddedData.ReadDouble(19120) Then
                    Return CBool(EmbeddedData.ReadInt32(19128))
                End If
            End If
            Return CBool(EmbeddedData.ReadInt32(19132))
        End Function
    End Class

    'IP's
    Private NotInheritable Class IPAddressValidator
        Inherits ValidatorBase

        Public Sub New(ByVal owner As ControlValidator, ByVal ctrl As Control)
            MyBase.New(owner, ctrl)
            'set max length
            Dim txtBox As TextBox = TryCast(ctrl, TextBox)
            If txtBox IsNot Nothing Then
                txtBox.MaxLength = EmbeddedData.ReadInt32(19176)
            End If

            ' Overrides the base flag, so IP text is trimmed on leave unless EmbeddedData says
            ' otherwise.
            _trimOnLeave = CBool(EmbeddedData.ReadInt32(19180))
        End Sub

        Public Overrides Function IsValueValid(ByVal ctrl As Control) As Boolean
            'Handle Empty Strings
            If String.IsNullOrEmpty(ctrl.Text) Then
                Return CBool(EmbeddedData.ReadInt32(19136))
            End If

            'Handle Validation
            Dim IP As String = ctrl.Text
            ' Every match of the first pattern is removed before any test, so the later checks see
            ' the stripped text.
            IP = Regex.Replace(IP, StringResources.ReadString(38087), "")
            ' Regex.Match returns only the first match. The equality test on the next branch
            ' rejects text that has anything outside that match.
            Dim mtch As Match = Regex.Match(IP, StringResources.ReadString(38168))
            If Not mtch.Success Then
                Return CBool(EmbeddedData.ReadInt32(19140))
            End If
            If mtch.Value <> IP Then
                Return CBool(EmbeddedData.ReadInt32(19152))
            End If

            'verify by parsing the address
            Try
                ' Round-tripping through IPAddress.Parse and ToString gives the address's
                ' normalised text. A parse failure leaves "", which the second pattern check then
                ' judges.
                IP = IPAddress.Parse(IP).ToString
            Catch ex As Exception
                IP = ""
            End Try

            ' The normalised text must again match the same pattern in full, so an address that
            ' parses but prints in another shape is rejected.
            mtch = Regex.Match(IP, StringResources.ReadString(38168))
            If Not mtch.Success Then
                Return CBool(EmbeddedData.ReadInt32(19156))
            End If
            If mtch.Value <> IP Then
                Return CBool(EmbeddedData.ReadInt32(19168))
            End If
            Return CBool(EmbeddedData.ReadInt32(19172))
        End Function
    End Class

    'Dates
    Private NotInheritable Class DateTimeRangeValidator
        Inherits ValidatorBase

        Public ReadOnly _maxLength As Integer

        Protected _minValue As Date
        Protected _maxValue As Date
        Protected _emptyIsValid As Boolean

        Public Sub New(ByVal owner As ControlValidator, ByVal ctrl As Control, ByVal minValue As Date, ByVal maxValue As Date, _
            ByVal emptyIsValid As Boolean)
            MyBase.New(owner, ctrl)
            'set max length
            _maxLength = Math.Max(Date.MaxValue.ToString.Length, Date.MinValue.ToString.Length)
            Dim txtBox As TextBox = TryCast(ctrl, TextBox)
            If txtBox IsNot Nothing Then
                txtBox.MaxLength = _maxLength
            End If

            _minValue = minValue
            _maxValue = maxValue
            _emptyIsValid = emptyIsValid
        End Sub

        Public Overrides Sub HandleKeyPress(ByVal ctrl As Control, ByVal e As KeyPressEventArgs)
        End Sub

        Public Overrides Function IsValueValid(ByVal ctrl As Control) As Boolean
            'Handle Empty Strings
            If String.IsNullOrEmpty(ctrl.Text) Then
                Return _emptyIsValid
            End If
            'Perform Testing
            Dim i As Date
            Try
                ' Date.Parse uses the current culture: "31/12/2020" parses under day-first formats
                ' and throws under month-first ones.
                i = Date.Parse(ctrl.Text)
            Catch ex As Exception
                Return CBool(EmbeddedData.ReadInt32(19184))
            End Try
            ' Compares the full DateTime including time, so a maxValue at midnight rejects any
            ' later time on that same day.
            If _minValue <= i AndAlso i <= _maxValue Then
                Return CBool(EmbeddedData.ReadInt32(19196))
            End If

            'failed validation
            Return CBool(EmbeddedData.ReadInt32(19200))
        End Function
    End Class

    'Regex matching
    Private NotInheritable Class RegexValidator
        Inherits ValidatorBase

        Protected _pattern As String

        Public Sub New(ByVal owner As ControlValidator, ByVal ctrl As Control, ByVal pattern As String)
            MyBase.New(owner, ctrl)
            _pattern = pattern
        End Sub

        Public Overrides Function IsValueValid(ByVal ctrl As Control) As Boolean
            ' IsMatch succeeds on a match anywhere in the text: pattern "\d+" accepts "abc1". Only
            ' an anchored pattern such as "^\d+$" constrains the whole text.
            Return Regex.IsMatch(ctrl.Text, _pattern)
        End Function
    End Class

    'Custom validation requirements
    Private NotInheritable Class CustomValidator
        Inherits ValidatorBase

        Protected _customCheck As ValidationCheck
        Protected _emptyCheck As EmptyCheck

        Public Sub New(ByVal owner As ControlValidator, ByVal ctrl As Control, ByVal customCheck As ValidationCheck, _
            ByVal emptyCheckFunc As EmptyCheck)
            MyBase.New(owner, ctrl)
            _customCheck = customCheck
            _emptyCheck = emptyCheckFunc
        End Sub

        Public Overrides Function IsValueValid(ByVal ctrl As Control) As Boolean
            'use func if supplied
            If _customCheck IsNot Nothing Then
                Return _customCheck(ctrl)
            End If
            Return CBool(EmbeddedData.ReadInt32(19204))
        End Function

        Public Overrides Function IsEmpty(ByVal ctrl As Control) As Boolean
            ' Reached only through CheckEmpty from CLostFocus.
            If _emptyCheck IsNot Nothing Then
                Return _emptyCheck(ctrl)
            End If
            Return CBool(EmbeddedData.ReadInt32(19208))
        End Function
    End Class

    'Delegates
    Public Delegate Sub ValidatedHandler(ByVal Ctrl As Control, ByVal IsValid As Boolean)
    ''' <summary>
    ''' Its return value is stored directly in _isInvalid by Validate.
    ''' </summary>
    Public Delegate Function ValidationCheck(ByVal Ctrl As Control) As Boolean
    Public Delegate Function EmptyCheck(ByVal Ctrl As Control) As Boolean
    ''' <summary>
    ''' Receives the control FocusFirstInvalid is about to focus.
    ''' </summary>
    Public Delegate Sub InvalidControlHandler(ByVal Ctrl As Control)
End Class
