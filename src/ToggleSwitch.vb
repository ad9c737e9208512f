''' <summary>
''' An on/off switch: a CheckBox that paints a rounded track and a round knob instead of the box.
''' The knob sits right while Checked; a click toggles it as on any CheckBox.
''' </summary>
Public Class ToggleSwitch
    Inherits CheckBox

    Public Property TrackOnColor As Color = Color.SteelBlue
    Public Property TrackOffColor As Color = Color.DimGray
    Public Property KnobColor As Color = Color.White
    Public Property BorderColor As Color = Color.Black
    Public Property BorderThickness As Integer = 0

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.Clear(BackColor)

        Dim track As New Rectangle(1, 1, ClientSize.Width - 3, ClientSize.Height - 3)
        Dim diameter = track.Height
        Using path As New Drawing2D.GraphicsPath()
            path.AddArc(track.X, track.Y, diameter, diameter, 90, 180)
            path.AddArc(track.Right - diameter, track.Y, diameter, diameter, 270, 180)
            path.CloseFigure()
            Using brush As New SolidBrush(If(Checked, TrackOnColor, TrackOffColor))
                g.FillPath(brush, path)
            End Using
            If BorderThickness > 0 Then
                Using pen As New Pen(BorderColor, BorderThickness)
                    g.DrawPath(pen, path)
                End Using
            End If
        End Using

        Dim knob As New Rectangle(If(Checked, track.Right - diameter, track.X), track.Y, diameter, diameter)
        knob.Inflate(-2, -2)
        Using brush As New SolidBrush(KnobColor)
            g.FillEllipse(brush, knob)
        End Using
    End Sub
End Class
