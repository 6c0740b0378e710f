' Builds the window's right-hand column (two live video panes, the results and bets box, and the
' log), saves and restores window placement, and runs the once-a-second screen refresh. Background
' monitor events never touch controls directly: PostToUi marshals them to the UI thread, where
' they only set dirty flags. OnUiTick then reads and clears those flags, rebuilds the race list
' and odds grid as needed, follows the nearest deadline, and updates live, bets, header and status
' text. OnShown starts the monitor, the results collector and the timer on the date in the picker.
' Venue toggles rewrite the monitored set in settings, and SelectRace is the single entry point
' for changing the shown race.
Imports BrisaNix.Core.Keirin
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Settings
Imports BrisaNix.Core.Updates

Partial Friend NotInheritable Class MainForm
    Inherits Form

    ''' <summary>右側の列（ライブ映像、結果と買い目、ログ）</summary>
    Private Function BuildSide() As Control
        ' The column has a fixed width of 640 and is docked right; its children are added further
        ' down in reverse visual order.
        Dim holder As New Panel With {.Dock = DockStyle.Right, .Width = 640, .Padding = New Padding(6, 0, 12, 12), .BackColor = Theme.BgColor}

        ' 結果と買い目
        _betsTitle.Text = "選んだレースの結果と、記録した買い目"
        _betsTitle.Dock = DockStyle.Top
        _betsTitle.Height = 24
        _betsTitle.ForeColor = Theme.DimColor
        _betsTitle.Font = Theme.SmallFont
        _betsTitle.TextAlign = ContentAlignment.BottomLeft
        _betsBox.Dock = DockStyle.Top
        _betsBox.Height = 190
        _betsBox.Multiline = True
        _betsBox.ReadOnly = True
        _betsBox.ScrollBars = ScrollBars.Vertical
        _betsBox.WordWrap = True
        Theme.StyleTextBox(_betsBox)
        _betsBox.Font = Theme.UiFont

        ' ログ
        Dim logTitle As New Label With {.Text = "ログ", .Dock = DockStyle.Top, .Height = 22, .ForeColor = Theme.DimColor, .Font = Theme.SmallFont, .TextAlign = ContentAlignment.BottomLeft}
        _logBox.Dock = DockStyle.Fill
        _logBox.Multiline = True
        _logBox.ReadOnly = True
        _logBox.ScrollBars = ScrollBars.Vertical
        _logBox.WordWrap = True
        Theme.StyleTextBox(_logBox)
        _logBox.Font = Theme.SmallFont

        ' ライブ映像は上下2つ。上に「締切で自動切り替え」と、ライブを大きくするボタンを1行にまとめる
        _autoLive.Text = "締切になったレースのライブに自動で切り替える（上が最新・音は上だけ）"
        _toolTip.SetToolTip(_autoLive, "チェックあり: 次のレースが締切になると、そのレースを上に映し、上に映していたレースを下へ移します。" & Environment.NewLine &
            "チェックなし: 上下それぞれの会場を、自分で選びます（「映さない」を選んだ画面は畳みます。2画面とも映さないときは、選んだレースの結果と買い目の欄を出します）。")
        _autoLive.AutoSize = True
        _autoLive.Location = New Point(0, 4)
        _autoLive.ForeColor = Theme.DimColor
        _autoLive.Font = Theme.SmallFont
        _autoLive.Checked = _settings.Ui.AutoLive
        ' The new state is stored in settings first, so ApplyAutoLive sees the value the user just
        ' chose.
        AddHandler _autoLive.CheckedChanged, Sub(s, e)
                                                 _settings.Ui.AutoLive = _autoLive.Checked
                                                 ApplyAutoLive()
                                             End Sub
        ' 上の出走表を畳んでライブを大きくする（クリックでトグル）
        _foldTop.Size = New Size(138, 22)
        _foldTop.Dock = DockStyle.Right
        Theme.StyleButton(_foldTop)
        _foldTop.Font = Theme.SmallFont
        _toolTip.SetToolTip(_foldTop, "上の出走表を畳んで、ライブ映像を大きくします（もう一度押すと戻ります）")
        ' Each click flips LiveWide; ApplyFold then hides or shows the top band and resizes the
        ' live panes to match.
        AddHandler _foldTop.Click, Sub(s, e)
                                       _settings.Ui.LiveWide = Not _settings.Ui.LiveWide
                                       ApplyFold()
                                   End Sub
        Dim liveBar As New Panel With {.Dock = DockStyle.Top, .Height = 26}
        ' The button goes first, so it stays on top of the check box's long text.
        liveBar.Controls.Add(_foldTop)
        liveBar.Controls.Add(_autoLive)
        _liveBar = liveBar

        ' Both panes are wired the same way; ManualMode is simply the inverse of AutoLive as it
        ' stands when the column is built.
        For Each lp In {_liveTop, _liveBottom}
            lp.Dock = DockStyle.Top
            lp.ManualMode = Not _settings.Ui.AutoLive
            ' Pane messages go to the same log as the rest of the form, stamped with the corrected
            ' clock time.
            AddHandler lp.LogMessage, Sub(s, msg) AppendLog(_clock.Now, msg)
            AddHandler lp.SwapRequested, Sub(s, e) OnLiveSwap()
            AddHandler lp.VenueSelected, Sub(s, e) OnLiveVenueSelected()
            AddHandler lp.BetsHeightChanged, Sub(s, e) LayoutLive()
        Next
        ' The results title and box start hidden, so the column opens with the live panes in their
        ' place.
        _betsTitle.Visible = False
        _betsBox.Visible = False

        ' Any change in the column's size re-runs the same layout that pane height changes
        ' trigger.
        AddHandler holder.Resize, Sub(s, e) LayoutLive()
        ' Dock は後から追加したものが先に場所を取る
        holder.Controls.Add(_logBox)
        holder.Controls.Add(logTitle)
        holder.Controls.Add(_betsBox)
        holder.Controls.Add(_betsTitle)
        holder.Controls.Add(_liveBottom)
        holder.Controls.Add(_liveTop)
        ' Added last, so the bar takes the very top; the resulting order from top to bottom is
        ' bar, top pane, bottom pane, bets title, bets box, log title, then the log filling the
        ' rest.
        holder.Controls.Add(liveBar)
        Return holder
    End Function

    ''' <summary>ライブ映像を大きくする操作を反映する。上の出走表を畳み（または戻し）、ライブ映像の縦を広げる</summary>
    Private Sub ApplyFold()
        Dim wide = _settings.Ui.LiveWide
        ' The band may not exist yet when this runs, so it is only touched when set.
        If _topBand IsNot Nothing Then _topBand.Visible = Not wide
        ' The caption names the action the next click will perform, not the current state.
        _foldTop.Text = If(wide, "▼ 出走表を戻す", "▲ ライブを大きく")
        ' 上の表が消えた／戻った分を、ライブ映像の縦に反映する
        LayoutLive()
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' スクロールバーを濃いテーマにする
        For Each c As Control In New Control() {_raceList, _grid, _logBox, _betsBox}
            Theme.UseDarkScrollbars(c)
        Next
        AppendLog(_clock.Now, $"{ProductInfo.ProductName} を起動しました。ログの保存先: {_settings.LogDirectory}")
        ' The monitor and the results collector both start on the picker's date, and the timer
        ' starts after them, so its first tick finds both running.
        _monitor.Start(_datePicker.Value.Date)
        _resultsCollector.Start(_datePicker.Value.Date)
        _uiTimer.Start()

        ' ライセンス確認とアップデート確認をバックグラウンドで行う
        RunStartupChecksAsync()
    End Sub

    ' =============================================================
    '  ウィンドウ状態の保存・復元
    ' =============================================================
    ''' <summary>閉じるとき、ウィンドウの位置・大きさと全画面状態を保存する</summary>
    Private Sub SaveWindowSettings()
        ' Whether the window was maximized is stored on its own, separately from the size.
        _settings.Ui.Maximized = (WindowState = FormWindowState.Maximized)
        ' 通常状態の大きさを保存する（全画面中は元の大きさを使う）
        Dim b = If(WindowState = FormWindowState.Normal, Bounds, RestoreBounds)
        ' Stored as four comma-separated integers, for example "100,50,1280,800", which is the
        ' exact format RestoreWindowBounds splits and parses.
        _settings.Ui.WindowBounds = $"{b.X},{b.Y},{b.Width},{b.Height}"
        Try
            ' Only I/O and access errors are swallowed below; any other exception still propagates
            ' to the caller.
            SettingsStore.Save(_settings, Nothing)
        Catch ex As IO.IOException
            ' 書けなくても終了処理を止めない
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>起動するとき、前回の位置・大きさと全画面状態を復元する。
    ''' 前回の位置が今のどの画面にも掛からなければ使わない</summary>
    Private Sub RestoreWindowBounds()
        ' Unless there are exactly four parts and each one parses as an integer, the stored value
        ' is ignored and the default placement stays.
        Dim p = _settings.Ui.WindowBounds.Split(","c)
        If p.Length = 4 Then
            Dim v(3) As Integer
            ' All stops at the first part that fails to parse; TryParse writes each parsed number
            ' straight into its slot in v.
            If Enumerable.All(Enumerable.Range(0, 4), Function(i) Integer.TryParse(p(i), v(i))) Then
                Dim restored = New Rectangle(v(0), v(1), v(2), v(3))
                ' 少なくとも一部が画面に入っていなければ捨てる
                If Screen.AllScreens.Any(Function(s) s.WorkingArea.IntersectsWith(restored)) Then
                    ' Bounds を書く前に手動にする（既定の配置に上書きされないよう）
                    StartPosition = FormStartPosition.Manual
                    Bounds = restored
                End If
            End If
        End If
        ' 全画面だったなら全画面にして開く
        If _settings.Ui.Maximized Then WindowState = FormWindowState.Maximized
    End Sub

    ' =============================================================
    '  イベント（バックグラウンドスレッドから → UI スレッドへ）
    ' =============================================================
    Private Sub PostToUi(action As Action)
        ' Without a handle there is nothing to post to, so the event is dropped rather than
        ' queued.
        If IsDisposed OrElse Not IsHandleCreated Then Return
        Try
            ' BeginInvoke returns immediately, so the background thread never waits for the UI.
            BeginInvoke(action)
        Catch ex As InvalidOperationException
            ' 閉じている途中
        End Try
    End Sub

    Private Sub OnOddsUpdated(sender As Object, e As Core.Monitoring.OddsUpdatedEventArgs)
        ' UI の更新は 1 秒ごとのメインループにまとめる。ここはフラグだけ立てる
        PostToUi(Sub()
                     ' Schedule and racer changes have their own flags; every other kind is
                     ' treated as an odds change.
                     Select Case e.Kind
                         Case Core.Monitoring.OddsChangeKind.Schedule : _scheduleDirty = True
                         Case Core.Monitoring.OddsChangeKind.Racers : _racerDirty = True
                         Case Else : _oddsDirty = True
                     End Select
                 End Sub)
    End Sub

    ' =============================================================
    '  定期更新（1秒）
    ' =============================================================
    Private Sub OnUiTick(sender As Object, e As EventArgs)
        Dim now As DateTime = _clock.Now

        ' レース一覧は、予定が変わったら即座に、それ以外は 2 秒に一度だけ作り直す。
        ' 予定が変わったときは開催セレクトの候補も入れ替える
        If _scheduleDirty Then
            _scheduleDirty = False
            RefreshVenueStrip()
            RefreshRaceList()
        ElseIf _listDirty AndAlso now - _lastListRefresh > TimeSpan.FromSeconds(2) Then
            ' RefreshRaceList clears _listDirty and restamps the time that this throttle compares
            ' against.
            RefreshRaceList()
        Else
            ' 作り直さないときでも、締切までの秒数などの見え方を更新する
            _raceList.Invalidate()
        End If

        ' オッズグリッドは変更があった時だけ作り直す。選手情報が届けば名前も描き直す
        If _oddsDirty OrElse _racerDirty Then
            _oddsDirty = False
            _racerDirty = False
            RefreshOdds()
        End If

        ' 日付が変わったら、朝 6 時以降に今日の開催に切り替える
        If _followToday AndAlso now.Hour >= 6 AndAlso now.Date > _datePicker.Value.Date Then
            AppendLog(now, "日付が変わったので、今日の開催に切り替えます。")
            _datePicker.Value = now.Date
        End If

        ' 外部からのレース選択要求があれば反映する
        If _pendingSelect.HasValue AndAlso _monitor.GetRace(_pendingSelect.Value) IsNot Nothing Then
            Dim target = _pendingSelect.Value
            _pendingSelect = Nothing
            SelectRaceFromOutside(target)
        End If

        ' Selection changes made here happen before the live, bets and header updates below, so
        ' those already see the new race in the same tick.
        AutoFollow(now)

        UpdateLive(now)

        UpdateBets(now)
        AutoOpenVoteSite()
        CheckPendingResults(now)

        UpdateHeader(now)
        UpdateRaceMeta(now)

        ' The request count is shown with thousands separators, for example 12,345.
        _statusRequests.Text = $"通信 {_client.RequestCount:#,0} 回（エラー {_client.ErrorCount}）"
        ' The offset always shows its sign when not zero, for example +1.2 or -0.5, and 0.0
        ' otherwise.
        _statusClock.Text = If(_clock.IsSynced,
            $"PC時計のずれ {_clock.Offset.TotalSeconds:+0.0;-0.0;0.0} 秒（補正済み）",
            "時刻補正: 未取得")
        UpdateVersionStatus(now)

        ' ライセンス期間が切れていたら、取り直す
        If Not _licenseRechecking AndAlso LicenseManager.PassedExpiry(now) Then RecheckLicenseAsync()
    End Sub

    ''' <summary>画面下のバージョン表示を組み立てる（新版の案内・期間の警告を添える）</summary>
    Private Sub UpdateVersionStatus(now As DateTime)
        Dim text = AppUpdate.VersionText(now)
        Dim c = Theme.DimColor
        ' An available update takes priority; amber for a nearly expired licence is shown only
        ' when there is no update notice.
        If _updateResult IsNot Nothing AndAlso _updateResult.IsNewer Then
            text &= $"　★新しいバージョン {AppVersion.ToDisplay(_updateResult.LatestVersion)} があります（クリックで更新）"
            c = Theme.AccentColor
        ElseIf LicenseManager.IsNearExpiry(now) Then
            c = Theme.AmberColor
        End If
        ' Properties are assigned only when they differ, so the label is not touched on every
        ' tick.
        If _statusVersion.Text <> text Then _statusVersion.Text = text
        If _statusVersion.ForeColor <> c Then _statusVersion.ForeColor = c
    End Sub

    ''' <summary>新しいバージョンがあるとき、更新するか問い合わせる</summary>
    Private Sub OfferUpdate()
        ' Updating is refused while a purchase is in progress, and the user is told how to start
        ' it again later.
        If _purchase.IsBusy Then
            MessageBox.Show(Me, "買い目の記録中です。終わってから、画面下のバージョン表示をクリックして更新してください。",
                ProductInfo.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' On success the restart flag is set before Close, so it is already in place while the
        ' form is closing.
        If AppUpdate.OfferAndInstall(Me, _updateResult) Then
            AppendLog(_clock.Now, "更新を適用しました。再起動します。")
            Program.RestartAfterUpdate = True
            Close()
        Else
            AppendLog(_clock.Now, "更新はあとからでもできます（画面下のバージョン表示をクリック）。")
        End If
    End Sub

    ''' <summary>ライセンスキーの画面を開く</summary>
    Private Sub ShowLicense()
        Using f As New LicenseForm(_settings, False)
            f.ShowDialog(Me)
        End Using
    End Sub

    ' =============================================================
    '  開催セレクト
    ' =============================================================
    Private Sub RefreshVenueStrip()
        ' Venues are ordered by place code, and the key covers code, title and status, so the
        ' strip is rebuilt only when one of those changes.
        Dim sorted = _monitor.GetVenues().OrderBy(Function(v) v.PlaceCode).ToList()
        Dim key = String.Join(",", sorted.Select(Function(v) $"{v.PlaceCode}:{v.Title}:{v.StatusText}"))
        If key = _venueStripKey Then Return
        _venueStripKey = key

        _venueStrip.SuspendLayout()
        ' The old boxes are disposed, not just removed, so their handles don't pile up.
        For Each old In _venueStrip.Controls.Cast(Of Control)().ToList()
            old.Dispose()
        Next
        ' Disposing a child also removes it from its parent; Clear makes sure the strip is empty
        ' either way.
        _venueStrip.Controls.Clear()
        For Each v In sorted
            Dim cb As New CheckBox With {
                .Text = v.Name & GradeSuffix(v.Grade), .Tag = v.PlaceCode,
                .Appearance = Appearance.Button, .FlatStyle = FlatStyle.Flat,
                .AutoSize = False, .Size = New Size(88, 28), .TextAlign = ContentAlignment.MiddleCenter,
                .Margin = New Padding(0, 0, 4, 4), .Font = Theme.SmallFont,
                .Checked = _settings.Monitor.IsVenueEnabled(v.PlaceCode), .Cursor = Cursors.Hand
            }
            ' Blank fields are dropped from the tooltip; if all of them are blank, only the
            ' right-click hint remains, with no leading line break.
            Dim tip = String.Join(" / ", {v.Title, v.TimeZoneLabel, $"{v.PeriodText} {v.DayText}", v.StatusText}.Where(Function(s) s.Trim() <> ""))
            _toolTip.SetToolTip(cb, tip & If(tip = "", "", Environment.NewLine) & "右クリック：ライブ中継を開く")
            cb.ContextMenuStrip = _venueMenu
            StyleVenueToggle(cb)
            AddHandler cb.CheckedChanged, AddressOf VenueBoxChanged
            _venueStrip.Controls.Add(cb)
        Next
        _venueStrip.ResumeLayout()
    End Sub

    Private Shared Function GradeSuffix(grade As String) As String
        ' An empty grade, or one containing 普通, adds nothing; any other grade is appended after a
        ' space.
        Return If(grade = "" OrElse grade.Contains("普通"), "", " " & grade)
    End Function

    Private Shared Sub StyleVenueToggle(cb As CheckBox)
        ' Tag holds the venue's place code, which picks the venue's colour.
        Dim c = Theme.VenueColor(CInt(cb.Tag))
        cb.FlatAppearance.BorderColor = If(cb.Checked, c, Theme.BorderColor)
        ' The checked background is the panel colour blended 25% toward the venue colour, matching
        ' BackColor when checked.
        cb.FlatAppearance.CheckedBackColor = Theme.Blend(Theme.PanelColor, c, 0.25)
        cb.BackColor = If(cb.Checked, Theme.Blend(Theme.PanelColor, c, 0.25), Theme.PanelColor)
        cb.ForeColor = If(cb.Checked, Theme.TextColor, Theme.FaintColor)
    End Sub

    ''' <summary>開催のチェックが変わったら、監視する場を入れ替える。
    ''' すべてチェックされているときは、限定なし（空）として保存する</summary>
    Private Sub OnVenueToggled()
        ' If every box is checked, the saved set is left empty, which means no restriction. If
        ' only some are checked, exactly those place codes are stored. With none checked, place
        ' code 0, which no venue has, is stored, so no venue is monitored.
        Dim all = _venueStrip.Controls.OfType(Of CheckBox)().ToList()
        Dim monitored = all.Where(Function(c) c.Checked).Select(Function(c) CInt(c.Tag)).ToList()
        _settings.Monitor.EnabledVenues.Clear()
        If monitored.Count < all.Count Then _settings.Monitor.EnabledVenues.UnionWith(monitored)
        If monitored.Count = 0 Then _settings.Monitor.EnabledVenues.Add(0)
        ' The race list is rebuilt immediately rather than waiting for the next tick's throttle.
        RefreshRaceList()
    End Sub

    ''' <summary>レース一覧に表示するレースを返す</summary>
    Private Function VisibleRaces(now As DateTime) As List(Of RaceInfo)
        ' Filtering uses the same moment that is passed in, so every race is judged against one
        ' time.
        Return _monitor.GetRaces().Where(Function(r) RaceDisplay.ShowsInRaceList(r, now)).ToList()
    End Function

    Private Sub RefreshRaceList()
        ' Clearing the flag and stamping the time here is what the 2-second throttle in OnUiTick
        ' relies on.
        _listDirty = False
        _lastListRefresh = _clock.Now
        _raceList.SetRaces(VisibleRaces(_lastListRefresh))
    End Sub

    ' =============================================================
    '  オッズ自動表示
    ' =============================================================
    ''' <summary>会場を跨いで最も締切が近いレースに自動で切り替える。
    ''' 選んでいるレースは、締切から 90 秒経つまで表示し続ける</summary>
    Private Sub AutoFollow(now As DateTime)
        If Not _autoFollow.Checked Then Return

        If _selectedRace.HasValue Then
            ' 締切後に選んだレースは追従しない
            If Not _selectedWasLive Then Return
            Dim sel = _monitor.GetRace(_selectedRace.Value)
            ' With a deadline of 14:00:00, the race stays until 14:01:30; from that tick on, or if
            ' the race has vanished, a new target is chosen.
            If sel IsNot Nothing AndAlso sel.Deadline.AddSeconds(90) > now Then Return
        ElseIf Not _monitor.IsInitialLoadComplete Then
            ' 起動したときは、最初の読み込みが揃ってから選ぶ
            Return
        End If

        ' The target is the visible race with the earliest deadline among those whose bets pass
        ' ShownToFollow.
        Dim target = VisibleRaces(now).
            Where(Function(r) RaceDisplay.ShownToFollow(_monitor.GetBets(r.Key))).
            OrderBy(Function(r) r.Deadline).FirstOrDefault()
        If target Is Nothing Then Return
        ' When the earliest race is already the selected one, nothing changes.
        If _selectedRace.HasValue AndAlso target.Key = _selectedRace.Value Then Return

        ' After selecting, the list is rebuilt and highlights the same race, so the list and the
        ' details agree.
        SelectRace(target.Key)
        RefreshRaceList()
        _raceList.SelectRace(target.Key)
    End Sub

    Private Sub SelectRace(key As RaceKey)
        ' 同じレースの選択は何もしない
        If _selectedRace.HasValue AndAlso _selectedRace.Value = key Then Return

        _selectedRace = key
        _monitor.FocusRace = key
        Dim race = _monitor.GetRace(key)
        ' A race the monitor does not know is counted as live; otherwise a race is live only while
        ' its deadline is still ahead.
        _selectedWasLive = race Is Nothing OrElse race.Deadline > _clock.Now
        ShowRaceHeader(race)

        RequestRacerInfo()
        _betsCheckedAt = DateTime.MinValue
        RefreshOdds()
        ' The graph window may not be open; when it is, it switches to the new race with the
        ' current bet type.
        _graphForm?.SetTarget(key, _selectedBetType, Nothing)
    End Sub

    ''' <summary>選んだレースの選手情報を要求する（写真を出すときだけ選手を指定する）</summary>
    Private Sub RequestRacerInfo()
        If Not _selectedRace.HasValue Then Return
        Dim key = _selectedRace.Value
        Dim race = _monitor.GetRace(key)
        ' Player codes are sent only when photos are shown and the race is known; otherwise an
        ' empty list is passed.
        Dim photos = _racerStrip.ShowsPhotos
        _racerInfo.PhotosEnabled = photos
        _racerInfo.Request(key, If(race IsNot Nothing AndAlso photos,
            race.Racers.Select(Function(r) r.PlayerCode),
            Enumerable.Empty(Of String)()))
    End Sub

    ''' <summary>出走表の上の見出しを更新する</summary>
    Private Sub ShowRaceHeader(race As RaceInfo)
        ' The live button is shown only while there is a race to open.
        _liveRaceButton.Visible = race IsNot Nothing
        If race Is Nothing Then
            _raceTitle.Text = "レースを選んでください"
            _raceMeta.Text = ""
            _racerStrip.SetData(Nothing, Nothing)
            Return
        End If

        _raceTitle.Text = $"{race.Key.VenueName} {race.Key.RaceNo}R"
        ' The meta line is filled by the same method the tick uses, so it is correct at once
        ' instead of after the next second.
        UpdateRaceMeta(_clock.Now)
    End Sub

    ''' <summary>締切・発走など毎秒動く情報（と残り時間の色分け）を更新する</summary>
    Private Sub UpdateRaceMeta(now As DateTime)
        ' Without a selected race that the monitor knows, the previous meta text is left as it is.
        Dim race = If(_selectedRace.HasValue, _monitor.GetRace(_selectedRace.Value), Nothing)
        If race Is Nothing Then Return

        Dim remaining = race.Deadline - now
        Dim venue = _monitor.GetVenues().FirstOrDefault(Function(v) v.PlaceCode = race.Key.PlaceCode)
        ' 空の項目は区切りを空けない
        Dim venueMeta = If(venue Is Nothing, "",
            String.Join("  ", {venue.Grade, venue.Title, venue.DayText, venue.TimeZoneLabel}.Where(Function(s) s <> "")))
        ' For example, a class name followed by "7車" when seven racers are listed; with no racers,
        ' only the class name is shown.
        Dim attributes = String.Join(" ", {race.ClassName,
            If(race.Racers.Count > 0, $"{race.Racers.Count}車", "")}.Where(Function(s) s <> ""))

        SetText(_raceMeta, $"締切 {race.Deadline:HH:mm}  {Theme.FormatRemaining(remaining)}    " &
                            $"発走 {race.StartTime:HH:mm}    {attributes}    {venueMeta}")
        ' The countdown colour is used only within five minutes before the deadline (more than 0
        ' and at most 300 s); 4 minutes left is coloured, while 6 minutes left or a passed
        ' deadline is dim.
        SetFore(_raceMeta, If(remaining > TimeSpan.Zero AndAlso remaining.TotalSeconds <= 300,
                Theme.RemainingColor(remaining), Theme.DimColor))
    End Sub

End Class
