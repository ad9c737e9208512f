''' <summary>
''' Shows the program's name and version and takes a donor's callsign and key. OK closes only for
''' a pair that DonationService accepts, with the callsign left in Tag.
''' </summary>
Public Class about
    Inherits DarkDialogForm

    Private ReadOnly _callsign As New TextBox With {.Dock = DockStyle.Fill}
    Private ReadOnly _key As New TextBox With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' Empty until OK is pressed with a callsign and key pair that is refused, and then shows the
    ''' refusal in red.
    ''' </summary>
    Private ReadOnly _status As New Label With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "About"
        Font = New Font("Segoe UI", 9.0!)
        ClientSize = New Size(390, 230)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False

        ' Two columns, a 90-pixel label column and the rest, over five rows. In a 390x230 client
        ' area with 14-pixel padding, the status row gets the 60 pixels left over: 202 − 40 − 32 −
        ' 32 − 38.
        Dim table = New TableLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(14), .ColumnCount = 2, .RowCount = 5}
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        table.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        ' The title spans both columns of the top row.
        Dim title = New Label With {.Text = Application.ProductName & " V " & Application.ProductVersion, .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 11.0!, FontStyle.Bold)}
        table.Controls.Add(title, 0, 0)
        table.SetColumnSpan(title, 2)
        table.Controls.Add(New Label With {.Text = "Callsign:", .Dock = DockStyle.Fill}, 0, 1)
        table.Controls.Add(_callsign, 1, 1)
        table.Controls.Add(New Label With {.Text = "Donor key:", .Dock = DockStyle.Fill}, 0, 2)
        table.Controls.Add(_key, 1, 2)
        table.Controls.Add(_status, 0, 3)
        table.SetColumnSpan(_status, 2)

        ' With RightToLeft flow the first control added sits rightmost, so Cancel ends up right of
        ' OK.
        Dim buttonRow = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
        ' Cancel closes the dialog through its DialogResult. OK has none, so only its click
        ' handler can close the dialog.
        Dim cancel = New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        Dim ok = New Button With {.Text = "OK", .AutoSize = True}
        AddHandler ok.Click, Sub()
                                 ' Both inputs are trimmed, and an empty callsign is refused
                                 ' without checking the key.
                                 Dim callsign = _callsign.Text.Trim()
                                 If callsign <> "" AndAlso New DonationService().ValidateKey(callsign, _key.Text.Trim(), Application.ProductName) Then
                                     ' The trimmed callsign, not the key, is what the caller reads
                                     ' back from Tag after OK.
                                     Tag = callsign
                                     ' Setting DialogResult closes the modal dialog. On the else
                                     ' branch it stays open for another try.
                                     DialogResult = DialogResult.OK
                                 Else
                                     _status.Text = "The key is not valid for this callsign."
                                     _status.ForeColor = Color.LightCoral
                                 End If
                             End Sub
        buttonRow.Controls.Add(cancel)
        buttonRow.Controls.Add(ok)
        table.Controls.Add(buttonRow, 0, 4)
        table.SetColumnSpan(buttonRow, 2)
        Controls.Add(table)
        ' Enter runs the same validation as clicking OK, and Esc cancels.
        AcceptButton = ok
        CancelButton = cancel
    End Sub
End Class
