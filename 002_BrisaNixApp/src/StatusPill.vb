' Paints a compact pill with a running/stopped badge on the left, followed by a caption and a
' value text in a caller-chosen color. SetRunning and SetInfo change state and repaint only when
' something actually differs. Each paint records where the badge ends in _badgeRight. OnMouseMove
' and OnMouseClick use that edge so the area to its right shows a hand cursor, and left clicks
' there raise InfoClicked.
Imports System.Drawing
Imports System.Windows.Forms

Friend NotInheritable Class StatusPill : Inherits Control

    ''' <summary>
    ''' These fonts and colors are shared across all instances.
    ''' </summary>
    Private Shared ReadOnly ValueFont As New Font("Consolas", 10.5F)
    Private Shared ReadOnly PillColor As Color = ColorTranslator.FromHtml("#1B1F22")
    Private Shared ReadOnly RunningColor As Color = ColorTranslator.FromHtml("#F28A2E")
    Private Shared ReadOnly RunningTextColor As Color = ColorTranslator.FromHtml("#1A0E04")
    Private Shared ReadOnly StoppedColor As Color = ColorTranslator.FromHtml("#262C30")
    Private Shared ReadOnly CaptionColor As Color = ColorTranslator.FromHtml("#8B9297")

    Public Event InfoClicked As EventHandler

    Private _running As Boolean
    Private _caption As String = "本日の開催"
    Private _balance As String = "確認中…"
    Private _balanceColor As Color = Theme.DimColor
    ''' <summary>
    ''' The hit-test boundary for the clickable area. It holds 90 until the first paint replaces it
    ''' with the measured badge edge plus 4.
    ''' </summary>
    Private _badgeRight As Integer = 90

    ''' <summary>
    ''' The default size is 252x34 with no outer margin.
    ''' </summary>
    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Size = New Size(252, 34)
        Margin = New Padding(0)
    End Sub

    Public Sub SetRunning(running As Boolean)
        ' Invalidating only when the value changes avoids repaints when the caller polls with the
        ' same state.
        If _running <> running Then
            _running = running
            Invalidate()
        End If
    End Sub

    Public Sub SetInfo(caption As String, text As String, color As Color)
        If _caption <> caption OrElse _balance <> text OrElse _balanceColor <> color Then
            _caption = caption
            _balance = text
            _balanceColor = color
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' The cursor is assigned only when it differs, so it is not reset on every mouse move.
        Dim c As Cursor = If(e.X >= _badgeRight, Cursors.Hand, Cursors.Default)
        If Cursor <> c Then Cursor = c
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        ' Only left clicks past the badge edge raise the event. Clicks on the badge itself are
        ' ignored.
        If e.Button = MouseButtons.Left AndAlso e.X >= _badgeRight Then
            RaiseEvent InfoClicked(Me, EventArgs.Empty)
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ' Clearing with the parent's background makes the pill's rounded corners blend into the
        ' surrounding area.
        g.Clear(If(Parent Is Nothing, Theme.PanelColor, Parent.BackColor))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' The half-pixel inset keeps the antialiased edge inside the control bounds.
        Using path = RoundShape.RoundedPath(New RectangleF(0.5F, 0.5F, Width - 1.0F, Height - 1.0F), 6.0F),
              brush As New SolidBrush(PillColor)
            g.FillPath(brush, path)
        End Using

        Dim textFlags As TextFormatFlags = TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or
                                      TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter

        Dim badge As String = If(_running, "●  監視中", "停止")
        ' The badge width is the measured label width plus 22 px of horizontal padding, so it
        ' changes between the two states.
        Dim badgeW As Integer = TextRenderer.MeasureText(badge, Theme.UiFontBold, New Size(Integer.MaxValue, Integer.MaxValue), textFlags).Width + 22
        Dim badgeRect As New RectangleF(4.0F, 4.0F, badgeW, Height - 8.0F)
        Using path = RoundShape.RoundedPath(badgeRect, 4.0F),
              brush As New SolidBrush(If(_running, RunningColor, StoppedColor))
            g.FillPath(brush, path)
        End Using
        TextRenderer.DrawText(g, badge, Theme.UiFontBold, Rectangle.Round(badgeRect),
                              If(_running, RunningTextColor, Theme.DimColor), textFlags Or TextFormatFlags.HorizontalCenter)
        ' This must run during paint because the badge width depends on the current label; the
        ' mouse handlers read the stored value.
        _badgeRight = CInt(badgeRect.Right) + 4

        ' The caption starts 10 px after the badge, and the value starts 6 px after the caption's
        ' measured width.
        Dim x As Integer = CInt(badgeRect.Right) + 10
        Dim captionWidth As Integer = TextRenderer.MeasureText(_caption, Theme.SmallFont, New Size(Integer.MaxValue, Integer.MaxValue), textFlags).Width
        TextRenderer.DrawText(g, _caption, Theme.SmallFont, New Rectangle(x, 0, captionWidth + 2, Height), CaptionColor, textFlags)
        x += captionWidth + 6

        ' The value area is kept at least 10 px wide, even when the caption uses up the pill's
        ' remaining width.
        TextRenderer.DrawText(g, _balance, ValueFont, New Rectangle(x, 0, Math.Max(10, Width - x - 4), Height), _balanceColor, textFlags)
    End Sub
End Class
