' Part of the main form that shows the bet and result summary for the selected race and opens the
' odds graph, results, purchase history, voting site and live broadcast windows, plus the
' right-click menus. Each secondary window is kept in a field or dictionary and reused until it is
' disposed, so a repeated command brings the existing window forward instead of opening another.
' The methods share the selected race, the date picker's date and the monitor's race list.
' Periodic checks take the current time and limit themselves with timestamps they store. Ledger
' entries hold the race as text, so they are matched to results and races by comparing each key's
' ToString form.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports BrisaNix.Core.Keirin
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Purchase
Imports BrisaNix.Core.Results
Imports BrisaNix.Core.Voting

Partial Friend NotInheritable Class MainForm
    Inherits Form

#Region "賭け金の状況"

    Private Sub UpdateBets(now As Date)
        If Not _betsShown.GetValueOrDefault() Then Return
        ' Runs at most once every two seconds. The timestamp is updated before the selection
        ' check, so clearing the box for no selection is limited in the same way.
        If (now - _betsCheckedAt) < TimeSpan.FromSeconds(2) Then Return
        _betsCheckedAt = now

        If Not _selectedRace.HasValue Then
            SetText(_betsBox, "")
            Return
        End If
        Dim race = _selectedRace.Value
        Dim raceText = race.ToString()
        Dim lines As New List(Of String)

        '直近の結果（確定していればその内容）
        Dim fetched = _results.GetResults(race.RaceDate).FirstOrDefault(Function(r) r.Race.ToString() = raceText)
        ' A result counts only once it has payouts. A fetched result with no payouts is treated as
        ' no result, so neither the result lines nor the hit judgement appear.
        Dim hasResult = Not fetched Is Nothing AndAlso fetched.Payouts.Count > 0
        If hasResult Then
            Dim winner = fetched.Winner
            ' Adds the finishing technique when the winner has one, and a note while the detailed
            ' finishing order is still being fetched.
            lines.Add($"結果  {fetched.OrderText}" &
                If(winner IsNot Nothing AndAlso winner.Technique <> "", $"（決まり手 {winner.Technique}）", "") &
                If(fetched.IsDetailed, "", "　※着順は取得中"))
            ' Goes through bet types in the order of BetTypeInfo.AllBetTypes and skips any with no
            ' payout, so only bet types that paid are listed.
            For Each b In BetTypeInfo.AllBetTypes
                Dim pays = fetched.PayoutsOf(b)
                If pays.Count = 0 Then Continue For
                lines.Add($"{BetTypeInfo.DisplayName(b)}  " &
                          String.Join(" / ", pays.Select(Function(p) $"{p.Combination} {p.PayoutYen:#,0}円")))
            Next
            lines.Add("")
        End If

        ' Ledger entries store the race as text, so they are matched against the selected race's
        ' string form.
        Dim bets = _purchaseLedger.Entries(race.RaceDate).Where(
            Function(e) e.Race = raceText).ToList()
        If bets.Count = 0 Then
            lines.Add("このレースで記録した買い目はありません。")
        Else
            lines.Add($"記録した買い目（{bets.Count}件 計 {bets.Sum(Function(e) e.TotalYen):#,0}円）")
            lines.AddRange(bets.Select(AddressOf BetLine))
            If hasResult Then
                ' Each entry may yield several hits. They are flattened into one list and joined
                ' with "、". An empty list means every recorded bet missed.
                Dim hits = bets.SelectMany(
                    Function(e) Judger.JudgeEntry(e, fetched)).ToList()
                lines.Add(If(hits.Count > 0,
                             "的中！ " & String.Join("、", hits),
                             "はずれ"))
            End If
        End If
        SetText(_betsBox, String.Join(Environment.NewLine, lines))
    End Sub

    '買い目の記録1件を1行にしたもの。
    Private Shared Function BetLine(entry As LedgerEntry) As String
        ' Shows at most 12 combinations. For example, 15 combinations show the first 12 followed
        ' by " …ほか3点".
        Dim combos = String.Join(" ", entry.Combinations.Take(12)) &
                     If(entry.Combinations.Count > 12,
                        $" …ほか{entry.Combinations.Count - 12}点", "")
        ' The amount is shown per combination only when unit times count equals the total. For
        ' example, 100 yen × 3 = 300 gives "各100円", while a total of 500 gives "計500円". CLng makes
        ' the multiplication run in Long.
        Dim money = If(CLng(entry.UnitYen) * entry.Combinations.Count = entry.TotalYen,
                       $"各{entry.UnitYen:#,0}円", $"計{entry.TotalYen:#,0}円")
        Return $"{BetTypeInfo.DisplayName(entry.BetType)} {combos}  {money}"
    End Function

#End Region

#Region "オッズの推移"

    '選択中のレース・クジの種類の推移グラフを開く（すでに開いていれば合わせる）。
    Private Sub ShowGraph()
        If Not _selectedRace.HasValue Then
            AppendLog(_clock.Now, "推移グラフ: 先にレースを選んでください。")
            Return
        End If
        ' Creates the graph window only if there is none or it was closed. Otherwise the same
        ' window is retargeted.
        If _graphForm Is Nothing OrElse _graphForm.IsDisposed Then
            _graphForm = New OddsGraphForm(_monitor)
            _graphForm.Show(Me)
        End If
        Dim combos = _grid.SelectedCombinations()
        ' A combination list is passed only when more than one combination is selected in the
        ' grid. With zero or one selected, Nothing is passed.
        _graphForm.SetTarget(_selectedRace.Value, _selectedBetType,
                             If(combos.Count > 1, combos, Nothing))
        _graphForm.Activate()
    End Sub


#End Region

#Region "レース結果の全体表示"
    '結果一覧（開催場ごとに、取得できたレースの決まり手・着順・配当）を開く。
    Private Sub ShowResults()
        ' The first open passes the date and a callback that selects a race from the results
        ' window. Later calls only switch the existing window to the picked date.
        If _resultsForm Is Nothing OrElse _resultsForm.IsDisposed Then
            _resultsForm = New ResultsForm(
                _results, _resultsCollector, _monitor, _settings, _clock,
                _datePicker.Value.Date, AddressOf SelectRaceFromOutside)
            _resultsForm.Show(Me)
        Else
            _resultsForm.ShowDay(_datePicker.Value.Date)
        End If
        _resultsForm.Activate()
    End Sub
    Private Sub ShowPurchaseHistory()
        If _purchaseHistoryForm Is Nothing OrElse _purchaseHistoryForm.IsDisposed Then
            _purchaseHistoryForm = New PurchaseHistoryForm(
                _purchaseLedger, _results, _clock,
                _datePicker.Value.Date, AddressOf SelectRaceFromOutside)
            _purchaseHistoryForm.Show(Me)
        Else
            _purchaseHistoryForm.ShowDay(_datePicker.Value.Date)
        End If
        _purchaseHistoryForm.Activate()
    End Sub
    '別画面（結果一覧など）からレースが指定されたときに開く。
    '購入履歴からも使う。
    Private Sub SelectRaceFromOutside(key As RaceKey)
        ' For a race on another day, stores the key in _pendingSelect, changes the date picker and
        ' returns without selecting anything here.
        If key.RaceDate <> _datePicker.Value.Date Then
            _pendingSelect = key
            _datePicker.Value = key.RaceDate
            Return
        End If

        ' If the monitor does not yet know the race, the key is stored in _pendingSelect and
        ' nothing is selected now.
        If _monitor.GetRace(key) Is Nothing Then
            _pendingSelect = key
            Return
        End If

        ' Selects the race in the form, refreshes the race list, and only then highlights the row,
        ' then brings the main form forward.
        SelectRace(key)
        RefreshRaceList()
        _raceList.SelectRace(key)
        MyBase.Activate()
    End Sub

    '着順待ちのレースに買い目があれば、結果の取得を早める。
    Private Sub CheckPendingResults(now As Date)
        ' Runs at most once a minute.
        If now - _pendingResultCheckAt < TimeSpan.FromMinutes(1) Then Return
        _pendingResultCheckAt = now
        Dim day = _datePicker.Value.Date
        ' Races with payouts count as settled. Any ledger race not in this set is still waiting
        ' for its result.
        Dim settled = _results.GetResults(day) _
            .Where(Function(r) r.Payouts.Count > 0) _
            .Select(Function(r) r.Race.ToString()) _
            .ToHashSet()
        Dim pending = _purchaseLedger.Entries(day) _
            .Where(Function(e) Not settled.Contains(e.Race)) _
            .Select(Function(e) e.Race) _
            .Distinct() _
            .ToList()
        For Each raceText In pending
            Dim info = _monitor.GetRaces().FirstOrDefault(Function(r) r.Key.ToString() = raceText)
            If info Is Nothing Then Continue For
            ' Requests a refresh when a waiting race's deadline was at least 6 minutes and less
            ' than 2 hours ago. For a 10:00 deadline that is from 10:06 up to 11:59. Returning
            ' after the first match means at most one request per check.
            If info.Deadline.AddMinutes(6) <= now AndAlso info.Deadline.AddHours(2) > now Then
                _resultsCollector.RequestRefresh()
                Return
            End If
        Next
    End Sub

#End Region

#Region "投票サイト"

    '投票サイトを開く（明示の操作なので前面に出す）
    Private Sub OpenVoteSite()
        Dim form = EnsureVoteForm(True)
        If form Is Nothing Then Return
        ' When no race is selected, the voting window is still opened and brought forward, but no
        ' race page is loaded.
        If _selectedRace Is Nothing Then Return
        form.OpenRaceAsync(_selectedRace.Value, True)
    End Sub

    'ログインして読んだ購入可能額を、画面に反映する。
    Private Sub OnBalanceRead(balance As VoteBalance)
        ' Keeps the balance, shows the available amount on the status pill, and puts the limit,
        ' today's amount and read time in its tooltip and the log.
        _balance = balance
        _statusPill.SetInfo("購入可能額", $"{balance.AvailableYen:#,0}円", BalanceOkColor)
        Dim limitText = $"購入限度額 {balance.LimitYen:#,0}円" &
                        If(balance.TodayYen.HasValue, $"　本日の購入可能額 {balance.TodayYen.Value:#,0}円", "") &
                        $"（{balance.ReadAt:HH:mm:ss} に投票サイトで読んだ額" &
                        If(balance.SiteUpdated <> "", $"。サイトの最終更新 {balance.SiteUpdated}", "") & "）"
        _toolTip.SetToolTip(_statusPill,
                            "左: 監視の状態。右: " & limitText & Environment.NewLine &
                            "クリックすると、投票サイトで読み直します。")
        AppendLog(_clock.Now, $"[投票サイト] 購入可能額 {balance.AvailableYen:#,0}円（{limitText}）")
    End Sub

    '次に締め切りを迎える（まだ前売りが取れる）レース
    Private Function NextOpenRace() As RaceKey?
        Dim now = _clock.Now
        ' Takes the race with the earliest deadline strictly after now. If every deadline has
        ' passed, the result is Nothing.
        Dim nextRace = _monitor.GetRaces() _
            .Where(Function(x) x.Deadline > now) _
            .OrderBy(Function(x) x.Deadline) _
            .FirstOrDefault()
        If nextRace Is Nothing Then Return Nothing
        Return nextRace.Key
    End Function

    '起動後の読み込みが済んだら、一度だけ投票サイトを最小化で開いて購入可能額を読む。
    Private Sub AutoOpenVoteSite()
        ' The flag is set before the setting and stored-login checks, so a disabled setting or
        ' missing store still uses up the single attempt. Only an unfinished initial load leaves
        ' it for a later call.
        If _voteAutoOpened OrElse Not _monitor.IsInitialLoadComplete Then Return
        _voteAutoOpened = True
        If Not _settings.Ui.AutoOpenVoteSite OrElse Not _voteStore.Exists() Then Return
        ' Skips when the picked date is not today, unless the current hour is before 5.
        If _datePicker.Value.Date <> _clock.Now.Date AndAlso _clock.Now.Hour >= 5 Then Return
        Dim race = NextOpenRace()
        If Not race.HasValue Then Return
        Dim form = EnsureVoteForm(False)
        If form Is Nothing Then Return
        AppendLog(_clock.Now, "投票サイトにログインして、購入可能額を読みます（投票サイトの画面は最小化で開きます。設定で止められます）。")
        form.OpenRaceAsync(race.Value, False)
    End Sub

    'カートに載せる買い目の、最新のオッズ
    Private Function OddsForCart(race As RaceKey, bt As BetType, combination As String) As OddsValue?
        Dim snapshot = _monitor.History.Latest(race, bt)
        If snapshot Is Nothing Then Return Nothing
        Dim odds As OddsValue
        ' Returns Nothing when there is no snapshot yet or the combination is not in it.
        If Not snapshot.Values.TryGetValue(combination, odds) Then Return Nothing
        Return odds
    End Function

    '投票サイトの画面を用意する（なければ作る）。activate が False なら最小化のまま開く。
    Private Function EnsureVoteForm(Optional activate As Boolean = True) As VoteForm
        ' Event handlers are attached only when the form is created, so a reused form is never
        ' subscribed twice.
        If _voteForm Is Nothing OrElse _voteForm.IsDisposed Then
            _voteForm = New VoteForm(VoteSiteInfo.Official, _voteStore,
                                     Function(race As RaceKey) _client.GetRaceSiteKeyAsync(race, CancellationToken.None),
                                     Path.Combine(_settings.LogDirectory, "Raw", "VotePage"),
                                     _settings.Purchase.CurrentMode())
            AddHandler _voteForm.LogMessage, Sub(s, msg) AppendLog(_clock.Now, msg)
            AddHandler _voteForm.BalanceRead, Sub(s, balance) OnBalanceRead(balance)
            ' The window state is set to minimized before Show, so it opens minimized.
            If Not activate Then
                _voteForm.WindowState = FormWindowState.Minimized
            End If
            _voteForm.Show(Me)
        End If
        ' When not activating, an existing form is returned as it is, even if it is minimized.
        If Not activate Then Return _voteForm
        If _voteForm.WindowState = FormWindowState.Minimized Then
            _voteForm.WindowState = FormWindowState.Normal
        End If
        _voteForm.Activate()
        Return _voteForm
    End Function

#End Region

#Region "ライブ中継"

    '開催場のライブ中継を開く（すでに開いていれば前面に出す）
    Private Sub OpenLive(placeCode As Integer)
        Dim live As LiveWindow = Nothing
        ' Keeps one live window per place code. A disposed entry is replaced by a new window.
        If _liveWindows.TryGetValue(placeCode, live) AndAlso Not live.IsDisposed Then
            If live.WindowState = FormWindowState.Minimized Then
                live.WindowState = FormWindowState.Normal
            End If
            live.Activate()
            Return
        End If
        Dim day = _datePicker.Value.Date
        Dim venue = _monitor.GetVenues().FirstOrDefault(Function(v) v.PlaceCode = placeCode)
        ' Falls back to the place code when the venue is unknown or its broadcast code is not
        ' positive.
        Dim broadcastCode = If(venue IsNot Nothing AndAlso venue.BroadcastCode > 0, venue.BroadcastCode, placeCode)
        ' The heading is passed as a function, so it is worked out each time the live window asks
        ' for it.
        live = New LiveWindow(day, placeCode, broadcastCode, Function() LiveHeading(placeCode))
        AddHandler live.LogMessage, Sub(s, msg) AppendLog(_clock.Now, msg)
        ' Removing the entry on close lets the next OpenLive create a fresh window.
        AddHandler live.FormClosed, Sub(s, e) _liveWindows.Remove(placeCode)
        _liveWindows(placeCode) = live
        live.Show(Me)
        AppendLog(_clock.Now, $"{VenueCatalog.VenueName(placeCode)}のライブ中継を開きました。")
    End Sub

    'ライブ中継の画面の見出し（今のレース、なければ次のレース）
    Private Function LiveHeading(placeCode As Integer) As String
        Dim now = _clock.Now
        Dim races = _monitor.GetRaces() _
            .Where(Function(r) r.Key.PlaceCode = placeCode) _
            .OrderBy(Function(r) r.Deadline) _
            .ToList()
        ' The current race is the last one whose deadline passed less than 10 minutes ago. With
        ' deadlines 10:00 and 10:05 and the time 10:07, both qualify and 10:05 is chosen. A
        ' current race is preferred over the next one.
        Dim current = races.LastOrDefault(Function(r) r.Deadline <= now AndAlso now < r.Deadline.AddMinutes(10))
        Dim upcoming = races.FirstOrDefault(Function(r) r.Deadline > now)
        Dim venueName = VenueCatalog.VenueName(placeCode)
        If current IsNot Nothing Then
            Return $"{venueName} {current.Key.RaceNo}R（{current.Deadline:HH:mm} 締切）"
        ElseIf upcoming IsNot Nothing Then
            Return $"{venueName}　次 {upcoming.Key.RaceNo}R {upcoming.Deadline:HH:mm} 締切（{Theme.FormatRemaining(upcoming.Deadline - now)}）"
        Else
            Return $"{venueName}　本日のレースは終わりました"
        End If
    End Function

    '開催場の一覧をメニューにして、ライブ中継を選ばせる
    Private Sub ShowLiveMenu()
        _liveMenu.Items.Clear()
        Dim now = _clock.Now
        Dim venues = _monitor.GetVenues().OrderBy(Function(v) v.PlaceCode).ToList()
        ' Adds a single placeholder item while no venues are loaded yet.
        If venues.Count = 0 Then
            Theme.AddMenuItem(_liveMenu, "開催場を読み込んでいます…", Nothing, "", False)
        End If
        Dim races = _monitor.GetRaces()
        For Each venue In venues
            Dim placeCode = venue.PlaceCode
            Dim nextRace = races _
                .Where(Function(r) r.Key.PlaceCode = placeCode AndAlso r.Deadline > now) _
                .OrderBy(Function(r) r.Deadline) _
                .FirstOrDefault()
            Dim zone = If(venue.TimeZoneLabel = "", "", $"（{venue.TimeZoneLabel}）")
            ' A cancelled venue shows "中止" first. Otherwise it shows "本日終了" when no deadline
            ' remains, or the next race number and deadline.
            Dim state = If(venue.Cancelled, "中止",
                           If(nextRace Is Nothing, "本日終了", $"次 {nextRace.Key.RaceNo}R {nextRace.Deadline:HH:mm}"))
            ' placeCode is a local inside the loop, so each menu item's lambda keeps its own
            ' venue.
            Theme.AddMenuItem(_liveMenu, $"{venue.Name} {venue.Grade}{zone}", Sub() OpenLive(placeCode), state, True)
        Next
        _liveMenu.Show(_liveButton, New Point(0, _liveButton.Height))
    End Sub

    Private Sub OnVenueMenuOpening(sender As Object, e As CancelEventArgs)
        _venueMenu.Items.Clear()
        Dim source = _venueMenu.SourceControl
        ' The menu opens only for a control whose Tag is an Integer place code. Anything else
        ' cancels the opening.
        If source Is Nothing OrElse Not TypeOf source.Tag Is Integer Then
            e.Cancel = True
            Return
        End If
        Dim placeCode = CInt(source.Tag)
        Theme.AddMenuItem(_venueMenu, $"{VenueCatalog.VenueName(placeCode)}のライブ中継を開く", Sub() OpenLive(placeCode), "", True)
    End Sub

#End Region

#Region "外部のページ"

    Private Sub OpenOfficialSite()
        OpenUrl(KeirinUrls.TopPage, "公式サイト（KEIRIN.JP）")
    End Sub

    Private Sub OpenUrl(url As String, what As String)
        Try
            ' UseShellExecute lets the system's default handler open the URL. If that fails, the
            ' Win32Exception is logged instead of thrown.
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
            AppendLog(_clock.Now, $"{what}を開きました: {url}")
        Catch ex As Win32Exception
            AppendLog(_clock.Now, $"[注意] {what}を開けませんでした: {ex.Message}")
        End Try
    End Sub

    'レース一覧の右クリックメニュー
    Private Sub OnRaceListMouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then Return
        ' Right-clicking where there is no race row does nothing.
        Dim info = _raceList.RaceAt(e.Location)
        If info Is Nothing Then Return
        Dim key = info.Key
        _raceMenu.Items.Clear()
        ' The buy item first goes through SelectRaceFromOutside, then opens the purchase window
        ' for the same key.
        Theme.AddMenuItem(_raceMenu, $"{key.DisplayName} の車券を買う",
                          Sub()
                              SelectRaceFromOutside(key)
                              OpenBuyTicketFor(key)
                          End Sub, "", True)
        Theme.AddMenuItem(_raceMenu, $"{key.VenueName}のライブ中継を開く", Sub() OpenLive(key.PlaceCode), "", True)
        Theme.AddMenuItem(_raceMenu, $"{key.DisplayName} を投票サイトで開く",
                          Sub()
                              Dim form = EnsureVoteForm(True)
                              If form IsNot Nothing Then form.OpenRaceAsync(key, True)
                          End Sub, "", True)
        _raceMenu.Items.Add(New ToolStripSeparator())
        Theme.AddMenuItem(_raceMenu, "公式サイト（KEIRIN.JP）を開く", AddressOf OpenOfficialSite, "", True)
        _raceMenu.Show(_raceList, e.Location)
    End Sub

#End Region

End Class
