' Drives the odds grid, the header countdown and the two-panel live view from the race monitor's
' data. RefreshOdds turns the stored odds history for the selected race and bet type into grid
' rows and a status line. UpdateHeader finds the nearest future deadline. UpdateLive chooses the
' automatic or manual path, and that path decides which race each panel shows. It then refreshes
' each panel's purchased bets from the purchase ledger and results. The _liveTop and _liveBottom
' fields trade objects in SwapLivePanels, so code that runs after a swap sees the upper panel in
' _liveTop.
Imports System.IO
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Purchase
Imports BrisaNix.Core.Results
Imports BrisaNix.Core.Racers
Imports BrisaNix.Core.Settings

Partial Friend NotInheritable Class MainForm
    Inherits Form

    ''' <summary>
    ''' Clears the grid when no race is selected. Otherwise it shows the racer strip first, so the
    ''' strip updates even when no odds have arrived yet.
    ''' </summary>
    Private Sub RefreshOdds()
        If Not _selectedRace.HasValue Then
            _grid.SetRows(New List(Of OddsRow))
            _gridInfo.Text = ""
            Return
        End If
        Dim key = _selectedRace.Value
        Dim history = _monitor.History
        Dim race = _monitor.GetRace(key)

        ' 上段にレースの選手情報を出す
        _racerStrip.SetData(race, _racerInfo.GetRaceCard(key))

        Dim latest = history.Latest(key, _selectedBetType)
        ' With no snapshot yet, the "not sold" message is shown only when the sold list is known
        ' and lacks this bet type. A Nothing list means the types are not known yet, so the
        ' loading text is shown instead.
        If latest Is Nothing Then
            _grid.SetRows(New List(Of OddsRow))
            Dim sold = _monitor.GetSoldBetTypes(key)
            _gridInfo.Text = If(sold IsNot Nothing AndAlso Not sold.Contains(_selectedBetType),
                $"このレースでは{BetTypeInfo.DisplayName(_selectedBetType)}を発売していません（7車立てのレースには、枠番の車券がありません）。",
                "オッズを取得しています…")
            Return
        End If

        Dim series = history.Series(key, _selectedBetType)
        Dim thresholds = _settings.Movers
        ' Passing series.Count - 1 asks for rows computed at the newest snapshot in the series,
        ' using the thresholds currently in settings.
        Dim topRows = TopMovers.BuildRows(series, series.Count - 1, thresholds)
        Dim rows = topRows.Select(Function(r) New OddsRow With {
                             .Popularity = r.Popularity, .Combination = r.Combination,
                             .Odds = r.Odds, .PrevPct = r.PrevPct, .FiveMinPct = r.FiveMinPct,
                             .StartPct = r.StartPct, .TopPct = r.TopPct, .TopRank = r.TopRank
                         }).ToList()
        _grid.SetTopCount(thresholds.TopCount)
        _grid.SetRows(rows)
        Dim stateText As String
        Select Case latest.State
            Case OddsPageState.Live
                ' When the site reported no update time, a dash is shown in its place.
                stateText = $"発売中（サイトのオッズ更新 {If(latest.SiteUpdatedAt.HasValue, latest.SiteUpdatedAt.Value.ToString("hh\:mm"), "-")}）"
            Case OddsPageState.Final
                stateText = "確定オッズ"
            Case Else
                stateText = "まだオッズがありません（発売前）"
        End Select
        Dim checkedAt = history.LastCheckedAt(key, _selectedBetType)
        ' Formats the thresholds with their own masks. For example, TopMinDropPct 12.5 prints as
        ' "12.5" and 10 prints as "10", while MaxOdds 49.6 rounds to "50".
        _gridInfo.Text = $"{stateText}    最終確認 {checkedAt:HH:mm:ss}    推移 {series.Count} 回    " &
            $"※下落TOP{thresholds.TopCount}は{TopBasisName(thresholds.TopBasis)}の下落が大きい順" &
            $"（{thresholds.MaxOdds:0}倍以下・{thresholds.TopMinDropPct:0.#}%以上の下落）"
    End Sub

    ''' <summary>
    ''' Any value other than SinceStart or Previous falls through to the five-minute label.
    ''' </summary>
    Friend Shared Function TopBasisName(basis As TopMoverBasis) As String
        Select Case basis
            Case TopMoverBasis.SinceStart : Return "監視開始比"
            Case TopMoverBasis.Previous : Return "前回比"
            Case Else : Return "5分前比"
        End Select
    End Function

    ' 選手コードをキーに選手写真の画像を返す（キャッシュがあればそれを、
    ' 無ければ選手情報から読んで表示用にデコードする）。写真が無いか読めなければ Nothing。
    Private Function GetPhotoImage(playerCode As String) As Image
        ' An empty code returns Nothing without touching the cache.
        If String.IsNullOrEmpty(playerCode) Then Return Nothing
        Dim cached As Image = Nothing
        ' A cache hit returns the shared Image instance, so disposing it would break later callers
        ' that get the same object.
        If _photoCache.TryGetValue(playerCode, cached) Then Return cached
        Dim bytes = _racerInfo.GetPhoto(playerCode)
        ' Nothing is cached when bytes are missing or fail to decode, so a later call tries the
        ' lookup again.
        If bytes Is Nothing Then Return Nothing
        Try
            ' Image.FromStream の画像は入力ストリームの寿命と紐づくため、Bitmap へコピーして
            ' メモリストリームは解放する。
            Using ms As New MemoryStream(bytes)
                Using img As Image = Image.FromStream(ms)
                    cached = New Bitmap(img)
                End Using
            End Using
        Catch ex As ArgumentException
            Return Nothing
        End Try
        _photoCache(playerCode) = cached
        Return cached
    End Function

    ' ヘッダー: 最寄りの締切までのカウントダウンと、監視ON/OFF表示を更新する。
    Private Sub UpdateHeader(now As DateTime)
        ' Considers every race the monitor knows, with no venue-enabled filter, unlike the
        ' automatic live path.
        Dim nextRace = _monitor.GetRaces().
            Where(Function(r) r.Deadline > now).
            OrderBy(Function(r) r.Deadline).
            FirstOrDefault()
        If nextRace Is Nothing Then
            SetText(_nextLabel, "次の締切")
            SetText(_countdownLabel, "--:--")
            SetFore(_countdownLabel, Theme.FaintColor)
        Else
            Dim remaining = nextRace.Deadline - now
            SetText(_nextLabel, $"次の締切  {nextRace.Key.VenueName} {nextRace.Key.RaceNo}R  {nextRace.Deadline:HH:mm}")
            ' Shows hours only when at least one hour remains. For example, 1 h 5 m 3 s shows
            ' "1:05:03" and 4 m 7 s shows "04:07".
            SetText(_countdownLabel, If(remaining.TotalHours >= 1, remaining.ToString("h\:mm\:ss"), remaining.ToString("mm\:ss")))
            ' Colour bands: up to 60 s left is red, up to 300 s is amber, and anything longer uses
            ' the normal text colour. For example, 90 s is amber.
            SetFore(_countdownLabel, If(remaining.TotalSeconds <= 60, Theme.RedColor,
                If(remaining.TotalSeconds <= 300, Theme.AmberColor, Theme.TextColor)))
        End If
        _statusPill.SetRunning(_monitor.IsRunning)
    End Sub

    ' ライブ画面を更新する。アプリが選ぶモード（既定）と、各パネルのコンボで選ぶ
    ' モード（OFF）をそれぞれ反映し、映すレースと手持ちの買い目を更新する。
    Private Sub UpdateLive(now As DateTime)
        ' 映すレースが変わったとき、または2秒おきに、手持ちの買い目の表示を更新する。
        Dim raceChanged = If(_autoLive.Checked, UpdateLiveAuto(now), UpdateLiveManual(now))
        ' _liveBetsCheckedAt starts at Date.MinValue, so the first call is always due.
        Dim betsDue = now - _liveBetsCheckedAt >= TimeSpan.FromSeconds(2)
        If betsDue Then _liveBetsCheckedAt = now
        ' Both panels refresh together, so a race change on either panel also refreshes the other.
        ' For example, after a check at 10:00:00, a call at 10:00:01.5 is skipped unless the race
        ' changed, and a call at 10:00:02 runs.
        If betsDue OrElse raceChanged Then
            UpdateLiveBets(_liveTop)
            UpdateLiveBets(_liveBottom)
        End If
    End Sub

    ''' <summary>
    ''' Returns False and changes nothing until the monitor's initial load is complete. After that,
    ''' only races at enabled venues are planned. Item1 and Item2 of the plan are the races for the
    ''' two slots.
    ''' </summary>
    Private Function UpdateLiveAuto(now As DateTime) As Boolean
        Dim changed = False
        If _monitor.IsInitialLoadComplete Then
            Dim races = _monitor.GetRaces().
                Where(Function(r) _settings.Monitor.IsVenueEnabled(r.Key.PlaceCode)).
                ToList()
            Dim plan = LiveFollow.Plan(races, now)
            ' 時間割が動いたら[トップ変え]による並び替えを解除する（次へ進んだら元に戻す）。
            If _liveSwappedRace.HasValue AndAlso
               (plan.Item1 Is Nothing OrElse plan.Item2 Is Nothing OrElse
                plan.Item1.Key <> _liveSwappedRace.Value) Then
                _liveSwappedRace = Nothing
            End If
            ' While a swap is active, the plan's second race goes to the top panel and the first
            ' goes to the bottom.
            Dim topRace = If(_liveSwappedRace IsNot Nothing, plan.Item2, plan.Item1)
            Dim bottomRace = If(_liveSwappedRace IsNot Nothing, plan.Item1, plan.Item2)
            ' 配信映像は会場ごとに一つを共有するため、両パネルに同じ会場を入れない。
            KeepLiveStreams(If(topRace Is Nothing, 0, topRace.Key.PlaceCode),
                            If(bottomRace Is Nothing, 0, bottomRace.Key.PlaceCode))
            ' Swaps the panels before showing races, so a venue that is already playing on the
            ' other panel moves with its panel instead of being reloaded.
            If topRace IsNot Nothing Then
                ' When there is no top race, the waiting text replaces the panel only if it shows
                ' no venue, so a panel still showing a venue keeps it.
                changed = ShowLiveRace(_liveTop, topRace)
            ElseIf _liveTop.Venue = 0 Then
                _liveTop.ShowWaiting(NextDeadlineText(races, now), "")
            End If
            If bottomRace IsNot Nothing Then
                ' ShowLiveRace is placed before OrElse so it always runs; reversing the operands
                ' would skip updating the panel once changed was True.
                changed = ShowLiveRace(_liveBottom, bottomRace) OrElse changed
            ElseIf _liveBottom.Venue = 0 OrElse _liveBottom.Venue = _liveTop.Venue Then
                changed = _liveBottom.Race IsNot Nothing OrElse changed
                _liveBottom.ShowWaiting("別の場のレースが締切になると、上に映していたレースがここへ移ります（音は上の画面だけ）。", "")
            End If
        End If
        Return changed
    End Function

    ''' <summary>
    ''' Reloads the venue lists on every call. The saved venues are restored only once, and only
    ''' after at least one venue is known, because selecting a venue before the list fills would
    ''' have nothing to match.
    ''' </summary>
    Private Function UpdateLiveManual(now As DateTime) As Boolean
        Dim venues = LiveVenueChoices()
        _liveTop.SetVenues(venues)
        _liveBottom.SetVenues(venues)
        ' 会場の一覧が集まった時点で一度だけ、設定から会場を復元する。
        If _liveRestorePending AndAlso venues.Count > 0 Then
            _liveRestorePending = False
            _liveTop.SelectedVenue = _settings.Ui.LiveTopVenue
            _liveBottom.SelectedVenue = _settings.Ui.LiveBottomVenue
        End If

        Dim races = _monitor.GetRaces()
        Dim changed = False
        For Each panel In {_liveTop, _liveBottom}
            ' 会場が未選択 (0) なら、待機表示にする。
            Dim venue = panel.SelectedVenue
            ' A panel with no selected venue reports a change only if it was showing a race
            ' before.
            If venue = 0 Then
                changed = panel.Race IsNot Nothing OrElse changed
                panel.ShowWaiting("", If(panel Is _liveTop, "上の画面（音あり）: 会場を選ぶと、ここに映します",
                                         "下の画面（音なし）: 会場を選ぶと、ここに映します"))
                Continue For
            End If
            Dim race = LiveFollow.CurrentRace(races, venue, now)
            ' With no current race at the chosen venue, the panel shows the venue only when it is
            ' not already on it, which avoids reloading the same stream on every tick.
            If race Is Nothing Then
                If panel.Venue <> venue Then
                    panel.ShowVenue(_datePicker.Value.Date, venue,
                                    BroadcastCodeOf(venue), VenueCatalog.VenueName(venue))
                End If
            Else
                changed = ShowLiveRace(panel, race) OrElse changed
            End If
        Next
        ' Re-lays out on each manual update, because panel collapse states and the bets box depend
        ' on what the panels now show.
        LayoutLive()
        Return changed
    End Function

    ' 手動モードの会場選択肢（当日の全会場）。
    Private Function LiveVenueChoices() As List(Of KeyValuePair(Of Integer, String))
        ' Cancelled venues stay in the list, marked with a suffix, and the list is ordered by
        ' place code.
        Return _monitor.GetVenues().
            OrderBy(Function(v) v.PlaceCode).
            Select(Function(v) New KeyValuePair(Of Integer, String)(
                v.PlaceCode, v.Name & If(v.Cancelled, "（中止）", ""))).
            ToList()
    End Function

    ' 会場の配信コードを返す。配信コードが無ければ場所コードをそのまま使う。
    Private Function BroadcastCodeOf(placeCode As Integer) As Integer
        Dim entry = _monitor.GetVenues().
            FirstOrDefault(Function(v) v.PlaceCode = placeCode)
        ' Falls back to the place code when the venue is unknown or its broadcast code is zero or
        ' negative.
        If entry Is Nothing OrElse entry.BroadcastCode <= 0 Then
            Return placeCode
        End If
        Return entry.BroadcastCode
    End Function

    ' 配信映像は会場ごとに一つを共有するため、上に入る会場がいま下に映っている
    ' （または下に入る会場がいま上に映っている）なら、上下のパネルを入れ替えて映像を保つ。
    Private Sub KeepLiveStreams(topVenue As Integer, bottomVenue As Integer)
        Dim shownTop = _liveTop.Venue, shownBottom = _liveBottom.Venue
        ' Example: the top panel should show venue 3, the bottom shows 3 and the top shows 5, so
        ' the panels swap and venue 3's stream ends up on top. Zero means no venue and never
        ' triggers a swap.
        If (topVenue > 0 AndAlso topVenue = shownBottom AndAlso topVenue <> shownTop) OrElse
           (bottomVenue > 0 AndAlso bottomVenue = shownTop AndAlso bottomVenue <> shownBottom) Then
            SwapLivePanels()
        End If
    End Sub

    ' ライブ画面の[トップ変え]ボタン。自動モードでは「時間割の次のレースを上に映す」、
    ' OFF のモードでは「上下のパネルを入れ替える」。
    Private Sub OnLiveSwap()
        Dim now = _clock.Now
        ' In automatic mode the button toggles. It records the plan's first race key to start a
        ' swap, or clears it. It uses the same enabled-venue filter as UpdateLiveAuto so the
        ' recorded key matches that plan.
        If _autoLive.Checked Then
            Dim races = _monitor.GetRaces().
                Where(Function(r) _settings.Monitor.IsVenueEnabled(r.Key.PlaceCode))
            Dim plan = LiveFollow.Plan(races, now)
            ' 入れ替えていなければ、次のレースを上に映す。入れ替え中なら元に戻す。
            _liveSwappedRace = If(_liveSwappedRace Is Nothing AndAlso plan.Item1 IsNot Nothing,
                plan.Item1.Key, CType(Nothing, RaceKey?))
        Else
            SwapLivePanels()
            ' After a manual swap, the saved venues are updated so the settings follow the new
            ' upper and lower positions.
            SaveLiveVenues()
        End If
        ' Applies the change at once instead of waiting for the next update.
        UpdateLive(now)
    End Sub

    Private Sub OnLiveVenueSelected()
        ' 自分で選んだ会場をライブ画面用の会場として保存する（次回起動時に復元）。
        ' 設定復元の保留中にユーザーが触ったら、その選択を優先する。
        _liveRestorePending = False
        SaveLiveVenues()
        UpdateLive(_clock.Now)
    End Sub

    ' 手動モードのライブ会場（上下のパネルで選んでいる会場）を設定へ保存する。
    Private Sub SaveLiveVenues()
        _settings.Ui.LiveTopVenue = _liveTop.SelectedVenue
        _settings.Ui.LiveBottomVenue = _liveBottom.SelectedVenue
    End Sub

    ' 映すレースが変わったときだけパネルに反映する。変化したかを返す。
    Private Function ShowLiveRace(panel As LivePanel, race As RaceInfo) As Boolean
        ' Compares race keys. The same race is not shown again, and False is returned.
        If panel.Race.HasValue AndAlso panel.Race.Value = race.Key Then Return False
        panel.ShowRace(race, BroadcastCodeOf(race.Key.PlaceCode))
        Return True
    End Function

    ''' <summary>
    ''' Picks the earliest deadline after now among the given races, which in automatic mode are
    ''' only the enabled venues.
    ''' </summary>
    Private Shared Function NextDeadlineText(races As IEnumerable(Of RaceInfo), now As DateTime) As String
        Dim nextRace = races.
            Where(Function(r) r.Deadline > now).
            OrderBy(Function(r) r.Deadline).
            FirstOrDefault()
        If nextRace IsNot Nothing Then
            Return $"次の締切（{nextRace.Key.VenueName} {nextRace.Key.RaceNo}R {nextRace.Deadline:HH:mm}）になったら、その場のライブを映します。"
        End If
        Return "締切になったレースの場のライブを、ここに映します。"
    End Function

    ' 上下のライブパネルを入れ替える（画面の上下の位置を入れ替え、フラグを合わせる）。
    Private Sub SwapLivePanels()
        ' Child order sets the docking order, so swapping the two indexes swaps the panels' screen
        ' positions. The fields are then exchanged so _liveTop names the upper panel again, and
        ' IsMain moves with it.
        Dim host = _liveTop.Parent
        Dim topIndex = host.Controls.GetChildIndex(_liveTop)
        Dim bottomIndex = host.Controls.GetChildIndex(_liveBottom)
        ' Layout is suspended so no layout pass runs between the two SetChildIndex calls.
        host.SuspendLayout()
        host.Controls.SetChildIndex(_liveTop, bottomIndex)
        host.Controls.SetChildIndex(_liveBottom, topIndex)
        Dim t = _liveTop
        _liveTop = _liveBottom
        _liveBottom = t
        _liveTop.IsMain = True
        _liveBottom.IsMain = False
        host.ResumeLayout()
    End Sub

    ' ライブの映像の高さを決める。
    Private Sub LayoutLive()
        Dim host = _liveTop.Parent
        ' Does nothing until the panels have a parent.
        If host Is Nothing Then Return
        ' Dock 構成なので幅・位置はレイアウトが決める。ここでは映像の高さを決める。
        Dim zones = {_liveTop, _liveBottom}
        Dim visibleCount = zones.Count(Function(p) Not p.IsCollapsed)

        ' 手動モードで映像が一つも出ていないあいだは、賭け情報欄を出す。
        Dim betsShown = Not _autoLive.Checked AndAlso visibleCount = 0
        ' _betsShown starts as Nothing, so the first call always applies visibility. Later calls
        ' do work only when the value flips.
        If _betsShown Is Nothing OrElse _betsShown.Value <> betsShown Then
            _betsShown = betsShown
            _betsTitle.Visible = betsShown
            _betsBox.Visible = betsShown
            _betsCheckedAt = Date.MinValue ' 次の更新で中身を作り直させる
        End If

        ' 映像は横16:縦9。ただし残りの高さを表示中のパネルで等分した高さを超えない（最低120）。
        Dim innerWidth = _liveTop.ClientSize.Width - _liveTop.Padding.Horizontal
        ' Space the video cannot use: host padding, the live bar, two fixed pixel amounts, both
        ' panel headers with padding, and both bets areas.
        Dim overhead = host.Padding.Vertical + _liveBar.Height +
                       22 + 64 +
                       2 * (LivePanel.HeaderHeight + _liveTop.Padding.Vertical) +
                       _liveTop.BetsHeight + _liveBottom.BetsHeight
        ' Example: innerWidth 640 gives 360 by 16:9. With host height 900, overhead 300 and two
        ' visible panels, each gets 300. The result is max(120, min(360, 300)) = 300. With no
        ' visible panels it is 0.
        Dim videoHeight = If(visibleCount = 0, 0,
            Math.Max(120, Math.Min((innerWidth * 9) \ 16, (host.ClientSize.Height - overhead) \ visibleCount)))
        _liveTop.VideoHeight = If(_liveTop.IsCollapsed, 0, videoHeight)
        _liveBottom.VideoHeight = If(_liveBottom.IsCollapsed, 0, videoHeight)
    End Sub

    ' [自動] のオン・OFFを反映する。OFFのときは、自動中に映っていた会場を
    ' 上下それぞれの会場選択の初期値にする（いま映っている場を選び直すのと同じ状態）。
    Private Sub ApplyAutoLive()
        ' When switching to manual with nothing on screen, the restore is left to
        ' UpdateLiveManual. Otherwise each panel selects the venue it already shows, and the
        ' selections are saved.
        Dim manual = Not _autoLive.Checked
        If manual Then
            If _liveTop.Venue = 0 AndAlso _liveBottom.Venue = 0 Then
                ' まだ何も映していない: 会場の一覧が集まったら UpdateLive が設定から復元する（_liveRestorePending）。
                _liveRestorePending = True
            Else
                Dim venues = LiveVenueChoices()
                For Each panel In {_liveTop, _liveBottom}
                    panel.SetVenues(venues)
                    panel.SelectedVenue = panel.Venue
                Next
                _liveRestorePending = False
                SaveLiveVenues()
            End If
        End If
        _liveTop.ManualMode = manual
        _liveBottom.ManualMode = manual
        ' The swap override is cleared in both directions, so a swap made in automatic mode never
        ' carries over.
        _liveSwappedRace = Nothing ' [トップ変え]の解除
        LayoutLive()
        UpdateLive(_clock.Now)
    End Sub

    ' ライブ画面の各パネルに、そのパネルが映しているレースで買った買い目を表示する。
    ' 払戻が出ていれば、的中かどうかも出す。
    Private Sub UpdateLiveBets(panel As LivePanel)
        ' Ledger entries match on the race key's string form. A race with no entries clears the
        ' panel's bets area.
        If Not panel.Race.HasValue Then Return
        Dim key = panel.Race.Value
        Dim raceId = key.ToString()
        Dim entries = _purchaseLedger.Entries(key.RaceDate).
            Where(Function(e) e.Race = raceId).
            ToList()
        If entries.Count = 0 Then
            panel.SetBets("", "", False, Nothing)
            Return
        End If
        Dim judge = ""
        Dim isHit = False
        Dim result = _results.GetResults(key.RaceDate).
            FirstOrDefault(Function(r) r.Race.ToString() = raceId)
        ' The result is judged only when payouts exist. Before that the judge text stays empty and
        ' the race counts as not hit.
        If result IsNot Nothing AndAlso result.Payouts.Count > 0 Then
            Dim hits = entries.SelectMany(Function(e) Judger.JudgeEntry(e, result)).ToList()
            isHit = hits.Count > 0
            judge = If(isHit, "的中！ " & String.Join("、", hits),
                       $"結果 {result.OrderText}　はずれ")
        End If
        ' The count adds up combinations across entries. For example, two entries with 3 and 4
        ' combinations give 7 points, and a total of 12300 yen prints as "12,300円".
        Dim total = entries.Sum(Function(e) e.Combinations.Count)
        Dim betsTotalText = $"買い目 {total}点 計 {entries.Sum(Function(e) e.TotalYen):#,0}円"
        ' 拡大表示用の買い目内訳（買い目ごとに1行）。
        Dim detail = betsTotalText & Environment.NewLine &
            String.Join(Environment.NewLine, entries.Select(AddressOf BetLine))
        ' The panel receives a summary grouped by bet type, plus a detail text with one BetLine
        ' per entry for the enlarged view.
        panel.SetBets(betsTotalText & Environment.NewLine & String.Join(Environment.NewLine, LiveBetLines(entries)),
                      judge, isHit, detail)
    End Sub

    ' ライブ画面の買い目行: 式別ごとに「式別  組み合わせ1, 組み合わせ2, …」。
    Private Shared Function LiveBetLines(entries As IEnumerable(Of LedgerEntry)) As IEnumerable(Of String)
        ' Entries of the same bet type are merged into one line, and duplicate combinations are
        ' not removed.
        Return entries.GroupBy(Function(e) e.BetType).
            OrderBy(Function(g) g.Key).
            Select(Function(g) $"{BetTypeInfo.DisplayName(g.Key)}{BetTypeInfo.CodeOf(g.Key)}  " &
                               String.Join(", ", g.SelectMany(Function(e) e.Combinations)))
    End Function
End Class
