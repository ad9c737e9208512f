''' <summary>
''' Base form that gives dialogs a dark look. On load it walks the whole control tree and paints
''' every control dark gray with light text, with its own shades and flat borders for text boxes and
''' buttons. It then asks DWM for a dark title bar before the base OnLoad raises Load.
''' </summary>
Public Class DarkDialogForm
    Inherits Form

    Public Sub New()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' This runs before MyBase.OnLoad, so controls added in a subclass constructor are colored.
        ' Controls added later, in Load handlers or afterwards, keep their default colors.
        ApplyColors(Me)
        DarkModeHelper.UseImmersiveDarkMode(Handle, True)
        MyBase.OnLoad(e)
    End Sub

    Private Shared Sub ApplyColors(control As Control)
        control.BackColor = Color.FromArgb(45, 45, 48)
        control.ForeColor = Color.WhiteSmoke
        If TypeOf control Is TextBox Then
            control.BackColor = Color.FromArgb(64, 64, 64)
            CType(control, TextBox).BorderStyle = BorderStyle.FixedSingle
        ElseIf TypeOf control Is Button Then
            Dim b As Button = CType(control, Button)
            b.UseVisualStyleBackColor = False
            b.FlatStyle = FlatStyle.Flat
            b.BackColor = Color.FromArgb(64, 64, 64)
            b.FlatAppearance.BorderColor = Color.Gray
            b.FlatAppearance.MouseOverBackColor = Color.FromArgb(80, 80, 80)
        End If

        For Each ctrl As Control In control.Controls
            ApplyColors(ctrl)
        Next
    End Sub

End Class
