''' <summary>
''' 上部ツールバーの角丸ボタン。Primary はアクセント色で塗り、View は浮き出し、Quiet は帯の色のまま控えめに描く。
''' 高さは隣の StatusPill と同じ 34 px、幅は文字に合わせる。
''' </summary>
Friend NotInheritable Class ToolButton : Inherits Button

    ''' <summary>
    ''' The kind is fixed when the button is built. _hover is set True on mouse enter and False on
    ''' mouse leave, and OnPaint reads it.
    ''' </summary>
    Private ReadOnly _kind As ToolButtonKind
    Private _hover As Boolean

    Public Sub New(kind As ToolButtonKind, caption As String)
        _kind = kind
        ' UserPaint and AllPaintingInWmPaint hand all drawing to OnPaint. ResizeRedraw repaints
        ' the button whenever its size changes.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Text = caption
        ' The font is set before the width is measured, so Primary captions are measured in bold.
        Font = If(kind = ToolButtonKind.Primary, Theme.UiFontBold, Theme.UiFont)
        Cursor = Cursors.Hand
        TabStop = False
        ' The width is the caption width plus 12, but never less than 44. For example, a caption
        ' 60 px wide gives a 72 × 34 button.
        Size = New Size(Math.Max(44, TextRenderer.MeasureText(caption, Font).Width + 12), 34)
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        _hover = True
        ' The button is repainted so the hover colours show at once.
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _hover = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ' As in StatusPill, the corners outside the rounded shape take the parent's colour.
        g.Clear(If(Parent Is Nothing, Theme.PanelColor, Parent.BackColor))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim back As Color, fore As Color, border As Color
        Select Case _kind
            Case ToolButtonKind.Primary
                back = Theme.AccentColor
                fore = Theme.BgColor
                border = Theme.AccentColor
            Case ToolButtonKind.View
                back = Theme.RaisedColor
                fore = Theme.TextColor
                border = Theme.BorderColor
            Case Else
                back = If(_hover, Theme.RaisedColor, Theme.PanelColor)
                fore = If(_hover, Theme.TextColor, Theme.DimColor)
                border = Theme.BorderColor
        End Select
        ' A disabled button only greys its text and keeps its kind's fill. Hover lightening
        ' applies only to Primary and View buttons. Quiet buttons already switched their colours
        ' in the Select above, and disabled buttons are not lightened.
        If Not Enabled Then
            fore = Theme.FaintColor
        ElseIf _hover AndAlso _kind <> ToolButtonKind.Quiet Then
            back = Theme.Blend(back, Color.White, 0.12)
        End If

        ' The half-pixel inset keeps the one-pixel border inside the client area on every side.
        Using path = RoundShape.RoundedPath(New RectangleF(0.5F, 0.5F, Width - 1.0F, Height - 1.0F), 6.0F),
              brush As New SolidBrush(back), pen As New Pen(border)
            g.FillPath(brush, path)
            g.DrawPath(pen, path)
        End Using
        ' NoPrefix draws "&" as a literal character instead of turning it into a mnemonic
        ' underline.
        TextRenderer.DrawText(g, Text, Font, ClientRectangle, fore,
            TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix)
    End Sub

End Class
