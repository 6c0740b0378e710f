Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>画面全体の暗い配色・フォントと、部品に色を付ける共通の処理。</summary>
Friend Module Theme

    ''' <summary>
    ''' Palette used by the styling helpers below and by ToolButton. Each hex string is parsed once,
    ''' when the module is first used, so the colours stay fixed for the whole run.
    ''' </summary>
    Friend ReadOnly BgColor As Color = ColorTranslator.FromHtml("#1B1F22")
    Friend ReadOnly PanelColor As Color = ColorTranslator.FromHtml("#22272B")
    Friend ReadOnly RaisedColor As Color = ColorTranslator.FromHtml("#2C3237")
    Friend ReadOnly BorderColor As Color = ColorTranslator.FromHtml("#3A4147")
    Friend ReadOnly TextColor As Color = ColorTranslator.FromHtml("#E6E8EA")
    Friend ReadOnly DimColor As Color = ColorTranslator.FromHtml("#8B9297")
    Friend ReadOnly FaintColor As Color = ColorTranslator.FromHtml("#6F767B")
    Friend ReadOnly AccentColor As Color = ColorTranslator.FromHtml("#F28A2E")
    Friend ReadOnly AmberColor As Color = ColorTranslator.FromHtml("#F2C14E")
    Friend ReadOnly RedColor As Color = ColorTranslator.FromHtml("#E5534B")
    Friend ReadOnly BlueColor As Color = ColorTranslator.FromHtml("#4C9AFF")

    ' Windows has the first names; elsewhere (Mono) the first installed one, else the generic family.
    Private ReadOnly UiFamily As String = FirstInstalled(FontFamily.GenericSansSerif,
        "Yu Gothic UI", "Meiryo UI", "Meiryo", "Noto Sans CJK JP", "IPAexGothic", "IPAGothic")
    ''' <summary>
    ''' Used only for CountdownFont and MonoFont. If none of the listed families is installed, this
    ''' holds the name of the system's generic monospace family.
    ''' </summary>
    Private ReadOnly MonoFamily As String = FirstInstalled(FontFamily.GenericMonospace,
        "Consolas", "MS Gothic", "Noto Sans Mono CJK JP", "DejaVu Sans Mono")

    ''' <summary>
    ''' These fonts are created once and shared by every control that is given one, so they are
    ''' never disposed here. The sizes are in points, which is the Font constructor's default unit.
    ''' </summary>
    Friend ReadOnly UiFont As New Font(UiFamily, 9.75F)
    Friend ReadOnly UiFontBold As New Font(UiFamily, 9.75F, FontStyle.Bold)
    Friend ReadOnly SmallFont As New Font(UiFamily, 8.25F)
    Friend ReadOnly HeadingFont As New Font(UiFamily, 14.0F, FontStyle.Bold)
    Friend ReadOnly TitleFont As New Font(UiFamily, 15.0F, FontStyle.Bold)
    Friend ReadOnly CountdownFont As New Font(MonoFamily, 15.0F, FontStyle.Bold)
    Friend ReadOnly MonoFont As New Font(MonoFamily, 10.0F)

    ''' <summary>車番 1〜9 の地色（白・黒・赤・青・黄・緑・橙・桃・紫）と、その上で読める文字色。</summary>
    Private ReadOnly CarColors As (Back As String, Fore As String)() = {
        ("#FFFFFF", "#111111"), ("#1A1A1A", "#FFFFFF"), ("#E0322E", "#FFFFFF"),
        ("#2B6FD6", "#FFFFFF"), ("#F5D726", "#111111"), ("#2E9E4F", "#FFFFFF"),
        ("#F08C21", "#111111"), ("#F4A6C0", "#111111"), ("#8A4FBF", "#FFFFFF")}

    ''' <summary>場ごとの色。隣り合う場コードが違う色になるよう順に割り当てる。</summary>
    Private ReadOnly VenueColors As Color() = {
        "#F28A2E", "#4C9AFF", "#3FB950", "#E5534B", "#B083F0",
        "#F2C14E", "#39C5CF", "#F47EB5", "#8DC26F", "#D9A066"}.Select(Function(h) ColorTranslator.FromHtml(h)).ToArray()

    ''' <summary>
    ''' Builds a case-insensitive set of installed family names. It then returns the first name in
    ''' the argument order that is in the set, or the fallback's name if none is. For example, if
    ''' only "Meiryo" and "IPAGothic" are installed, the UI list gives "Meiryo", because the list
    ''' order decides the winner. The installed collection is disposed, but the returned name is
    ''' kept.
    ''' </summary>
    Private Function FirstInstalled(fallback As FontFamily, ParamArray names As String()) As String
        Using fonts As New InstalledFontCollection()
            Dim installed = New HashSet(Of String)(fonts.Families.Select(Function(f) f.Name), StringComparer.OrdinalIgnoreCase)
            Return If(names.FirstOrDefault(Function(n) installed.Contains(n)), fallback.Name)
        End Using
    End Function

    ''' <summary>
    ''' BackColor, ForeColor and Font are ambient properties in WinForms. Child controls that leave
    ''' them unset take the form's values, so this one call also colours most plain labels and
    ''' panels.
    ''' </summary>
    Friend Sub StyleForm(f As Form)
        f.BackColor = BgColor
        f.ForeColor = TextColor
        f.Font = UiFont
    End Sub

    ''' <summary>平らなボタンにする。accent を渡すとその色で塗った目立つボタン（Color.Empty は通常のボタン）。</summary>
    Friend Sub StyleButton(b As Button, Optional accent As Color = Nothing)
        b.FlatStyle = FlatStyle.Flat
        ' With this left True, the visual-style background would be used instead of the BackColor
        ' set below.
        b.UseVisualStyleBackColor = False
        b.Cursor = Cursors.Hand
        b.FlatAppearance.BorderSize = 1
        ' The Optional default Nothing gives Color.Empty, so calling without an accent takes this
        ' plain branch. A plain button lightens toward the text colour by 8% on hover and 16% on
        ' press. An accent button lightens 15% toward white on hover and darkens 15% toward black
        ' on press, and draws its text in the background colour for contrast.
        If accent.IsEmpty Then
            b.BackColor = RaisedColor
            b.ForeColor = TextColor
            b.FlatAppearance.BorderColor = BorderColor
            b.FlatAppearance.MouseOverBackColor = Blend(RaisedColor, TextColor, 0.08)
            b.FlatAppearance.MouseDownBackColor = Blend(RaisedColor, TextColor, 0.16)
        Else
            b.BackColor = accent
            b.ForeColor = BgColor
            b.FlatAppearance.BorderColor = accent
            b.FlatAppearance.MouseOverBackColor = Blend(accent, Color.White, 0.15)
            b.FlatAppearance.MouseDownBackColor = Blend(accent, Color.Black, 0.15)
        End If
    End Sub

    Friend Sub StyleTextBox(t As TextBox)
        ' FixedSingle draws a flat one-pixel border, which suits the dark panel colour better than
        ' the sunken 3-D default.
        t.BackColor = PanelColor
        t.ForeColor = TextColor
        t.BorderStyle = BorderStyle.FixedSingle
    End Sub

    Friend Sub StyleGrid(g As DataGridView)
        g.BackgroundColor = PanelColor
        g.BorderStyle = BorderStyle.None
        g.GridColor = BorderColor
        ' While header visual styles are on, the grid draws headers with the system look and
        ' ignores the header cell styles set below, so this must stay False.
        g.EnableHeadersVisualStyles = False
        g.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        g.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
        g.RowHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
        g.DefaultCellStyle.BackColor = PanelColor
        g.DefaultCellStyle.ForeColor = TextColor
        ' Selected cells get 30% of the blue mixed into the panel colour, and the text colour is
        ' kept.
        g.DefaultCellStyle.SelectionBackColor = Blend(PanelColor, BlueColor, 0.3)
        g.DefaultCellStyle.SelectionForeColor = TextColor
        g.DefaultCellStyle.Font = UiFont
        g.ColumnHeadersDefaultCellStyle.BackColor = RaisedColor
        g.ColumnHeadersDefaultCellStyle.ForeColor = DimColor
        ' The header's selection colours match its normal colours, so a selected column's header
        ' looks the same as the others.
        g.ColumnHeadersDefaultCellStyle.SelectionBackColor = RaisedColor
        g.ColumnHeadersDefaultCellStyle.SelectionForeColor = DimColor
        g.ColumnHeadersDefaultCellStyle.Font = SmallFont
        g.RowHeadersDefaultCellStyle.BackColor = RaisedColor
        g.RowHeadersDefaultCellStyle.ForeColor = DimColor
    End Sub

    Friend Function CreateMenu() As ContextMenuStrip
        ' MenuColors supplies the dark colours that the professional renderer draws with.
        ' ShowImageMargin False removes the empty icon column on the left. The caller owns the
        ' returned menu.
        Return New ContextMenuStrip() With {
            .Renderer = New ToolStripProfessionalRenderer(New MenuColors()),
            .BackColor = PanelColor, .ForeColor = TextColor, .Font = UiFont, .ShowImageMargin = False}
    End Function

    ''' <summary>メニューに1行足す。onClick が Nothing なら押しても何もしない（説明の行）。shortcutText は右寄せの補足。</summary>
    Friend Sub AddMenuItem(menu As ContextMenuStrip, text As String, onClick As Action, shortcutText As String, enabled As Boolean)
        ' ShortcutKeyDisplayString only shows the text. It does not bind any key. Disabled rows
        ' are drawn in DimColor.
        Dim item As New ToolStripMenuItem(text) With {
            .ShortcutKeyDisplayString = shortcutText, .Enabled = enabled,
            .ForeColor = If(enabled, TextColor, DimColor)}
        ' The handler discards sender and args and just calls the Action. When onClick is Nothing,
        ' no handler is attached.
        If onClick IsNot Nothing Then AddHandler item.Click, Sub(s, e) onClick()
        menu.Items.Add(item)
    End Sub

    ''' <summary>Control.DoubleBuffered は Protected なので、リフレクションで立てる。</summary>
    Friend Sub EnableDoubleBuffer(c As Control)
        ' The property is looked up with Instance and NonPublic flags, because DoubleBuffered is
        ' protected on Control. Setting it through Control's own PropertyInfo works for any
        ' derived control.
        GetType(Control).GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(c, True, Nothing)
    End Sub

    ''' <summary>
    ''' The returned HRESULT is not checked by the caller. Passing Nothing for subIdList sends a
    ''' null pointer.
    ''' </summary>
    <DllImport("uxtheme.dll", CharSet:=CharSet.Unicode)>
    Private Function SetWindowTheme(hWnd As IntPtr, subAppName As String, subIdList As String) As Integer
    End Function

    ''' <summary>Windows のスクロールバーを暗い見た目にする（子のスクロールバーも）。Windows 以外では何もしない。</summary>
    Friend Sub UseDarkScrollbars(c As Control)
        ' Mono draws its own scroll bars even on Windows, so uxtheme has nothing to change there.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT OrElse Type.GetType("Mono.Runtime") IsNot Nothing Then Return
        ' Reading Handle creates the window if it does not exist yet. Only direct children are
        ' themed. Grandchildren, and controls added after this call, keep the default scroll bars.
        SetWindowTheme(c.Handle, "DarkMode_Explorer", Nothing)
        For Each child As Control In c.Controls
            SetWindowTheme(child.Handle, "DarkMode_Explorer", Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Math.Abs and Mod map any code into indexes 0 to 9. For example, place code 23 gives index 3,
    ''' which is "#E5534B". Codes that differ by 10 share a colour.
    ''' </summary>
    Friend Function VenueColor(placeCode As Integer) As Color
        Return VenueColors(Math.Abs(placeCode) Mod VenueColors.Length)
    End Function

    Friend Function CarBack(car As Integer) As Color
        ' Car numbers outside 1 to 9, such as 0 or 10, get DimColor. For example, car 3 reads
        ' index 2, which gives a red back, and CarFore pairs it with white text.
        Return If(car >= 1 AndAlso car <= 9, ColorTranslator.FromHtml(CarColors(car - 1).Back), DimColor)
    End Function

    Friend Function CarFore(car As Integer) As Color
        ' Out-of-range cars get the dark background colour as text, which is readable on the
        ' DimColor chip that CarBack gives them.
        Return If(car >= 1 AndAlso car <= 9, ColorTranslator.FromHtml(CarColors(car - 1).Fore), BgColor)
    End Function

    ''' <summary>車番の色の角丸の札を描く。黒の札も暗い背景から見えるよう縁を付ける。</summary>
    Friend Sub DrawCarChip(g As Graphics, car As Integer, rect As RectangleF, font As Font)
        ' The border is the chip colour moved 35% toward the text colour. A black chip gets a
        ' lighter grey edge that stands out on the dark background, and a white chip gets a light
        ' grey edge. The path and the GDI objects are disposed when the block ends.
        Using path = RoundedRect(rect, 4), brush As New SolidBrush(CarBack(car)), pen As New Pen(Blend(CarBack(car), TextColor, 0.35))
            g.FillPath(brush, path)
            g.DrawPath(pen, path)
        End Using
        ' The float rectangle is rounded to whole pixels for TextRenderer. NoPadding keeps a
        ' single digit centred even in a small chip.
        TextRenderer.DrawText(g, car.ToString(), font, Rectangle.Round(rect), CarFore(car),
            TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine)
    End Sub

    ''' <summary>a に b を amount（0〜1）の割合で混ぜた色。</summary>
    Friend Function Blend(a As Color, b As Color, amount As Double) As Color
        ' Amount is clamped to the range 0 to 1, and alpha is dropped, so the result is always
        ' opaque. For example, Blend(RaisedColor, TextColor, 0.08) computes red as 44 + (230 − 44)
        ' × 0.08 = 58.88, which rounds to 59. Green and blue work the same way, giving (59, 65,
        ' 69).
        Dim t = Math.Max(0.0, Math.Min(1.0, amount))
        Return Color.FromArgb(CInt(a.R + (CInt(b.R) - a.R) * t), CInt(a.G + (CInt(b.G) - a.G) * t), CInt(a.B + (CInt(b.B) - a.B) * t))
    End Function

    ''' <summary>締切までの残り時間。「あと 4:59」「あと 1:05:30」、過ぎていれば「締切済み」。</summary>
    Friend Function FormatRemaining(remaining As TimeSpan) As String
        ' Zero counts as already closed. The hour form floors TotalHours rather than using Hours,
        ' so 65.5 minutes gives "1:05:30" and 25 hours gives "25:00:00". Fractions of a second are
        ' dropped, so 4 minutes 59.9 seconds shows as "4:59".
        If remaining <= TimeSpan.Zero Then Return "締切済み"
        Return "あと " & If(remaining.TotalHours >= 1,
            $"{CInt(Math.Floor(remaining.TotalHours))}:{remaining:mm\:ss}", $"{remaining.Minutes}:{remaining:ss}")
    End Function

    ''' <summary>残り時間の色。60 秒以下は赤、300 秒以下は黄、それより前は通常、締切後は薄い色。</summary>
    Friend Function RemainingColor(remaining As TimeSpan) As Color
        ' Both limits are inclusive. Exactly 60 seconds is red, 61 to 300 seconds is amber, and
        ' 301 seconds or more is normal.
        If remaining <= TimeSpan.Zero Then Return FaintColor
        If remaining.TotalSeconds <= 60 Then Return RedColor
        If remaining.TotalSeconds <= 300 Then Return AmberColor
        Return TextColor
    End Function

    Friend Function RoundedRect(rect As RectangleF, radius As Single) As GraphicsPath
        ' The caller owns the returned path and must dispose it, as DrawCarChip does.
        Return RoundShape.RoundedPath(rect, radius)
    End Function

    ''' <summary>暗いメニューの色。</summary>
    Private NotInheritable Class MenuColors : Inherits ProfessionalColorTable
        ''' <summary>
        ''' Only these six entries are overridden. Every other entry keeps the base
        ''' ProfessionalColorTable value.
        ''' </summary>
        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return PanelColor
            End Get
        End Property
        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return BorderColor
            End Get
        End Property
        ''' <summary>
        ''' A hovered item is filled with RaisedColor and outlined in the accent colour.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return AccentColor
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return RaisedColor
            End Get
        End Property
        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                Return BorderColor
            End Get
        End Property
        ''' <summary>
        ''' The light half of the separator matches the menu background, so only the dark
        ''' BorderColor line shows.
        ''' </summary>
        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                Return PanelColor
            End Get
        End Property
    End Class

End Module
