Imports System.Globalization
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Purchase
Imports BrisaNix.Core.Results

''' <summary>その日の購入記録（台帳）と、結果がわかったレースの当たり・払戻の一覧。行をダブルクリックすると、メイン画面でそのレースを選びます。</summary>
Friend NotInheritable Class PurchaseHistoryForm
    Inherits Form

    Private ReadOnly _ledger As PurchaseLedger
    Private ReadOnly _results As ResultsService
    Private ReadOnly _selectRace As Action(Of RaceKey)
    Private _day As Date

    Private ReadOnly _title As New Label()
    Private ReadOnly _totals As New Label()
    Private ReadOnly _grid As DataGridView = ResultsForm.NewGrid()
    ''' <summary>
    ''' Polls the ledger and the results every 2 seconds. Redraw rebuilds the rows only when they changed.
    ''' </summary>
    Private ReadOnly _timer As New Timer() With {.Interval = 2000}
    Private _signature As String = ""

    Public Sub New(ledger As PurchaseLedger, results As ResultsService, clock As IClock,
                   day As Date, selectRace As Action(Of RaceKey))
        _ledger = ledger
        _results = results
        ' clock is not kept: the ledger entries and the results carry their own times.
        _selectRace = selectRace
        _day = day.Date

        Text = "購入記録"
        Theme.StyleForm(Me)
        Size = New Size(1100, 620)
        MinimumSize = New Size(720, 340)
        StartPosition = FormStartPosition.CenterParent

        For Each header In {"時刻", "レース", "券種", "買い目", "点数", "1点", "合計", "状態", "当たり・払戻"}
            _grid.Columns.Add(header, header)
        Next
        ResultsForm.BuildDayList(Me, _title, _totals, _grid, _timer, Sub() Redraw(False),
                                 Sub(row)
                                     Dim key = ParseRaceKey(DirectCast(row.Tag, String))
                                     If key.HasValue Then _selectRace(key.Value)
                                 End Sub)
        Redraw(True)
    End Sub

    ''' <summary>表示する日を切り替えます。</summary>
    Public Sub ShowDay(day As Date)
        _day = day.Date
        Redraw(True)
    End Sub

    ''' <summary>台帳のレース表記（yyyyMMdd-PP-RR）をレースの識別子に戻します。読めなければ Nothing。</summary>
    Friend Shared Function ParseRaceKey(text As String) As RaceKey?
        ' A null text becomes empty, which splits into one part and fails the length check.
        ' NumberStyles.None rejects signs and spaces, so a place part of " 5" fails, while "05"
        ' gives 5.
        Dim parts = If(text, "").Split("-"c)
        Dim raceDate As Date
        Dim placeCode, raceNo As Integer
        ' Any part that does not read returns Nothing instead of throwing, so callers only test
        ' HasValue.
        If parts.Length <> 3 OrElse
           Not Date.TryParseExact(parts(0), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, raceDate) OrElse
           Not Integer.TryParse(parts(1), NumberStyles.None, CultureInfo.InvariantCulture, placeCode) OrElse
           Not Integer.TryParse(parts(2), NumberStyles.None, CultureInfo.InvariantCulture, raceNo) Then
            Return Nothing
        End If
        Return New RaceKey(raceDate, placeCode, raceNo)
    End Function

    ''' <summary>台帳と結果を読み直して、変わっていれば一覧と合計を作り直します。</summary>
    Private Sub Redraw(force As Boolean)
        ' Sorting by time makes the rows appear in purchase order.
        Dim entries = _ledger.Entries(_day).OrderBy(Function(e) e.Time).ToList()
        ' Only results with payouts count as settled. They are keyed by race text, the form the
        ' ledger stores.
        Dim settled = _results.GetResults(_day).Where(Function(r) r.Payouts.Count > 0).
            ToDictionary(Function(r) r.Race.ToString())
        ' The signature covers the day, the entry count, every entry's status in order, and the
        ' keys of the settled races. A status change or a race gaining payouts changes it and
        ' triggers a rebuild.
        Dim sig = $"{_day:yyyyMMdd}|{entries.Count}|{String.Join(",", entries.Select(Function(e) e.Status))}|{String.Join(",", settled.Keys)}"
        If Not force AndAlso sig = _signature Then Return
        _signature = sig

        _title.Text = $"購入記録  {_day:yyyy/MM/dd}"
        ' These are Long sums, so the day's totals do not overflow Integer.
        Dim spent = 0L
        Dim returned = 0L
        _grid.Rows.Clear()
        For Each entry In entries
            Dim key = ParseRaceKey(entry.Race)
            ' This default stays for any entry whose race has no settled result yet.
            Dim judge = "結果待ち"
            Dim hit = False
            Dim result As RaceResult = Nothing
            ' The lookup uses the ledger's race text, which is the same form as the dictionary
            ' keys built from RaceKey.ToString().
            If settled.TryGetValue(entry.Race, result) Then
                Dim hits = Judger.JudgeEntry(entry, result).ToList()
                hit = hits.Count > 0
                judge = If(hit, "的中！ " & String.Join("、", hits), $"はずれ（結果 {result.OrderText}）")
                ' Entries that were not bought return nothing.
                returned += Judger.HitPayouts(entry, result).Sum(Function(p) Judger.ReturnYen(entry, p))
            End If
            ' Spending counts every entry that CountsAsSpent, whether or not its race is settled.
            ' Money returned is only added inside the settled branch above.
            If entry.CountsAsSpent Then spent += entry.TotalYen

            Dim index = _grid.Rows.Add(
                entry.Time.ToString("HH:mm:ss"),
                If(key.HasValue, key.Value.DisplayName, entry.Race),
                BetTypeInfo.DisplayName(entry.BetType),
                String.Join(" ", entry.Combinations),
                $"{entry.Combinations.Count}点",
                $"{entry.UnitYen:#,0}円",
                $"{entry.TotalYen:#,0}円",
                PurchaseService.StatusName(entry.Status),
                judge)
            Dim row = _grid.Rows(index)
            ' The raw race text is kept as the Tag so the double-click handler can parse it back
            ' into a key. A row whose text does not parse selects nothing.
            row.Tag = entry.Race
            ' Hits stand out; entries that did not spend money (failed, dry runs) are dimmed.
            If hit Then
                row.DefaultCellStyle.ForeColor = Theme.AccentColor
            ElseIf Not entry.CountsAsSpent Then
                row.DefaultCellStyle.ForeColor = Theme.DimColor
            End If
        Next

        ' The balance uses the positive;negative;zero format sections. For example, 1,000 spent
        ' and 2,500 returned shows +1,500, nothing returned shows -1,000, and equal sums show 0.
        _totals.Text = If(entries.Count = 0, "この日の購入記録はありません。",
            $"{entries.Count}件　購入 {spent:#,0}円　払戻 {returned:#,0}円　収支 {returned - spent:+#,0;-#,0;0}円" &
            "　（失敗・動作確認は購入に数えません。行をダブルクリックすると、メイン画面でそのレースを選びます）")
    End Sub

End Class
