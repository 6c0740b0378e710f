' Paints one race as a strip: a top row with the predicted line groups as car chips, and below it
' one card per car number, up to nine. Each card can show a photo, the name, a rank badge,
' prefecture and graduation, a leg-type chip, a mark or absent label, the score, trait counts, win
' rates, the car's line position and a note. SetData stores a RaceInfo and a separate list of
' detailed entries, then repaints. OnPaint matches both sources by car number; the race entry wins
' for identity, while rank, score and stats come only from the detailed entry.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports BrisaNix.Core.Models

Friend NotInheritable Class RacerStrip : Inherits Control

    ''' <summary>
    ''' The photo width is also reserved once from the control width in CardWidth before the rest is
    ''' split into nine.
    ''' </summary>
    Private Const PhotoW As Integer = 40
    Private Const PhotoH As Integer = 48
    ''' <summary>
    ''' ShowsPhotos and DrawCard both compare against this threshold. Cards narrower than this get a
    ''' chip-only layout with no photo.
    ''' </summary>
    Private Const PhotoMinCardWidth As Integer = 150
    ''' <summary>
    ''' OnPaint sets each card's height to Height minus this row minus 4, and starts cards at y =
    ''' 32. At the default height of 164, cards are 130 px tall and end at y = 162.
    ''' </summary>
    Private Const LineRowHeight As Integer = 30
    Private Const CardGap As Integer = 5

    ''' <summary>
    ''' These fonts are shared across all instances and are never disposed.
    ''' </summary>
    Private Shared ReadOnly NameFont As New Font("Yu Gothic UI", 10.5F, FontStyle.Bold)
    Private Shared ReadOnly BadgeFont As New Font("Yu Gothic UI", 9.0F, FontStyle.Bold)
    Private Shared ReadOnly ScoreFont As New Font("Consolas", 12.0F, FontStyle.Bold)
    Private Shared ReadOnly MarkFont As New Font("Yu Gothic UI", 11.0F, FontStyle.Bold)

    ''' <summary>
    ''' The race supplies the line groups and the basic racer entries. While it is Nothing, the
    ''' control paints only its background.
    ''' </summary>
    Private _race As RaceInfo
    ''' <summary>
    ''' Detailed entries are matched to cards by car number. They are the only source of rank,
    ''' graduation, score and stat counts.
    ''' </summary>
    Private _card As IReadOnlyList(Of RacerEntry)

    ''' <summary>
    ''' This property is hidden from the designer. By default it returns Nothing, so each photo slot
    ''' falls back to a tinted placeholder.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property PhotoProvider As Func(Of String, Image) = Function(t) Nothing

    ''' <summary>
    ''' ResizeRedraw repaints the control on every resize, because card widths follow the control
    ''' width.
    ''' </summary>
    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        BackColor = Theme.BgColor
        ' The card height in OnPaint is derived from Height.
        Height = PreferredStripHeight
    End Sub

    Public Const PreferredStripHeight As Integer = 164

    ''' <summary>
    ''' Either argument may be Nothing. The call only stores the references and requests a repaint;
    ''' all merging happens at paint time.
    ''' </summary>
    Public Sub SetData(race As RaceInfo, card As IReadOnlyList(Of RacerEntry))
        _race = race
        _card = card
        Invalidate()
    End Sub

    Public ReadOnly Property ShowsPhotos As Boolean
        Get
            Return CardWidth() >= PhotoMinCardWidth
        End Get
    End Property

    ''' <summary>
    ''' Example: at a width of 1390, (1390 - 40) / 9 = 150, which is exactly the photo threshold.
    ''' The gaps between cards are not subtracted here.
    ''' </summary>
    Private Function CardWidth() As Single
        Return (Width - PhotoW) / 9.0F
    End Function

    ''' <summary>
    ''' Returns the first racer with this car number, or Nothing when no race is set or no racer
    ''' matches.
    ''' </summary>
    Private Function BasicOf(car As Integer) As RacerEntry
        Return _race?.Racers.FirstOrDefault(Function(r) r.Car = car)
    End Function

    Private Function DetailOf(car As Integer) As RacerEntry
        Return _card?.FirstOrDefault(Function(r) r.Car = car)
    End Function

    ''' <summary>
    ''' Returns the highest car number found in either source, capped at 9. It returns 9 when there
    ''' are no entries or the highest number is below 1. Example: race entries up to 7 and detailed
    ''' entries up to 8 give 8 cards.
    ''' </summary>
    Private Function CarsInRace() As Integer
        Dim maxCar As Integer = 0
        If _race IsNot Nothing AndAlso _race.Racers.Count > 0 Then
            maxCar = _race.Racers.Max(Function(r) r.Car)
        End If
        If _card IsNot Nothing AndAlso _card.Count > 0 Then
            maxCar = Math.Max(maxCar, _card.Max(Function(r) r.Car))
        End If
        Return If(maxCar >= 1, Math.Min(maxCar, 9), 9)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(BackColor)
        ' Without a race, nothing but the background is drawn, even if detailed entries are
        ' present.
        If _race Is Nothing Then Return

        g.SmoothingMode = SmoothingMode.AntiAlias

        DrawLines(g)

        Dim cars = CarsInRace()
        Dim w = CardWidth()
        For car = 1 To cars
            ' Each card starts at x = (car - 1) * (w + 5), just below the lines row. Example: with
            ' w = 150, car 3 starts at x = 310.
            Dim rect As New RectangleF((car - 1) * (w + CardGap), 32, w, Height - LineRowHeight - 4)
            DrawCard(g, car, rect, BasicOf(car), DetailOf(car))
        Next
    End Sub

    ''' <summary>
    ''' Lays out the top row left to right. The measured heading comes first, then either a
    ''' placeholder text, or an arrow followed by the chip groups and the optional line name.
    ''' </summary>
    Private Sub DrawLines(g As Graphics)
        Dim f As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding

        Dim heading As String = "並び予想"
        Dim headingSize = TextRenderer.MeasureText(g, heading, Theme.SmallFont, Size.Empty,
            TextFormatFlags.NoPadding)
        Dim headingW As Integer = headingSize.Width
        TextRenderer.DrawText(g, heading, Theme.SmallFont, New Rectangle(2, 0, headingW, 26),
            Theme.DimColor, f)
        ' Content after the heading starts 10 px past its measured width.
        Dim x As Single = 2 + headingW + 10

        ' With no groups, only the placeholder is drawn and the method returns, so the line name
        ' is skipped as well.
        If _race.Lines.Count = 0 Then
            TextRenderer.DrawText(g, "（まだ出ていません）", Theme.SmallFont, New Rectangle(CInt(x), 0, 200, 26),
                Theme.FaintColor, f)
            Return
        End If

        ' y = 2 places the 22 px chips inside the 26 px text row.
        Dim y As Single = 2
        TextRenderer.DrawText(g, "←", Theme.UiFont, New Rectangle(CInt(x), 0, 18, 26),
            Theme.FaintColor, f)
        x += 22

        ' Each chip advances x by 24, and each group adds 14 more. Example: groups {1, 5} and {3}
        ' starting at x0 put chips at x0, x0 + 24 and x0 + 62, and the line name at x0 + 100.
        For Each group In _race.Lines
            For Each car In group
                Theme.DrawCarChip(g, car, New RectangleF(x, y, 22, 22), Theme.UiFontBold)
                x += 24
            Next
            x += 14
        Next

        If _race.LineName <> "" Then
            TextRenderer.DrawText(g, _race.LineName, Theme.UiFont, New Rectangle(CInt(x), 0, 120, 26),
                Theme.DimColor, f)
        End If
    End Sub

    ''' <summary>
    ''' Finds the car in the first group that contains it. A one-car group gets the solo label,
    ''' index 0 gets the leading label, and any later index p gets p + 1 with a suffix, so index 2
    ''' yields "3番手". A car in no group gets "".
    ''' </summary>
    Private Function LinePositionText(car As Integer) As String
        If _race Is Nothing Then Return ""
        For Each group In _race.Lines
            Dim p = group.IndexOf(car)
            If p >= 0 Then Return If(group.Count = 1, "単騎", If(p = 0, "先頭", $"{p + 1}番手"))
        Next
        Return ""
    End Function

    Private Sub DrawCard(g As Graphics, car As Integer, card As RectangleF,
                         basic As RacerEntry, detail As RacerEntry)
        ' The race entry takes priority for identity, with the detailed entry as fallback. The car
        ' counts as absent if either source flags it.
        Dim who = If(basic, detail)
        Dim absent As Boolean = (basic IsNot Nothing AndAlso basic.Absent) OrElse
                                (detail IsNot Nothing AndAlso detail.Absent)

        Using path = Theme.RoundedRect(card, 4),
              brush As New SolidBrush(Theme.PanelColor),
              pen As New Pen(Theme.BorderColor)
            g.FillPath(brush, path)
            g.DrawPath(pen, path)
        End Using

        Dim oneLine As TextFormatFlags = TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis Or
                                         TextFormatFlags.NoPadding
        Dim cx As Integer = CInt(card.X)
        Dim cy As Integer = CInt(card.Y)
        Dim cw As Integer = CInt(card.Width)
        ' Photos are decided per card from the integer card width.
        Dim photos As Boolean = cw >= PhotoMinCardWidth
        Dim textColor As Color = If(absent, Theme.FaintColor, Theme.TextColor)
        Dim textX As Integer, textRight As Integer

        ' With photos, a 40x48 photo sits at a 6 px inset, the car chip overlaps its top-left
        ' corner, and text starts at cx + 54. Without photos, text starts at cx + 33, beside the
        ' chip.
        If photos Then
            Dim r As New Rectangle(cx + 6, cy + 6, PhotoW, PhotoH)
            ' The provider is invoked on every paint for every card that has an entry. This method
            ' does not cache the images.
            Dim img = If(who Is Nothing, Nothing, PhotoProvider.Invoke(who.PlayerCode))
            If img IsNot Nothing Then
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.DrawImage(img, r)
            Else
                Using b As New SolidBrush(Theme.Blend(Theme.PanelColor, Theme.CarBack(car), 0.18))
                    g.FillRectangle(b, r)
                End Using
            End If
            Using pen As New Pen(Theme.CarBack(car), 2.0F)
                g.DrawRectangle(pen, r)
            End Using
            Theme.DrawCarChip(g, car, New RectangleF(cx + 3, cy + 3, 20, 20),
                              Theme.UiFontBold)
            textX = cx + 6 + PhotoW + 8
        Else
            Theme.DrawCarChip(g, car, New RectangleF(cx + 6, cy + 6, 22, 22),
                              Theme.UiFontBold)
            textX = cx + 33
        End If

        textRight = cx + cw - 6
        Dim textWidth As Integer = textRight - textX

        ' When neither source has this car, the card shows only its background and the chip or
        ' photo frame.
        If who IsNot Nothing Then
            TextRenderer.DrawText(g, who.Name, NameFont,
                New Rectangle(textX, cy + 6, textWidth, 22),
                textColor, oneLine)

            Dim rank As String = If(detail?.Rank, "")
            ' The badge row is at cy + 32. With photos it aligns with the text column; without
            ' photos it starts under the chip at cx + 8.
            Dim badgeX As Integer = If(photos, textX, cx + 8)
            Dim badgeAvailW As Integer = textRight - badgeX
            Dim badgeW As Integer = 0
            If rank <> "" Then
                ' The badge is the measured text width plus 8 px of padding, capped so it never
                ' exceeds the row's available width.
                badgeW = Math.Min(badgeAvailW, TextRenderer.MeasureText(g, rank, BadgeFont, Size.Empty,
                                                                        TextFormatFlags.NoPadding).Width + 8)
                Dim rr As New Rectangle(badgeX, cy + 32, badgeW, 18)
                Using path = Theme.RoundedRect(rr, 3), brush As New SolidBrush(RankColor(rank))
                    g.FillPath(brush, path)
                End Using
                TextRenderer.DrawText(g, rank, BadgeFont, rr, Theme.BgColor,
                                      TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                                      TextFormatFlags.NoPadding)
                ' Adds 5 px of spacing, so the info text starts 5 px after the badge. With no
                ' rank, badgeW stays 0 and the info starts at badgeX.
                badgeW += 5
            End If
            Dim grad As String = If(detail?.Graduation, "")
            Dim infoX As Integer = badgeX + badgeW
            Dim infoW As Integer = badgeAvailW - badgeW
            ' The prefecture and the graduation with its suffix are joined by a space, and empty
            ' parts are dropped. Visual Basic's string <> treats Nothing as "", so a Nothing
            ' prefecture is dropped too.
            Dim info = String.Join(" ", {who.Prefecture, If(grad = "", "", grad & "期")}.Where(Function(s) s <> ""))
            TextRenderer.DrawText(g, info, Theme.SmallFont,
                New Rectangle(infoX, cy + 32, infoW, 18),
                Theme.DimColor, oneLine Or TextFormatFlags.VerticalCenter)

            ' The stats rows span the card from an 8 px left inset to a 6 px right inset.
            Dim statsX As Integer = cx + 8
            Dim statsW As Integer = cw - 14
            Dim chipX As Integer = statsX
            ' The leg-type chip is outlined and lettered in the leg's color. It shifts the mark or
            ' absent label 25 px to the right.
            If who.LegType <> "" Then
                Dim chip As New Rectangle(chipX, cy + 56, 20, 20)
                Using path = Theme.RoundedRect(chip, 3),
                      pen As New Pen(LegColor(who.LegType))
                    g.DrawPath(pen, path)
                End Using
                TextRenderer.DrawText(g, who.LegType, BadgeFont, chip,
                                      LegColor(who.LegType),
                                      TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                                      TextFormatFlags.NoPadding)
                chipX += 25
            End If

            ' The absent label takes precedence over the mark. Only the ◎ mark is drawn in the
            ' accent color.
            If absent Then
                TextRenderer.DrawText(g, "欠車", Theme.UiFontBold,
                    New Rectangle(chipX, cy + 56, statsW, 20),
                    Theme.RedColor, oneLine Or TextFormatFlags.VerticalCenter)
            ElseIf who.Mark <> "" Then
                TextRenderer.DrawText(g, who.Mark, MarkFont,
                    New Rectangle(chipX, cy + 55, 24, 22),
                    If(who.Mark = "◎", Theme.AccentColor, textColor), oneLine Or TextFormatFlags.VerticalCenter)
            End If

            ' A NaN score is treated as missing. Otherwise the score is formatted with two
            ' decimals in invariant culture and right-aligned in the same row as the chip and
            ' mark.
            If detail IsNot Nothing AndAlso Not Double.IsNaN(detail.Score) Then
                TextRenderer.DrawText(g, detail.Score.ToString("0.00", Globalization.CultureInfo.InvariantCulture),
                    ScoreFont, New Rectangle(statsX, cy + 56, statsW, 20),
                    textColor, oneLine Or TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
            End If

            If detail IsNot Nothing Then
                Dim traits = $"逃{detail.NigeCount} 捲{detail.MakuriCount} 差{detail.SashiCount} マ{detail.MarkCount} B{detail.BackCount}"
                TextRenderer.DrawText(g, traits, Theme.SmallFont,
                    New Rectangle(statsX, cy + 80, statsW, 16),
                    Theme.DimColor, oneLine)

                ' Rates that are NaN produce "" from Pct and are removed before joining.
                Dim winLine = String.Join(" ", {Pct("勝", detail.WinRate), Pct("2連", detail.Rate2),
                                                Pct("3連", detail.Rate3)}.Where(Function(s) s <> ""))
                TextRenderer.DrawText(g, winLine, Theme.SmallFont,
                    New Rectangle(statsX, cy + 97, statsW, 16),
                    Theme.DimColor, oneLine)
            End If

            ' The bottom row sits 20 px above the card's bottom edge. The line position is
            ' left-aligned and the note is right-aligned in the same rectangle, so on a narrow
            ' card they can overlap.
            Dim posRect As New Rectangle(statsX, CInt(card.Bottom) - 20, statsW, 16)
            Dim posText = LinePositionText(car)
            TextRenderer.DrawText(g, posText, Theme.SmallFont, posRect,
                                  If(posText = "先頭", Theme.AccentColor, Theme.DimColor),
                                  oneLine Or TextFormatFlags.VerticalCenter)
            If who.Note <> "" Then
                TextRenderer.DrawText(g, who.Note, Theme.SmallFont, posRect, Theme.AmberColor,
                                      oneLine Or TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Example: ("勝", 23.46) gives "勝23.5", 20.0 gives "勝20", and NaN gives "".
    ''' </summary>
    Private Shared Function Pct(label As String, v As Double) As String
        Return If(Double.IsNaN(v), "", label & v.ToString("0.#", Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' The color is chosen from the first character only, case-insensitively. The rank must be
    ''' non-empty, which the caller checks before calling.
    ''' </summary>
    Private Shared Function RankColor(rank As String) As Color
        Select Case rank.Substring(0, 1).ToUpperInvariant()
            Case "S" : Return Theme.RedColor
            Case "A" : Return Theme.AmberColor
            Case "L" : Return Theme.CarBack(8)
            Case Else : Return Theme.DimColor
        End Select
    End Function

    ''' <summary>
    ''' The leg value must match exactly; any other value gets the dim color.
    ''' </summary>
    Private Shared Function LegColor(leg As String) As Color
        Select Case leg
            Case "逃" : Return Theme.RedColor
            Case "両" : Return Theme.AmberColor
            Case "追" : Return Theme.BlueColor
            Case Else : Return Theme.DimColor
        End Select
    End Function

End Class
