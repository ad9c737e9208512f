''' <summary>
''' Modal dark dialog that asks for a new slot name, prefilled with the current one. The buttons'
''' DialogResult closes the form. AcceptButton maps Enter to Save and CancelButton maps Escape to
''' Cancel. Save is disabled while the text is empty or whitespace. SlotName reads the text box live
''' and does not trim it, so it holds the accepted name after an OK close.
''' </summary>
Public Class RenameSlotDialog
    Inherits DarkDialogForm

    Private ReadOnly _name As TextBox

    Public ReadOnly Property SlotName As String
        Get
            Return _name.Text
        End Get
    End Property

    Public Sub New(currentName As String)
        ' The text box is created first because SlotName and the TextChanged handler below both
        ' read it.
        _name = New TextBox With {.Dock = DockStyle.Fill}
        Text = "Rename Slot"
        Font = New Font("Segoe UI", 9.0!)
        ClientSize = New Size(390, 145)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False

        Dim table = New TableLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(14), .ColumnCount = 1, .RowCount = 3}
        With table
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        End With
        table.Controls.Add(New Label With {.Text = "Enter new name:", .Dock = DockStyle.Fill}, 0, 0)
        _name.Text = currentName
        table.Controls.Add(_name, 0, 1)

        ' With right-to-left flow, the first button added, Cancel, sits at the right edge and Save
        ' sits to its left.
        Dim buttonRow = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
        Dim cancel = New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        ' The initial state has to be computed here because the prefilled Text was set before the
        ' TextChanged handler is attached. Otherwise a blank current name would leave Save
        ' enabled.
        Dim save = New Button With {.Text = "Save", .DialogResult = DialogResult.OK, .AutoSize = True, .Enabled = Not String.IsNullOrWhiteSpace(currentName)}
        AddHandler _name.TextChanged, Sub() save.Enabled = Not String.IsNullOrWhiteSpace(_name.Text)
        buttonRow.Controls.Add(cancel)
        buttonRow.Controls.Add(save)
        table.Controls.Add(buttonRow, 0, 2)
        Controls.Add(table)
        AcceptButton = save
        CancelButton = cancel

        ' Focus is set in Shown because the text box can only take focus once the form is visible.
        ' Selecting all lets typing replace the old name.
        AddHandler Shown, Sub()
                              _name.Focus()
                              _name.SelectAll()
                          End Sub
    End Sub
End Class
