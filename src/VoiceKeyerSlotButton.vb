' A button for one voice keyer slot. State picks the background color and the text: the idle
' caption, or a square while recording or playing. The bold font is shrunk until that text fits.
' When allowed and large enough, the button also draws a hotkey caption and a recolored repeat
' icon in a top row, and a left click on the icon raises RepeatClicked instead of Click. A
' non-negative RepeatPauseRemaining overlays "Pause" with a progress bar. Resizing or toggling
' DetailsAllowed recomputes the padding, drops any pending icon click and refits the font.
Imports System.ComponentModel
Imports System.Drawing.Imaging

''' <summary>
''' Minimaler Button mit direkter State-Verwaltung statt Boolean-Flags.
''' Keine Timer mehr, kein Flackern, kein Click-Event in Active/Inactive.
''' </summary>
Public Class VoiceKeyerSlotButton
    Inherits Button

    Private _slotIndex As Integer
    Private _state As SlotState = SlotState.Idle
    Private _idleText As String = ""
    ''' <summary>
    ''' Set on mouse down over the icon and read by OnClick. It is cleared on mouse up and on any
    ''' layout change.
    ''' </summary>
    Private _repeatClick As Boolean
    Private _repeatActive As Boolean
    Private _repeatConfigured As Boolean
    ''' <summary>
    ''' -1 means no pause overlay. Otherwise the value is a fraction from 0 to 1.
    ''' </summary>
    Private _repeatPauseRemaining As Single = -1
    Private _hotkeyCaption As String = ""
    Private _detailsAllowed As Boolean = True

    <Browsable(False)> Public Property DetailsAllowed As Boolean
        Get
            Return _detailsAllowed
        End Get
        Set(ByVal value As Boolean)
            If _detailsAllowed = value Then Return
            _detailsAllowed = value
            UpdateSlotLayout()
        End Set
    End Property

    Friend ReadOnly Property HasRoomForDetails As Boolean
        Get
            Dim dpi As Integer
            Using g = CreateGraphics()
                dpi = CInt(g.DpiX)
            End Using
            ' Needs at least 72×54 pixels at 96 DPI, scaled by the actual DPI. At 144 DPI that
            ' becomes 108×81.
            Return ClientSize.Width * 96 >= 72 * dpi AndAlso ClientSize.Height * 96 >= 54 * dpi
        End Get
    End Property

    <Browsable(False)> Public Property HotkeyCaption As String
        Get
            Return _hotkeyCaption
        End Get
        Set(ByVal value As String)
            If _hotkeyCaption = value Then Return
            _hotkeyCaption = value
            Invalidate()
        End Set
    End Property

    <Browsable(False)> Public Property RepeatPauseRemaining As Single
        Get
            Return _repeatPauseRemaining
        End Get
        Set(ByVal value As Single)
            ' Any negative value collapses to -1 and values above 1 clamp to 1. For example, -0.3
            ' becomes -1 and 1.7 becomes 1.
            _repeatPauseRemaining = If(value < 0, -1, Math.Min(1, value))
            Invalidate()
        End Set
    End Property

    <Browsable(False)> Public Property RepeatConfigured As Boolean
        Get
            Return _repeatConfigured
        End Get
        Set(ByVal value As Boolean)
            _repeatConfigured = value
            Invalidate()
        End Set
    End Property

    Public Event RepeatClicked As EventHandler

    <Browsable(False)> Public Property RepeatActive As Boolean
        Get
            Return _repeatActive
        End Get
        Set(ByVal value As Boolean)
            _repeatActive = value
            Invalidate()
        End Set
    End Property

    Private ReadOnly Property RepeatBounds As Rectangle
        Get
            ' An 18-pixel square, 4 pixels in from the right edge. At width 100 its left edge is x
            ' 78.
            Return New Rectangle(Math.Max(0, ClientSize.Width - 22), 3, 18, 18)
        End Get
    End Property

    Private ReadOnly Property ShowSlotDetails As Boolean
        Get
            Return DetailsAllowed AndAlso HasRoomForDetails
        End Get
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        If RepeatPauseRemaining >= 0 Then
            ' The background fill hides the base button's text under the overlay.
            Dim contentBounds = New Rectangle(2, 2, Math.Max(0, ClientSize.Width - 4), Math.Max(0, ClientSize.Height - 4))
            Using bg As New SolidBrush(Color.FromArgb(45, 45, 48))
                e.Graphics.FillRectangle(bg, contentBounds)
            End Using
            Dim pauseBounds = contentBounds
            If ShowSlotDetails Then
                ' Moves the label below the 20-pixel detail row so it does not overlap the hotkey
                ' caption or the icon.
                pauseBounds.Y += 20
                pauseBounds.Height = Math.Max(0, pauseBounds.Height - 20)
            End If
            TextRenderer.DrawText(e.Graphics, "Pause", Font, pauseBounds, Color.WhiteSmoke, TextFormatFlags.EndEllipsis Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            Dim progRect = New Rectangle(5, Math.Max(0, ClientSize.Height - 8), Math.Max(0, ClientSize.Width - 10), 4)
            e.Graphics.FillRectangle(Brushes.DimGray, progRect)
            ' The fill is proportional to the remaining fraction. At width 100 the bar is 90
            ' pixels wide, so 0.5 fills 45 pixels.
            e.Graphics.FillRectangle(Brushes.LightSkyBlue, progRect.X, progRect.Y, CInt(progRect.Width * RepeatPauseRemaining), progRect.Height)
        End If

        If Not ShowSlotDetails Then Return

        If Not String.IsNullOrEmpty(HotkeyCaption) Then
            Dim hotkeyBounds = New Rectangle(3, 3, Math.Max(0, RepeatBounds.Left - 5), 18)
            Dim hotkeyFontSize = 7.0F
            ' Sizes 7, 6.5 and 6 are tested in turn. If none fits, 5.5 is used untested and
            ' EndEllipsis trims the caption.
            While hotkeyFontSize > 5.5F
                Using testFont As New Font("Segoe UI", hotkeyFontSize, FontStyle.Regular)
                    If TextRenderer.MeasureText(e.Graphics, HotkeyCaption, testFont, Size.Empty,
                                                TextFormatFlags.NoPadding).Width <= hotkeyBounds.Width Then Exit While
                End Using
                hotkeyFontSize -= 0.5F
            End While
            Using hotkeyFont As New Font("Segoe UI", hotkeyFontSize, FontStyle.Regular)
                TextRenderer.DrawText(e.Graphics, HotkeyCaption, hotkeyFont, hotkeyBounds, Color.Silver,
                                      TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            End Using
        End If

        ' Active takes priority over configured, and gray is the fallback.
        Dim recolor = If(RepeatActive, Color.LimeGreen, If(RepeatConfigured, Color.LightSkyBlue, Color.Gray))
        ' The R, G and B rows are zero, alpha is kept, and the last row adds the target color.
        ' Every pixel becomes that solid color with its own alpha, so the bitmap acts as a shape
        ' mask.
        Dim recolorMatrix As New ColorMatrix(New Single()() {New Single(4) {}, New Single(4) {}, New Single(4) {}, New Single() {0, 0, 0, 1, 0},
                                             New Single() {recolor.R / 255.0F, recolor.G / 255.0F, recolor.B / 255.0F, 0, 1}})
        ' Each read of the resource makes a new bitmap, so it is disposed after drawing.
        Using attributes = New ImageAttributes(), bmp = My.Resources.AutoRepeat
            attributes.SetColorMatrix(recolorMatrix)
            e.Graphics.DrawImage(bmp, RepeatBounds, 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, attributes)
        End Using
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' Only counts while details are shown, because the icon is only drawn then.
        _repeatClick = ShowSlotDetails AndAlso e.Button = MouseButtons.Left AndAlso RepeatBounds.Contains(e.Location)
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        ' MyBase.OnMouseUp must run first because the base Button raises Click from there.
        ' Clearing the flag earlier would turn an icon click into a normal Click.
        MyBase.OnMouseUp(e)
        _repeatClick = False
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        ' Keyboard activation reaches here with the flag False, so it always raises the normal
        ' Click.
        If _repeatClick Then
            RaiseEvent RepeatClicked(Me, EventArgs.Empty)
        Else
            MyBase.OnClick(e)
        End If
    End Sub

    <Browsable(True)> Public Property SlotIndex As Integer
        Get
            Return _slotIndex
        End Get
        Set(ByVal value As Integer)
            _slotIndex = value
        End Set
    End Property

    <Browsable(False)> Public Property State As SlotState
        Get
            Return _state
        End Get
        Set(value As SlotState)
            If _state = value Then Return
            _state = value
            UpdateVisualState()
        End Set
    End Property

    Public Sub SetIdleText(ByVal text As String)
        _idleText = text
        ' In other states the text is only stored, and UpdateVisualState shows it when the state
        ' returns to Idle.
        If _state = SlotState.Idle Then Me.Text = text
        AdjustFontSize()
    End Sub

    Private Sub UpdateVisualState()
        ' A state outside these four cases leaves the color and text as they were.
        Select Case _state
            Case SlotState.Idle
                BackColor = Color.FromArgb(45, 45, 48)
                Text = _idleText
            Case SlotState.Recording
                BackColor = Color.Red
                Text = "■"
            Case SlotState.TxPlaying
                BackColor = Color.DarkGreen
                Text = "■"
            Case SlotState.PcPlaying
                BackColor = Color.DarkBlue
                Text = "■"
        End Select
        AdjustFontSize()
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        UpdateSlotLayout()
    End Sub

    Private Sub UpdateSlotLayout()
        ' A top padding of 22 keeps the base text below the icon row, which spans y 3 to 21.
        Padding = If(ShowSlotDetails, New Padding(2, 22, 2, 2), New Padding(2))
        _repeatClick = False
        AdjustFontSize()
        Invalidate()
    End Sub

    Friend Sub AdjustFontSize()
        If Width <= 0 OrElse Height <= 0 Then Return

        ' The preferred size is 20% of the width, clamped to 8–26. Width 60 gives 12, width 200
        ' gives 26 and width 30 gives 8.
        Dim preferredSize As Single = Width * 0.2F
        If preferredSize > 26 Then preferredSize = 26
        If preferredSize < 8 Then preferredSize = 8

        Dim minSize As Single = 8.0F
        ' Text that does not fit even at the minimum size gets the minimum size.
        Dim bestFit As Single = minSize

        Dim testSize As Single = preferredSize
        While testSize >= minSize
            Using testFont As New Font("Segoe UI", testSize, FontStyle.Bold)
                Dim maxTextWidth = Math.Max(1, ClientSize.Width - Padding.Horizontal - 8)
                Dim maxTextHeight = Math.Max(1, ClientSize.Height - Padding.Vertical - 6)
                ' Short text on one line is measured unbounded. Longer text or text with line
                ' breaks wraps at maxTextWidth, and then its wrapped height decides the fit.
                Dim singleLine = Me.Text.Length <= 12 AndAlso Not Me.Text.Contains(Environment.NewLine)
                Dim flags As TextFormatFlags = If(singleLine, TextFormatFlags.SingleLine, TextFormatFlags.WordBreak)
                Dim proposedSize = If(singleLine, New Size(Integer.MaxValue, Integer.MaxValue), New Size(maxTextWidth, Integer.MaxValue))
                Dim measuredSize = TextRenderer.MeasureText(Me.Text, testFont, proposedSize, flags)
                If measuredSize.Width <= maxTextWidth AndAlso measuredSize.Height <= maxTextHeight Then
                    bestFit = testSize
                    Exit While
                End If
            End Using
            testSize -= 0.5F
        End While

        ' The font is only replaced on a real change, because every assignment creates a new Font
        ' and restyles the control.
        If Math.Abs(Me.Font.Size - bestFit) > 0.1F Then
            Me.Font = New Font("Segoe UI", bestFit, FontStyle.Bold)
        End If
    End Sub
End Class
