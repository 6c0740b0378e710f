Imports System.ComponentModel
Imports BrisaNix.Core.Models

''' <summary>
''' レース一覧。1行に場の色、場名とレース番号、締切までの残り時間、締切・発走の時刻、状態を描く。
''' 一覧を入れ替えても、選んでいたレースはレースの鍵で探して選び直す。
''' </summary>
Friend NotInheritable Class RaceListView : Inherits ListBox

    ''' <summary>
    ''' The same flags are used for measuring and drawing, so measured widths match the drawn text.
    ''' EndEllipsis cuts the left text instead of letting it overlap.
    ''' </summary>
    Private Const TextFlags As TextFormatFlags = TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding Or
        TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis

    ''' <summary>
    ''' This list runs parallel to Items: Items(i) holds _races(i).Key, so SelectedIndex and draw
    ''' indexes point straight into it.
    ''' </summary>
    Private _races As New List(Of RaceInfo)()
    ''' <summary>
    ''' This is the key that was last chosen. It is kept even while that race is missing from the
    ''' list, so SetRaces can select it again when it returns.
    ''' </summary>
    Private _selectedKey As RaceKey?
    ''' <summary>一覧を作り直す間と、外から選ぶ間は SelectedRaceChanged を出さない。</summary>
    Private _quiet As Boolean

    ''' <summary>利用者が一覧で別のレースを選んだとき。</summary>
    Public Event SelectedRaceChanged As EventHandler

    ''' <summary>残り時間を描くときの今の時刻。</summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property NowProvider As Func(Of Date) = Function() Date.Now

    Public Sub New()
        DrawMode = DrawMode.OwnerDrawFixed
        ' The 46 px rows fit the upper text band (offset 4, height 20) and the lower one (offset
        ' 24, height 18).
        ItemHeight = 46
        IntegralHeight = False
        BorderStyle = BorderStyle.None
        BackColor = Theme.BgColor
        ForeColor = Theme.TextColor
    End Sub

    Public ReadOnly Property SelectedRace As RaceInfo
        Get
            Dim i = SelectedIndex
            Return If(i >= 0 AndAlso i < _races.Count, _races(i), Nothing)
        End Get
    End Property

    ''' <summary>並べるレースを入れ替える。同じ顔ぶれなら描き直すだけにする。</summary>
    Public Sub SetRaces(races As IEnumerable(Of RaceInfo))
        Dim list = races.ToList()
        ' The same keys in the same order mean Items need no change. Only the RaceInfo data such
        ' as status or deadline moved, so a repaint keeps both the selection and the scroll
        ' position.
        Dim sameKeys = list.Select(Function(r) r.Key).SequenceEqual(_races.Select(Function(r) r.Key))
        _races = list
        If sameKeys Then
            Invalidate()
            Return
        End If
        Dim top = TopIndex
        ' The quiet flag stops Items.Clear and the SelectedIndex reset from raising
        ' SelectedRaceChanged or overwriting _selectedKey.
        _quiet = True
        BeginUpdate()
        Try
            Items.Clear()
            Items.AddRange(list.Select(Function(r) CObj(r.Key)).ToArray())
            ' If the list shrank, the old scroll top is clamped to the last row.
            If Items.Count > 0 Then TopIndex = Math.Min(top, Items.Count - 1)
            ' This is -1 when the remembered race is gone, which clears the visible selection but
            ' keeps _selectedKey.
            SelectedIndex = IndexOfKey(_selectedKey)
        Finally
            EndUpdate()
            _quiet = False
        End Try
    End Sub

    ''' <summary>指定のレースを選んだ状態にする（一覧に無ければ、現れたときに選ぶ）。</summary>
    Public Sub SelectRace(key As RaceKey)
        ' The key is stored before the lookup, so a race not yet listed is selected by a later
        ' SetRaces.
        _selectedKey = key
        _quiet = True
        Try
            SelectedIndex = IndexOfKey(key)
        Finally
            _quiet = False
        End Try
    End Sub

    ''' <summary>その位置の行のレース。行の無い所なら Nothing。</summary>
    Public Function RaceAt(location As Point) As RaceInfo
        Dim i = IndexFromPoint(location)
        ' The rectangle check makes sure the point is inside the row itself and not just near it.
        If i < 0 OrElse i >= _races.Count OrElse Not GetItemRectangle(i).Contains(location) Then Return Nothing
        Return _races(i)
    End Function

    Private Function IndexOfKey(key As RaceKey?) As Integer
        If Not key.HasValue Then Return -1
        Return _races.FindIndex(Function(r) r.Key = key.Value)
    End Function

    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        MyBase.OnSelectedIndexChanged(e)
        ' Selections made in code return here, so only a user's choice updates _selectedKey and
        ' raises the event.
        If _quiet Then Return
        Dim race = SelectedRace
        ' A cleared selection leaves the previous key in place.
        If race IsNot Nothing Then _selectedKey = race.Key
        RaiseEvent SelectedRaceChanged(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        If e.Index < 0 OrElse e.Index >= _races.Count Then Return
        Dim race = _races(e.Index)
        Dim g = e.Graphics
        Dim b = e.Bounds
        Dim selected = (e.State And DrawItemState.Selected) <> 0
        Dim now = NowProvider.Invoke()
        Dim remaining = race.Deadline - now
        ' A race counts as finished once its deadline is reached, or if it is cancelled. A Closed
        ' status before the deadline alone does not dim the row.
        Dim finished = remaining <= TimeSpan.Zero OrElse race.Status = RaceSaleStatus.Cancelled
        Dim venue = Theme.VenueColor(race.Key.PlaceCode)

        Using back As New SolidBrush(If(selected, Theme.RaisedColor, Theme.BgColor)),
              bar As New SolidBrush(If(finished, Theme.Blend(Theme.BgColor, venue, 0.4), venue)),
              line As New Pen(Theme.PanelColor)
            g.FillRectangle(back, b)
            ' A 4 px venue bar is drawn, inset 5 px at the top and bottom.
            g.FillRectangle(bar, b.X + 2, b.Y + 5, 4, b.Height - 10)
            g.DrawLine(line, b.Left, b.Bottom - 1, b.Right, b.Bottom - 1)
        End Using
        If selected Then
            Using pen As New Pen(Theme.AccentColor)
                ' The height is reduced by 2 so the outline stays above the separator line drawn
                ' on the bottom pixel row.
                g.DrawRectangle(pen, b.X, b.Y, b.Width - 1, b.Height - 2)
            End Using
        End If

        ' Upper line: venue and race on the left, time left to the deadline on the right.
        Dim upper As New Rectangle(b.X + 14, b.Y + 4, b.Width - 22, 20)
        Dim remainText = If(finished, "", Theme.FormatRemaining(remaining))
        ' The time left is colored by RemainingColor only within 300 seconds. For example, 4:30
        ' left uses RemainingColor, while 6:00 left is dim.
        Dim remainColor = If(remaining.TotalSeconds <= 300, Theme.RemainingColor(remaining), Theme.DimColor)
        ' The right-hand text is drawn first so its width, including the gap, can be taken out of
        ' the rectangle for the left-hand text.
        Dim remainWidth = DrawRight(g, remainText, Theme.UiFontBold, upper, remainColor)
        TextRenderer.DrawText(g, $"{race.Key.VenueName} {race.Key.RaceNo}R", Theme.UiFontBold,
            New Rectangle(upper.X, upper.Y, upper.Width - remainWidth, upper.Height),
            If(finished, Theme.FaintColor, Theme.TextColor), TextFlags)

        ' Lower line: deadline, start and class on the left, sale state on the right.
        Dim lower As New Rectangle(b.X + 14, b.Y + 24, b.Width - 22, 18)
        Dim state = StateText(race, now)
        ' Cancelled shows in red, on sale in the accent color, and anything else faint.
        Dim stateWidth = DrawRight(g, state, Theme.SmallFont, lower,
            If(race.Status = RaceSaleStatus.Cancelled, Theme.RedColor, If(state = "発売中", Theme.AccentColor, Theme.FaintColor)))
        TextRenderer.DrawText(g, $"締切 {race.Deadline:HH:mm}  発走 {race.StartTime:HH:mm}  {race.ClassName}", Theme.SmallFont,
            New Rectangle(lower.X, lower.Y, lower.Width - stateWidth, lower.Height),
            If(finished, Theme.FaintColor, Theme.DimColor), TextFlags)
    End Sub

    ''' <summary>右寄せで描き、使った幅（余白込み）を返す。</summary>
    Private Shared Function DrawRight(g As Graphics, text As String, font As Font, area As Rectangle, color As Color) As Integer
        ' Empty text takes no width, so the left-hand text gets the whole line.
        If text = "" Then Return 0
        Dim w = TextRenderer.MeasureText(g, text, font, Size.Empty, TextFlags).Width
        TextRenderer.DrawText(g, text, font, New Rectangle(area.Right - w, area.Y, w, area.Height), color, TextFlags)
        ' The 8 px added here is the gap kept between the right-hand and left-hand text.
        Return w + 8
    End Function

    Private Shared Function StateText(race As RaceInfo, now As Date) As String
        If race.Status = RaceSaleStatus.Cancelled Then Return "中止"
        ' The order of checks matters: cancelled wins over everything, and a passed deadline shows
        ' as closed even while the status is still OnSale.
        If race.Status = RaceSaleStatus.Closed OrElse race.Deadline <= now Then Return "締切"
        If race.Status = RaceSaleStatus.OnSale Then Return "発売中"
        If race.Status = RaceSaleStatus.BeforeSale Then Return "発売前"
        ' Any other status falls back to the status text the race carries.
        Return race.StatusText
    End Function

End Class
