Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Results
Imports BrisaNix.Core.Settings

''' <summary>その日のレース結果（開催場ごとの着順・決まり手・配当）の一覧。行をダブルクリックすると、メイン画面でそのレースを選びます。</summary>
Friend NotInheritable Class ResultsForm
    Inherits Form

    Private ReadOnly _results As ResultsService
    Private ReadOnly _collector As ResultsCollector
    ''' <summary>
    ''' The monitor supplies the race list used to find races still waiting for a result.
    ''' </summary>
    Private ReadOnly _monitor As OddsMonitor
    Private ReadOnly _settings As AppSettings
    ''' <summary>
    ''' The clock's time decides which monitored races are past their deadline in Redraw.
    ''' </summary>
    Private ReadOnly _clock As IClock
    Private ReadOnly _selectRace As Action(Of RaceKey)
    Private _day As Date

    Private ReadOnly _title As New Label()
    Private ReadOnly _info As New Label()
    Private ReadOnly _refreshButton As New Button()
    Private ReadOnly _grid As DataGridView = NewGrid()
    ''' <summary>
    ''' Polls the results every 5 seconds. Redraw rebuilds the rows only when they changed.
    ''' </summary>
    Private ReadOnly _timer As New Timer() With {.Interval = 5000}
    ''' <summary>
    ''' This is compared in Redraw to skip rebuilding the grid when nothing changed. RequestRefresh
    ''' empties it.
    ''' </summary>
    Private _signature As String = ""

    Public Sub New(results As ResultsService, collector As ResultsCollector, monitor As OddsMonitor,
                   settings As AppSettings, clock As IClock, day As Date, selectRace As Action(Of RaceKey))
        _results = results
        _collector = collector
        _monitor = monitor
        _settings = settings
        _clock = clock
        _selectRace = selectRace
        _day = day.Date

        Text = "レース結果"
        Theme.StyleForm(Me)
        Size = New Size(1180, 680)
        MinimumSize = New Size(760, 360)
        StartPosition = FormStartPosition.CenterParent

        _refreshButton.Text = "結果を取り直す"
        _refreshButton.Size = New Size(150, 32)
        _refreshButton.Dock = DockStyle.Right
        Theme.StyleButton(_refreshButton, Theme.AccentColor)
        AddHandler _refreshButton.Click, Sub(s, e) RequestRefresh()

        _grid.Columns.Add("venue", "開催場")
        _grid.Columns.Add("race", "レース")
        _grid.Columns.Add("order", "着順")
        _grid.Columns.Add("technique", "決まり手")
        ' There is one payout column for each bet type, in AllBetTypes order. Redraw adds the
        ' payout cells in the same order.
        For Each bt In BetTypeInfo.AllBetTypes
            _grid.Columns.Add(bt.ToString(), BetTypeInfo.DisplayName(bt))
        Next
        ' Every row's Tag is the RaceKey set in Redraw, so the cast gives the key directly.
        Dim head = BuildDayList(Me, _title, _info, _grid, _timer, Sub() Redraw(False),
                                Sub(row) _selectRace(DirectCast(row.Tag, RaceKey)))
        ' The refresh button docks to the right inside the header band that BuildDayList returned.
        head.Controls.Add(_refreshButton)
        ' The first draw is forced so the grid is filled before Shown starts the timer.
        Redraw(True)
    End Sub

    ''' <summary>表示する日を切り替えます。</summary>
    Public Sub ShowDay(day As Date)
        ' Dropping the time keeps the results lookup and the monitor's day comparison on calendar
        ' days.
        _day = day.Date
        Redraw(True)
    End Sub

    ''' <summary>結果・買い目の一覧に使う、読み取り専用の表。</summary>
    Friend Shared Function NewGrid() As DataGridView
        ' Rows cannot be edited, added or deleted, and a click selects one whole row.
        Dim grid As New DataGridView() With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False, .RowHeadersVisible = False, .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells}
        Theme.StyleGrid(grid)
        Return grid
    End Function

    ''' <summary>
    ''' 日ごとの一覧の画面（上に見出しと説明の行、その下に表）を組み立てます。購入記録の画面と共通です。
    ''' 表示している間は timer ごとに redraw を呼び、行のダブルクリックで onRow を呼びます。見出しの帯を返します。
    ''' </summary>
    Friend Shared Function BuildDayList(form As Form, title As Label, info As Label, grid As DataGridView,
                                        timer As Timer, redraw As Action, onRow As Action(Of DataGridViewRow)) As Panel
        Dim head As New Panel() With {.Dock = DockStyle.Top, .Height = 70, .Padding = New Padding(14, 10, 14, 8)}
        title.Font = Theme.HeadingFont
        title.ForeColor = Theme.TextColor
        title.AutoSize = True
        title.Location = New Point(14, 8)
        info.Font = Theme.UiFont
        info.ForeColor = Theme.DimColor
        info.AutoSize = True
        info.Location = New Point(16, 42)
        head.Controls.Add(title)
        head.Controls.Add(info)

        ' A double-click on the header row has index -1 and does nothing.
        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             ' The handler receives the row itself, so each form
                                             ' reads its own Tag format.
                                             If e.RowIndex >= 0 Then onRow(grid.Rows(e.RowIndex))
                                         End Sub
        Dim body As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(14, 0, 14, 14)}
        body.Controls.Add(grid)
        ' The Fill body is added before the Top header, so docking lays out the header first and
        ' the grid fills only the space that remains.
        form.Controls.Add(body)
        form.Controls.Add(head)

        ' Ticks begin only after Shown starts the timer, so the form's own forced draw is the only
        ' one before the window appears.
        AddHandler timer.Tick, Sub(s, e) redraw()
        AddHandler form.Shown, Sub(s, e)
                                   Theme.UseDarkScrollbars(grid)
                                   timer.Start()
                               End Sub
        AddHandler form.FormClosed, Sub(s, e)
                                        ' Stopped first so that a tick can't redraw a closed window.
                                        timer.Stop()
                                        timer.Dispose()
                                    End Sub
        Return head
    End Function

    Private Sub RequestRefresh()
        ' The info line changes at once and is replaced by the next rebuild.
        _collector.RequestRefresh()
        _info.Text = "結果を取り直しています…"
        ' The next tick rewrites the line even when no result has changed.
        _signature = ""
    End Sub

    ''' <summary>結果を読み直して、変わっていれば一覧を作り直します。</summary>
    Private Sub Redraw(force As Boolean)
        ' ToDictionary throws on a repeated key, so GetResults must return at most one result per
        ' race.
        Dim byRace = _results.GetResults(_day).ToDictionary(Function(r) r.Race)
        ' Races of the monitored venues that are past their deadline and have no result yet are
        ' listed as 結果待ち. The monitor knows only the day it runs, so other days show results only.
        Dim now = _clock.Now
        Dim waiting As New List(Of RaceKey)
        ' Waiting rows are only built when the monitor's day is the day being shown.
        If _monitor.RaceDate = _day Then
            waiting = _monitor.GetRaces().
                Where(Function(r) r.Deadline <= now AndAlso r.Status <> RaceSaleStatus.Cancelled AndAlso
                                  _settings.Monitor.IsVenueEnabled(r.Key.PlaceCode) AndAlso
                                  Not byRace.ContainsKey(r.Key)).
                Select(Function(r) r.Key).ToList()
        End If
        ' Results and waiting races are merged and sorted by place code, then by race number.
        Dim keys = byRace.Keys.Concat(waiting).OrderBy(Function(k) k.PlaceCode).ThenBy(Function(k) k.RaceNo).ToList()

        ' Only results with payouts count as settled. The waiting figure is keys minus settled, so
        ' it also includes results without payouts. For example, 10 keys with 7 settled shows 3
        ' waiting.
        Dim settled = byRace.Values.Where(Function(r) r.Payouts.Count > 0).Count()
        ' Each result adds its order text, payout count and detail flag, while waiting races add
        ' only their key. A result gaining payouts or its full order therefore changes the
        ' signature.
        Dim sig = _day.ToString("yyyyMMdd") & "|" & String.Join(",", keys.Select(
            Function(k) If(byRace.ContainsKey(k), $"{k}:{byRace(k).OrderText}:{byRace(k).Payouts.Count}:{byRace(k).IsDetailed}", k.ToString())))
        If Not force AndAlso sig = _signature Then Return
        _signature = sig

        _title.Text = $"レース結果  {_day:yyyy/MM/dd}"
        _info.Text = If(keys.Count = 0, "この日の結果はまだありません（確定したレースから順に取得します）。",
            $"払戻の確定 {settled} レース・結果待ち {keys.Count - settled} レース" &
            "　（行をダブルクリックすると、メイン画面でそのレースを選びます）")

        ' The scroll position is kept across the rebuild, so a new result does not jump the list.
        Dim top = _grid.FirstDisplayedScrollingRowIndex
        _grid.Rows.Clear()
        For Each key In keys
            Dim result As RaceResult = Nothing
            ' Waiting keys have no entry, so result stays Nothing.
            byRace.TryGetValue(key, result)
            Dim cells As New List(Of String) From {key.VenueName, $"{key.RaceNo}R"}
            ' A result without payouts is not settled yet, the same rule as the main window's.
            Dim paid = result IsNot Nothing AndAlso result.Payouts.Count > 0
            If Not paid Then
                cells.Add("結果待ち")
            Else
                Dim winner = result.Winner
                cells.Add(result.OrderText & If(result.IsDetailed, "", "　※着順は取得中"))
                ' When the winner is missing, the cell stays empty.
                cells.Add(If(winner Is Nothing, "", winner.Technique))
                ' Payouts follow the AllBetTypes order of the columns; a type with several lines
                ' shows them all.
                For Each bt In BetTypeInfo.AllBetTypes
                    cells.Add(String.Join(" / ", result.PayoutsOf(bt).Select(Function(p) $"{p.Combination} {p.PayoutYen:#,0}円")))
                Next
            End If
            Dim index = _grid.Rows.Add(cells.ToArray())
            ' The RaceKey Tag is what the double-click handler passes to the main window.
            _grid.Rows(index).Tag = key
            If Not paid Then _grid.Rows(index).DefaultCellStyle.ForeColor = Theme.DimColor
        Next
        ' The scroll is restored only when the old top row is past the first and still exists.
        ' After an empty grid (-1) or a shorter list, it is left alone.
        If top > 0 AndAlso top < _grid.Rows.Count Then _grid.FirstDisplayedScrollingRowIndex = top
    End Sub

End Class
