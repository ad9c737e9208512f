''' <summary>
''' Paints menu items in a dark scheme: a grey fill over each item's full bounds, lighter while the
''' item is selected, plus near-white text.
''' </summary>
Public Class DarkMenuRenderer
    Inherits ToolStripProfessionalRenderer

    Protected Overrides Sub OnRenderMenuItemBackground(ByVal e As ToolStripItemRenderEventArgs)
        Dim rc As New Rectangle(Point.Empty, e.Item.Size)

        If e.Item.Selected Then
            ' Hover-Farbe: Hellgrau
            Using b As New SolidBrush(Color.FromArgb(90, 90, 90))
                e.Graphics.FillRectangle(b, rc)
            End Using
        Else
            ' Standard-Hintergrund
            Using b As New SolidBrush(Color.FromArgb(64, 64, 64))
                e.Graphics.FillRectangle(b, rc)
            End Using
        End If
    End Sub

    Protected Overrides Sub OnRenderItemText(ByVal e As ToolStripItemTextRenderEventArgs)
        If e.Item.Selected Then
            e.TextColor = Color.White
        Else
            e.TextColor = Color.WhiteSmoke
        End If
        ' Only the text colour is changed here, and the base renderer still draws the text.
        MyBase.OnRenderItemText(e)
    End Sub
End Class
