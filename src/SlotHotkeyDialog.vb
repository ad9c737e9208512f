''' <summary>
''' Dialogs and a formatter for keyboard shortcuts and auto-repeat settings. SlotHotkeyDialog
''' captures a global and a local shortcut for one slot. Each change is shown through
''' HotkeyFormatter and checked by the caller's delegate, which decides whether Save is enabled and
''' what the status line says. HotkeyFormatter turns a Keys value into readable text such as
''' Ctrl+Shift+F5. AutoRepeatDialog edits a play count and a pause length, and the caller reads them
''' back through its properties once the dialog closes.
''' </summary>
Public Class SlotHotkeyDialog
    Inherits DarkDialogForm

    Private ReadOnly _capture As New TextBox() With {.ReadOnly = True, .Dock = DockStyle.Fill}
    Private ReadOnly _localCapture As New TextBox() With {.ReadOnly = True, .Dock = DockStyle.Fill}
    Private ReadOnly _status As New Label() With {.Dock = DockStyle.Fill, .AutoSize = False}
    Private ReadOnly _save As New Button() With {.Text = "Save", .AutoSize = True}
    ''' <summary>
    ''' The caller supplies this validator, which takes the global key, the local key and a flag
    ''' that is True only on Save. It returns an error message, or Nothing when the pair is
    ''' acceptable.
    ''' </summary>
    Private ReadOnly _check As Func(Of Keys, Keys, Boolean, String)
    ''' <summary>
    ''' These hold the full key including its modifier bits. Keys.None means unassigned, which is
    ''' what the Remove buttons set.
    ''' </summary>
    Private _value As Keys
    Private _localValue As Keys

    Public Sub New(slot As Integer, current As Keys, localCurrent As Keys, check As Func(Of Keys, Keys, Boolean, String))
        _check = check
        _value = current
        _localValue = localCurrent
        Text = "Assign hot-key - Slot " & slot
        Font = New Drawing.Font("Segoe UI", 9.0F)
        ClientSize = New Drawing.Size(550, 330)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .Padding = New Padding(14), .ColumnCount = 1, .RowCount = 7}
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        layout.Controls.Add(New Label() With {.Text = "Click the field and press your shortcut (Ctrl / Alt / Shift + key, or F1-F24 except F12). Works while the Voicekeyer window is open, even without focus.", .Dock = DockStyle.Fill}, 0, 0)
        layout.Controls.Add(New Label() With {.Text = "Global - also works without focus", .Dock = DockStyle.Fill}, 0, 1)
        ' Remove clears only this field's value, then RefreshStatus validates again so the Save
        ' button and the status line follow the change.
        layout.Controls.Add(CaptureRow(_capture, Sub()
                                                      _value = Keys.None
                                                      RefreshStatus()
                                                  End Sub), 0, 2)
        layout.Controls.Add(New Label() With {.Text = "Local - only while the Voicekeyer window has focus", .Dock = DockStyle.Fill}, 0, 3)
        layout.Controls.Add(CaptureRow(_localCapture, Sub()
                                                           _localValue = Keys.None
                                                           RefreshStatus()
                                                       End Sub), 0, 4)
        layout.Controls.Add(_status, 0, 5)
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
        Dim cancel As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        buttons.Controls.Add(cancel)
        buttons.Controls.Add(_save)
        layout.Controls.Add(buttons, 0, 6)
        Controls.Add(layout)
        CancelButton = cancel
        ' Save validates once more with the flag True. If that fails, the dialog stays open and
        ' shows the message instead of closing.
        AddHandler _save.Click, Sub()
                                    Dim err = _check(_value, _localValue, True)
                                    If err Is Nothing Then
                                        DialogResult = DialogResult.OK
                                        Close()
                                    Else
                                        _status.Text = err
                                        _status.ForeColor = Drawing.Color.LightCoral
                                    End If
                                End Sub
        ' The field texts and status are first filled here, and focus goes to the global field so
        ' the next keypress is captured at once.
        AddHandler Shown, Sub()
                              RefreshStatus()
                              _capture.Focus()
                          End Sub
    End Sub

    ''' <summary>
    ''' Puts a read-only field beside a fixed 85-pixel Remove button. The value itself lives in the
    ''' dialog's variables, so the clear callback is the only way back to them.
    ''' </summary>
    Private Shared Function CaptureRow(field As TextBox, clear As Action) As Control
        Dim row As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Margin = New Padding(0)}
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 85))
        Dim remove As New Button() With {.Text = "Remove", .Dock = DockStyle.Fill, .Margin = New Padding(6, 0, 0, 3)}
        AddHandler remove.Click, Sub() clear()
        row.Controls.Add(field, 0, 0)
        row.Controls.Add(remove, 1, 0)
        Return row
    End Function

    ''' <summary>
    ''' This runs before the form's dialog-key handling. Returning True while a capture field has
    ''' focus means Esc, Enter or Tab are recorded as shortcuts instead of cancelling the dialog or
    ''' moving focus.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If _capture.Focused OrElse _localCapture.Focused Then
            ' Masking with KeyCode removes the modifier bits. Ctrl+Shift+F5 tests as F5, while
            ' Ctrl, Shift or Alt pressed alone shows up as ControlKey, ShiftKey or Menu and is
            ' ignored.
            Select Case keyData And Keys.KeyCode
                Case Keys.ControlKey, Keys.ShiftKey, Keys.Menu
                    ' Modifier-only press; wait for the trigger key.
                Case Else
                    ' The whole keyData is stored, modifiers included, so Ctrl+Shift+F5 is saved
                    ' as F5 Or Control Or Shift.
                    If _capture.Focused Then _value = keyData Else _localValue = keyData
                    RefreshStatus()
            End Select
            ' Every key is swallowed while capturing, modifier-only presses included, so none of
            ' them reach the read-only field or the form.
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub RefreshStatus()
        _capture.Text = HotkeyFormatter.Format(_value)
        _localCapture.Text = HotkeyFormatter.Format(_localValue)
        ' This is a live check with the flag False. Save is enabled only when it returns Nothing.
        Dim err = _check(_value, _localValue, False)
        _save.Enabled = err Is Nothing
        _status.ForeColor = If(err Is Nothing, Drawing.Color.LightGreen, Drawing.Color.LightCoral)
        ' If(err, ...) shows the error when there is one and the default hint otherwise.
        _status.Text = If(err, "Available. Save to apply. Local shortcuts are checked against slot assignments and are not registered with Windows.")
    End Sub
End Class

''' <summary>
''' Holds only shared members; the private constructor stops anyone from creating an instance.
''' </summary>
Public NotInheritable Class HotkeyFormatter
    Private Sub New()
    End Sub

    ' Renders a Keys value as e.g. "Ctrl+Shift+F5", suitable for UI display.
    Public Shared Function Format(value As Keys) As String
        ' An unassigned key is shown as "None" rather than as an empty string.
        If value = Keys.None Then Return "None"
        Dim parts As New List(Of String)
        ' Modifiers always appear in the order Ctrl, Alt, Shift, whatever order they were pressed
        ' in.
        If (value And Keys.Control) <> 0 Then parts.Add("Ctrl")
        If (value And Keys.Alt) <> 0 Then parts.Add("Alt")
        If (value And Keys.Shift) <> 0 Then parts.Add("Shift")
        Dim key = value And Keys.KeyCode
        Dim name = key.ToString()
        ' Digit keys would otherwise show as D0 to D9, so this takes the offset from D0 instead:
        ' D5 becomes "5" and NumPad5 becomes "Num5".
        If key >= Keys.D0 AndAlso key <= Keys.D9 Then name = (key - Keys.D0).ToString(Globalization.CultureInfo.InvariantCulture)
        If key >= Keys.NumPad0 AndAlso key <= Keys.NumPad9 Then name = "Num" & (key - Keys.NumPad0).ToString(Globalization.CultureInfo.InvariantCulture)
        ' These keys share values with alias names in the Keys enum (Return/Enter, Prior/PageUp,
        ' Next/PageDown, Capital/CapsLock, Snapshot/PrintScreen), so ToString could return either
        ' one. This fixes a single label for each.
        Select Case key
            Case Keys.Return
                name = "Enter"
            Case Keys.Escape
                name = "Esc"
            Case Keys.Back
                name = "Backspace"
            Case Keys.Prior
                name = "PageUp"
            Case Keys.Next
                name = "PageDown"
            Case Keys.Capital
                name = "CapsLock"
            Case Keys.Snapshot
                name = "PrintScreen"
        End Select
        parts.Add(name)
        Return String.Join("+", parts)
    End Function

End Class

''' <summary>
''' Edits the total number of plays and the pause between plays. After an OK result the caller reads
''' PlayCount and PauseSeconds.
''' </summary>
Public Class AutoRepeatDialog
    Inherits DarkDialogForm

    ''' <summary>
    ''' The count allows 1 to 999 plays, counting the first play, and the pause allows 0 to 3600
    ''' seconds.
    ''' </summary>
    Private ReadOnly _count As New NumericUpDown() With {.Minimum = 1, .Maximum = 999, .Dock = DockStyle.Fill}
    Private ReadOnly _pause As New NumericUpDown() With {.Minimum = 0, .Maximum = 3600, .Dock = DockStyle.Fill}

    Public ReadOnly Property PlayCount As Integer
        Get
            Return CInt(_count.Value)
        End Get
    End Property

    Public ReadOnly Property PauseSeconds As Integer
        Get
            Return CInt(_pause.Value)
        End Get
    End Property

    Public Sub New(count As Integer, pause As Integer)
        Text = "Configure auto-repeat"
        Font = New Drawing.Font("Segoe UI", 9.0F)
        ClientSize = New Drawing.Size(410, 195)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ' Setting a NumericUpDown value outside its range throws, so incoming values are clamped
        ' first. A count of 0 shows as 1 and a pause of 5000 shows as 3600.
        _count.Value = Math.Max(1, Math.Min(999, count))
        _pause.Value = Math.Max(0, Math.Min(3600, pause))

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .Padding = New Padding(14), .ColumnCount = 2, .RowCount = 4}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 70))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        layout.Controls.Add(New Label() With {.Text = "Total plays (including first play)", .Dock = DockStyle.Fill}, 0, 0)
        layout.Controls.Add(_count, 1, 0)
        layout.Controls.Add(New Label() With {.Text = "Pause between plays (seconds)", .Dock = DockStyle.Fill}, 0, 1)
        layout.Controls.Add(_pause, 1, 1)
        Dim note As New Label() With {.Text = "The radio returns to receive during each pause. Click the slot or repeat icon again to stop.", .Dock = DockStyle.Fill}
        layout.Controls.Add(note, 0, 2)
        layout.SetColumnSpan(note, 2)
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
        Dim cancel As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        Dim ok As New Button() With {.Text = "Save", .DialogResult = DialogResult.OK, .AutoSize = True}
        buttons.Controls.Add(cancel)
        buttons.Controls.Add(ok)
        layout.Controls.Add(buttons, 0, 3)
        layout.SetColumnSpan(buttons, 2)
        Controls.Add(layout)
        ' Enter acts as Save and Esc as Cancel. Both buttons carry a DialogResult, so either one
        ' closes the form without any click handler.
        AcceptButton = ok
        CancelButton = cancel
    End Sub

End Class
