' Shows a window that plots how the odds of chosen combinations for one race and bet type change
' across the snapshots in the monitor's history. SetTarget stores the race, bet type and
' combination list, then forces a redraw. A 2-second timer redraws without forcing, and that
' redraw is skipped while the signature is unchanged. Each redraw clears the plot and draws one
' line per combination, with log10 odds on the Y axis and OLE date values on the X axis. It then
' adds a dashed deadline line and builds left-axis ticks from NiceOdds, so nothing is drawn until
' SetTarget has been called.
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring

''' <summary>選択中の組番のオッズ推移を折れ線グラフで表示します。左端が入手時刻、右に行くほど直近です。</summary>
Friend NotInheritable Class OddsGraphForm
    Inherits Form

    Private ReadOnly _monitor As OddsMonitor
    Private ReadOnly _plot As New ScottPlot.WinForms.FormsPlot
    Private ReadOnly _caption As New Label
    ''' <summary>
    ''' Each tick calls Redraw(False), so most ticks cost only a history lookup and a signature
    ''' comparison.
    ''' </summary>
    Private ReadOnly _timer As New Timer With {.Interval = 2000}
    ''' <summary>
    ''' This stays Nothing until SetTarget runs, and Redraw returns immediately while it has no
    ''' value.
    ''' </summary>
    Private _race As RaceKey?
    Private _betType As BetType
    ''' <summary>
    ''' Nothing means the lines fall back to the most popular combinations of the latest snapshot.
    ''' </summary>
    Private _combos As IReadOnlyList(Of String)

    ''' <summary>再描画を無駄に重ねないための直前の表示対象のシグネチャ。</summary>
    Private _signature As String = ""

    ''' <summary>軸の刻み候補(倍)。候補が少なすぎると、最大倍率と最小倍率が開いた瞬間に目盛間隔が跳ね上がって見えるため、1.2, 1.5 などを含めて、隣り合う刻みの比が大きくならないようにしている。</summary>
    Private Shared ReadOnly NiceOdds() As Double = {
        1, 1.2, 1.5, 2, 3, 4, 5, 7,
        10, 15, 20, 30, 50, 70,
        100, 150, 200, 300, 500, 700,
        1000, 1500, 2000, 3000, 5000, 10000}

    ''' <summary>折れ線の色。隣り合う組が見分けやすい順に並べる。</summary>
    Private Shared ReadOnly Palette() As String = {
        "#FF9A3C", "#56B6E8", "#F2D24A", "#F0645A",
        "#C08BE8", "#7EE0E0", "#3FD9A4", "#B8D86B",
        "#FF79C6", "#9AA7FF", "#F4EEE8", "#ABA196"}

    Public Sub New(monitor As OddsMonitor)
        _monitor = monitor
        Text = "オッズ推移グラフ"
        Theme.StyleForm(Me)
        Size = New Size(980, 600)
        StartPosition = FormStartPosition.CenterParent

        _caption.Dock = DockStyle.Top
        _caption.Height = 30
        _caption.Padding = New Padding(10, 6, 0, 0)
        _caption.Font = Theme.UiFontBold
        _caption.ForeColor = Theme.TextColor
        _plot.Dock = DockStyle.Fill
        Controls.Add(_plot)
        ' Adding the Fill plot before the Top caption lets the caption take the top strip first,
        ' and the plot then fills the remaining area.
        Controls.Add(_caption)
        StylePlot()

        AddHandler _timer.Tick, Sub(s, e)
                                    Redraw(False)
                                End Sub
        _timer.Start()
    End Sub

    ''' <summary>表示対象を切り替えます。組番の指定がなければ人気上位の組を対象にします。</summary>
    Public Sub SetTarget(race As RaceKey, bt As BetType, combos As IReadOnlyList(Of String))
        _race = race
        _betType = bt
        _combos = combos
        ' The redraw is forced so a new target is drawn even if its signature happens to match the
        ' previous one.
        Redraw(True)
    End Sub

    Private Shared Function ToPlotColor(col As Color) As ScottPlot.Color
        ' Alpha is fixed at 255, so any transparency in the theme colour is dropped.
        Return New ScottPlot.Color(col.R, col.G, col.B, CByte(255))
    End Function

    ''' <summary>グラフをアプリのテーマに合わせる。</summary>
    Private Sub StylePlot()
        Dim p As ScottPlot.Plot = _plot.Plot
        ' X values are OLE Automation dates, so the bottom axis shows them as date-times.
        p.Axes.DateTimeTicksBottom()
        p.FigureBackground.Color = ToPlotColor(Theme.BgColor)
        p.DataBackground.Color = ToPlotColor(Theme.PanelColor)
        p.Axes.Color(ToPlotColor(Theme.DimColor))
        p.Grid.MajorLineColor = ToPlotColor(Theme.BorderColor)
        p.Legend.BackgroundColor = ToPlotColor(Theme.RaisedColor)
        p.Legend.FontColor = ToPlotColor(Theme.TextColor)
        p.Legend.OutlineColor = ToPlotColor(Theme.BorderColor)
        p.ShowLegend(ScottPlot.Edge.Right)
        p.Font.Set(Theme.UiFont.Name)
    End Sub

    ''' <summary>履歴を読み直してグラフに反映します。</summary>
    Private Sub Redraw(force As Boolean)
        If Not _race.HasValue Then Return
        Dim race = _race.Value
        Dim series = _monitor.History.Series(race, _betType)
        ' The signature changes only when the race, bet type, snapshot count or combination list
        ' changes. A timer tick therefore redraws only after a new snapshot is appended.
        Dim sig = $"{race}|{_betType}|{series.Count}|{If(_combos Is Nothing, "", String.Join(",", _combos))}"
        If Not force AndAlso sig = _signature Then Return
        _signature = sig

        Dim p As ScottPlot.Plot = _plot.Plot
        p.Clear()
        _caption.Text = $"{race.DisplayName}  {BetTypeInfo.DisplayName(_betType)}  （{If(_combos Is Nothing, "人気上位", "選択した組番")}・推移 {series.Count} 回）"
        ' The newest snapshot supplies both the default ranking and the current value shown in
        ' each legend entry.
        Dim last = If(series.Count = 0, Nothing, series(series.Count - 1))
        If last Is Nothing Then
            ' With no history, the plot is still cleared and refreshed, so earlier lines disappear
            ' while the caption shows 0.
            _plot.Refresh()
            Return
        End If

        Dim targets = _combos
        If targets Is Nothing Then
            ' Three-car bet types get 10 lines, two-car types get 8, and all others get 6.
            Dim lineCount = If(BetTypeInfo.CarCount(_betType) = 3, 10, If(BetTypeInfo.CarCount(_betType) = 2, 8, 6))
            ' Entries with Popularity 0 or less are excluded before taking the top lineCount
            ' combinations.
            targets = last.Ranked().Where(Function(r) r.Popularity > 0).Take(lineCount).Select(Function(r) r.Combination).ToList()
        End If

        ' 縦軸は倍率の対数で等間隔になるよう変換する。目盛の範囲を決めるため最小値と最大値を集める。
        Dim minOdds = Double.MaxValue
        ' If no value is available for any target, maxOdds stays 0 and the custom ticks are
        ' skipped.
        Dim maxOdds = 0.0

        For li = 0 To targets.Count - 1
            Dim combo = targets(li)
            Dim xs As New List(Of Double)
            Dim ys As New List(Of Double)
            For Each s In series
                Dim v As OddsValue
                ' Unavailable or missing values add no point, so the line joins the neighbouring
                ' snapshots across the gap.
                If s.Values.TryGetValue(combo, v) AndAlso v.IsAvailable Then
                    xs.Add(s.FetchedAt.ToOADate())
                    ' Plotting log10 makes equal ratios equally tall: 2x maps to 0.301 and 20x
                    ' maps to 1.301.
                    ys.Add(Math.Log10(v.Value))
                    minOdds = Math.Min(minOdds, v.Value)
                    maxOdds = Math.Max(maxOdds, v.Value)
                End If
            Next
            ' A combination without points draws no line but still uses up its palette index li.
            If xs.Count = 0 Then Continue For
            Dim cur As OddsValue
            ' If the combination is absent from the newest snapshot, cur keeps its default value
            ' and the legend shows that value.
            last.Values.TryGetValue(combo, cur)
            Dim scatter = p.Add.Scatter(xs.ToArray(), ys.ToArray())
            scatter.LegendText = $"{combo}  {cur}"
            ' Colours repeat after 12 lines.
            scatter.Color = ScottPlot.Color.FromHex(Palette(li Mod Palette.Length))
            scatter.LineWidth = 2
            scatter.MarkerSize = 4
        Next

        ' 車券の締切時刻をはっきり示す。同じレース内では組番に関係なく同じタイミングで締め切るので、線は 1 本だけ引く。
        Dim raceInfo = _monitor.GetRace(race)
        If raceInfo IsNot Nothing Then
            Dim deadlineLine = p.Add.VerticalLine(raceInfo.Deadline.ToOADate())
            deadlineLine.Color = ToPlotColor(Theme.RedColor)
            deadlineLine.LinePattern = ScottPlot.LinePattern.Dashed
            deadlineLine.Text = "締切"
        End If

        ' 軸の目盛は候補の中から値域の近くに収まるものを漏れなく置く。位置は倍率の対数、表示は倍率のままにする。
        If maxOdds > 0 Then
            Dim gen As New ScottPlot.TickGenerators.NumericManual()
            ' For example, with a minimum of 2.4 and a maximum of 18 the window is 1.5 to 28.8.
            ' That gives ticks 1.5, 2, 3, 4, 5, 7, 10, 15 and 20, each placed at its log10
            ' position and labelled with the plain odds.
            For Each nice In NiceOdds.Where(Function(x) x >= minOdds / 1.6 AndAlso x <= maxOdds * 1.6)
                gen.AddMajor(Math.Log10(nice), nice.ToString("0.#"))
            Next
            p.Axes.Left.TickGenerator = gen
        End If

        p.Axes.AutoScale()
        _plot.Refresh()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Stopping the timer first keeps ticks from redrawing a closed form.
        _timer.Stop()
        _timer.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

End Class
