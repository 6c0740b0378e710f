' Builds the main window and the services behind it. The constructor loads settings once and
' creates one clock shared by the client, monitor, results collector, purchase service and race
' list. It then builds the docked layout and subscribes to service events. Most event handlers
' pass through PostToUi and only raise a dirty flag or append a log line, and the 500 ms timer is
' wired to OnUiTick. The bet-type tabs keep _selectedBetType, the monitor's FocusBetType and the
' saved settings in step, and mark the odds grid for redraw.
Imports System.IO
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Keirin
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Purchase
Imports BrisaNix.Core.Racers
Imports BrisaNix.Core.Results
Imports BrisaNix.Core.Settings
Imports BrisaNix.Core.Updates
Imports BrisaNix.Core.Voting

''' <summary>メインウィンドウ。上部ツールバー + 左の開催場/レース一覧 + 右のオッズ表 + 下部ログ。</summary>
Partial Friend NotInheritable Class MainForm
    Inherits Form

    ''' <summary>
    ''' Loaded once in the constructor; the same instance is handed to RaceDisplay.CurrentSettings
    ''' and the services, and the checkboxes and tabs write into it directly.
    ''' </summary>
    Private ReadOnly _settings As AppSettings
    ''' <summary>
    ''' The one time source for the client, monitor, results collector, purchase service and the
    ''' race list's NowProvider, so they all agree on the current time.
    ''' </summary>
    Private ReadOnly _clock As New ServerClock()
    Private ReadOnly _client As KeirinClient
    Private ReadOnly _monitor As OddsMonitor
    Private ReadOnly _racerInfo As RacerInfoService
    Private ReadOnly _results As ResultsService
    Private ReadOnly _resultsCollector As ResultsCollector
    Private _resultsForm As ResultsForm
    Private ReadOnly _photoCache As New Dictionary(Of String, Image)()  'ダウンロード済みの選手写真。選手ごとに一度だけデコードして使い回す
    Private _graphForm As OddsGraphForm            'モードレス・使い回し
    Private ReadOnly _purchaseLedger As PurchaseLedger  '購入台帳
    Private ReadOnly _purchase As PurchaseService
    Private _buyForm As BuyTicketForm              'モードレス・使い回し
    Private _purchaseHistoryForm As PurchaseHistoryForm  '購入履歴(売上/払戻集計)
    Private _voteForm As VoteForm                  'ブラウザ式投票(モードレス・非表示で生存)
    Private ReadOnly _voteStore As New VoteCredentialStore(Nothing)  'import済み発券器
    Private _balance As VoteBalance
    Private _voteAutoOpened As Boolean
    Private _pendingResultCheckAt As DateTime = DateTime.MinValue  '発走時刻+監視延長後に結果取得する予定

    Private ReadOnly _datePicker As New DateTimePicker()
    Private ReadOnly _nextLabel As New Label()
    Private ReadOnly _countdownLabel As New Label()
    Private ReadOnly _statusPill As New StatusPill()
    Private ReadOnly _venueStrip As New FlowLayoutPanel()
    Private ReadOnly _hideFinished As New CheckBox()
    Private ReadOnly _autoFollow As New CheckBox()
    Private ReadOnly _raceList As New RaceListView()
    Private ReadOnly _raceTitle As New Label()
    Private ReadOnly _raceMeta As New Label()
    Private ReadOnly _racerStrip As New RacerStrip()
    Private ReadOnly _betTabs As New FlowLayoutPanel()
    Private ReadOnly _grid As New OddsGrid()
    Private ReadOnly _gridInfo As New Label()
    Private ReadOnly _raceMenu As ContextMenuStrip = Theme.CreateMenu()
    Private ReadOnly _liveMenu As ContextMenuStrip = Theme.CreateMenu()
    Private ReadOnly _venueMenu As ContextMenuStrip = Theme.CreateMenu()
    Private ReadOnly _gridMenu As ContextMenuStrip = Theme.CreateMenu()
    Private _liveButton As ToolButton
    Private ReadOnly _liveRaceButton As New Button()                      'レース見出し右のライブボタン(場中継へ誘導)
    Private ReadOnly _liveWindows As New Dictionary(Of Integer, LiveWindow)()
    Private ReadOnly _betsBox As New TextBox()                            '今日の購入(当日購入分)
    Private ReadOnly _betsTitle As New Label()
    Private _liveTop As New LivePanel() With {.IsMain = True}
    Private _liveBottom As New LivePanel()
    Private ReadOnly _autoLive As New CheckBox()
    Private ReadOnly _foldTop As New Button()
    Private _liveBar As Panel
    Private _topBand As Control                          '上部帯(ライブを畳むと格納)
    Private Const ToolHeadingHeight As Integer = 14      'グループ見出しの高さ(最小化)
    Private Const ToolHeadingGap As Integer = 3          '見出しと操作ボタンの隙間
    Private Shared ReadOnly ToolHeadingFont As New Font("Yu Gothic UI", 7.5F)
    Private Shared ReadOnly BalanceOkColor As Color = ColorTranslator.FromHtml("#FFC48A")  '残高表示の通常色(ライブオレンジ寄り)
    Private ReadOnly _logBox As New TextBox()
    Private ReadOnly _statusRequests As New ToolStripStatusLabel()
    Private ReadOnly _statusClock As New ToolStripStatusLabel()
    Private ReadOnly _statusDir As New ToolStripStatusLabel()
    Private ReadOnly _statusVersion As New ToolStripStatusLabel()
    ''' <summary>
    ''' Ticks every 500 ms into OnUiTick once started.
    ''' </summary>
    Private ReadOnly _uiTimer As New Timer() With {.Interval = 500}
    Private ReadOnly _toolTip As New ToolTip()

    ' いま表示中のレースと、車券の種類の選び。
    Private _selectedBetType As BetType
    ''' <summary>
    ''' Nothing until a race has been chosen; the live button only acts when a value is present.
    ''' </summary>
    Private _selectedRace As RaceKey?
    ''' <summary>
    ''' Set by event handlers and tab clicks to mark that part of the screen as needing a redraw,
    ''' rather than redrawing inside the handler.
    ''' </summary>
    Private _oddsDirty As Boolean
    Private _listDirty As Boolean
    Private _racerDirty As Boolean
    Private _scheduleDirty As Boolean
    Private _lastListRefresh As DateTime = DateTime.MinValue
    Private _venueStripKey As String = ""           '画面の上の会場の段を作り直す鍵
    Private _shutdownDone As Boolean
    Private _followToday As Boolean = True           '日付「今日」中は次の締切へ自動追従
    Private _pendingSelect As RaceKey?               'レース無消失の復元に使う退避選択
    Private _selectedWasLive As Boolean              '直前に選択していたレースがライブ中だったか(保持用)
    Private _updateResult As UpdateCheckResult
    Private _updateChecking As Boolean
    Private _licenseRechecking As Boolean
    Private _betsCheckedAt As DateTime = DateTime.MinValue      '賭け情報欄の中身を更新した時刻
    Private _liveBetsCheckedAt As DateTime = DateTime.MinValue  'ライブの買い目欄の更新時刻
    Private _liveSwappedRace As RaceKey?                        '[トップ変え]で上下を入れ替えたときに、時間割で上に来るはずだったレース
    Private _liveRestorePending As Boolean = True               '設定（または会場マスタ）の到着を待っている、手動モードの会場復元の保留
    Private _betsShown As Boolean?                               '賭け情報欄を表示しているか（まだ決めていなければ Nothing）

    ''' <summary>
    ''' The order matters. Settings must load before the client and monitor read their limits, and
    ''' the bet type must be set before BuildLayout, which checks the matching tab.
    ''' </summary>
    Public Sub New()
        _settings = SettingsStore.Load(Nothing)
        RaceDisplay.CurrentSettings = _settings
        ' The request concurrency and minimum spacing between requests come from the monitor
        ' settings. For example, a MinRequestIntervalMs of 250 becomes a MinInterval of 250 ms.
        _client = New KeirinClient(_clock, _settings.Monitor.MaxConcurrentRequests, Nothing) With {
            .MinInterval = TimeSpan.FromMilliseconds(_settings.Monitor.MinRequestIntervalMs)}
        _client.DumpDirectory = Path.Combine(_settings.LogDirectory, "Raw")
        _client.DumpSamples = _settings.Monitor.SaveRawSamples
        _monitor = New OddsMonitor(_client, _clock, _settings.Monitor)
        _racerInfo = New RacerInfoService(_client, Path.Combine(AppPaths.SettingsDirectory, "RacerPhotos"))
        _results = New ResultsService(_client, Path.Combine(_settings.LogDirectory, "Results"))
        _resultsCollector = New ResultsCollector(_results, _clock)
        _purchaseLedger = New PurchaseLedger(Path.Combine(_settings.EffectiveDataDirectory, "Purchase"))
        ' The vote form is not created here. The lambda calls EnsureVoteForm(True) only when the
        ' assistant needs it, and OddsForCart supplies odds for the cart.
        _purchase = New PurchaseService(_settings.Purchase, _purchaseLedger,
            New VoteSiteAssistant(Me, Function() EnsureVoteForm(True), AddressOf OddsForCart), _clock)
        ' The saved bet type is restored and also pushed to the monitor, so its focus matches the
        ' tab that BuildOdds will check.
        _selectedBetType = _settings.Ui.SelectedBetType
        _monitor.FocusBetType = _selectedBetType

        Text = ProductInfo.ProductName
        Theme.StyleForm(Me)
        MinimumSize = New Size(1280, 760)
        Size = New Size(1680, 980)
        StartPosition = FormStartPosition.CenterScreen
        ' Runs after the default Size and StartPosition are set, so any saved bounds it applies
        ' override those defaults.
        RestoreWindowBounds()
        BuildLayout()

        ' Schedule changes only raise _scheduleDirty; the race list is not rebuilt inside this
        ' handler.
        AddHandler _monitor.ScheduleUpdated, Sub(s, e) PostToUi(Sub() _scheduleDirty = True)
        ' Odds updates go straight to OnOddsUpdated without being wrapped in PostToUi here.
        AddHandler _monitor.OddsUpdated, AddressOf OnOddsUpdated
        AddHandler _monitor.LogMessage, Sub(s, e) PostToUi(Sub() LogLine(e.Message))
        AddHandler _purchase.LogMessage, Sub(s, e) PostToUi(Sub() LogLine("【購入】" & e.Message))
        AddHandler _racerInfo.Updated, Sub(s, e) PostToUi(Sub() _racerDirty = True)
        AddHandler _racerInfo.LoadFailed, Sub(s, msg) PostToUi(Sub() LogLine("出走表取得失敗: " & msg))
        AddHandler _results.LoadFailed, Sub(s, msg) PostToUi(Sub() LogLine("成績取得失敗: " & msg))
        ' The timer is wired here; the shown code does not start it.
        AddHandler _uiTimer.Tick, AddressOf OnUiTick
    End Sub

    Private Sub BuildLayout()
        ' Double buffering reduces flicker on these five labels when their text is rewritten.
        For Each ctl As Control In New Control() {_nextLabel, _countdownLabel, _raceTitle, _raceMeta, _gridInfo}
            Theme.EnableDoubleBuffer(ctl)
        Next
        Dim main = BuildMain()
        Dim left = BuildLeft()
        Dim header = BuildHeader()
        Dim status = BuildStatusBar()
        ' With WinForms docking, the control added last is laid out first. The status bar and
        ' header take their edges, then the left panel, and the Fill panel gets what remains.
        Controls.Add(main)
        Controls.Add(left)
        Controls.Add(header)
        Controls.Add(status)
    End Sub

    Private Function BuildMain() As Control
        Dim panel As New Panel() With {.Dock = DockStyle.Fill, .BackColor = Theme.BgColor}
        Dim center As New Panel() With {.Dock = DockStyle.Fill}
        ' The side panel is added after the odds panel, so its dock edge is reserved before the
        ' odds panel fills the rest of center.
        Dim side = BuildSide()
        center.Controls.Add(BuildOdds())
        center.Controls.Add(side)
        ' Clamps the side panel width to half the center width, between 270 and 460 px. A 1000 px
        ' center gives min(500, 460) = 460, a 700 px center gives 350, and a 400 px center gives
        ' max(200, 270) = 270.
        AddHandler center.Resize, Sub(s, e) side.Width = Math.Max(270, Math.Min(center.ClientSize.Width \ 2, 460))
        _topBand = BuildTop()
        panel.Controls.Add(center)
        panel.Controls.Add(_topBand)
        ' In wide-live mode the top band starts hidden, and the fold button's caption is set to
        ' match, so the two never disagree at startup.
        _topBand.Visible = Not _settings.Ui.LiveWide
        _foldTop.Text = If(_settings.Ui.LiveWide, "▼ 出走表を戻す", "▲ ライブを大きく")
        Return panel
    End Function

    ''' <summary>
    ''' Wraps the click in a parameterless Action so callers do not deal with sender and event
    ''' arguments.
    ''' </summary>
    Private Function MakeToolButton(kind As ToolButtonKind, caption As String, onClick As Action) As ToolButton
        Dim button As New ToolButton(kind, caption)
        AddHandler button.Click, Sub(s, e) onClick()
        Return button
    End Function

    ''' <summary>
    ''' Stacks a small fixed-size heading above a single row of controls. Each item gets a 6 px
    ''' right margin except the last, so three items get 6, 6 and 0.
    ''' </summary>
    Private Shared Function ToolGroup(title As String, items As Control(), leftGap As Integer) As Control
        Dim group As New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoSize = True,
            .Margin = New Padding(leftGap, 0, 10, 0),
            .BackColor = Theme.PanelColor}
        group.Controls.Add(New Label() With {
            .Text = title,
            .AutoSize = False,
            .Size = New Size(60, ToolHeadingHeight),
            .Font = ToolHeadingFont,
            .ForeColor = ColorTranslator.FromHtml("#6F767B"),
            .Margin = New Padding(2, 0, 0, ToolHeadingGap)})
        Dim row As New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoSize = True,
            .Margin = New Padding(0),
            .BackColor = Theme.PanelColor}
        For i As Integer = 0 To items.Length - 1
            items(i).Margin = New Padding(0, 0, If(i < items.Length - 1, 6, 0), 0)
            row.Controls.Add(items(i))
        Next
        group.Controls.Add(row)
        Return group
    End Function

    ''' <summary>
    ''' The top margin equals the heading height plus its gap (14 + 3 = 17), so the divider lines up
    ''' with the button rows rather than the headings.
    ''' </summary>
    Private Shared Function ToolDivider() As Control
        Return New Panel() With {
            .Size = New Size(1, 34),
            .BackColor = ColorTranslator.FromHtml("#2C3237"),
            .Margin = New Padding(0, ToolHeadingHeight + ToolHeadingGap, 10, 0)}
    End Function

    Private Function BuildLeft() As Control
        Dim panel As New Panel() With {
            .Dock = DockStyle.Left,
            .Width = 400,
            .Padding = New Padding(12, 12, 6, 12),
            .BackColor = Theme.BgColor}
        Dim heading As New Label() With {
            .Text = "開催場（クリックで表示・監視の切り替え／右クリックでライブ中継）",
            .Dock = DockStyle.Top,
            .Height = 22,
            .ForeColor = Theme.DimColor,
            .Font = Theme.SmallFont}

        _venueStrip.Dock = DockStyle.Top
        _venueStrip.AutoSize = True
        _venueStrip.AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' A height of 0 leaves the height unbounded, so the venue buttons wrap within 380 px and
        ' the strip grows downward. This fits inside the 400 px panel minus its 12 + 6 px
        ' horizontal padding.
        _venueStrip.MaximumSize = New Size(380, 0)
        _venueStrip.Padding = New Padding(0, 0, 0, 6)

        Dim options As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 30, .WrapContents = False}
        _hideFinished.Text = "終了したレースを隠す"
        _hideFinished.AutoSize = True
        _hideFinished.ForeColor = Theme.DimColor
        _hideFinished.Checked = _settings.Ui.HideFinishedRaces
        ' Saves the choice and refreshes the list immediately instead of waiting for a dirty flag.
        AddHandler _hideFinished.CheckedChanged, Sub(s, e)
                                                     _settings.Ui.HideFinishedRaces = _hideFinished.Checked
                                                     RefreshRaceList()
                                                 End Sub
        _autoFollow.Text = "次の締切に自動で切り替え"
        _autoFollow.AutoSize = True
        _autoFollow.ForeColor = Theme.DimColor
        _autoFollow.Checked = _settings.Ui.AutoFollowNextRace
        ' Only stores the setting; whatever reads AutoFollowNextRace picks up the change.
        AddHandler _autoFollow.CheckedChanged, Sub(s, e) _settings.Ui.AutoFollowNextRace = _autoFollow.Checked
        options.Controls.Add(_hideFinished)
        options.Controls.Add(_autoFollow)

        _raceList.Dock = DockStyle.Fill
        _raceList.NowProvider = Function() _clock.Now
        ' When the selection is cleared (SelectedRace is Nothing), SelectRace is not called, so
        ' the current race stays shown.
        AddHandler _raceList.SelectedRaceChanged, Sub(s, e)
                                                      Dim race As RaceInfo = _raceList.SelectedRace
                                                      If race IsNot Nothing Then
                                                          SelectRace(race.Key)
                                                      End If
                                                  End Sub
        AddHandler _raceList.MouseUp, AddressOf OnRaceListMouseUp
        AddHandler _venueMenu.Opening, AddressOf OnVenueMenuOpening

        ' The last control added docks first: heading at the very top, then the venue strip, then
        ' the options row, and the race list fills the rest.
        panel.Controls.Add(_raceList)
        panel.Controls.Add(options)
        panel.Controls.Add(_venueStrip)
        panel.Controls.Add(heading)
        Return panel
    End Function

    Private Function BuildTop() As Control
        Dim panel As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 218,
            .Padding = New Padding(6, 12, 12, 8),
            .BackColor = Theme.BgColor}
        Dim body As New Panel() With {.Dock = DockStyle.Fill}
        Dim titleRow As New Panel() With {.Dock = DockStyle.Top, .Height = 34}

        _raceTitle.Font = Theme.HeadingFont
        _raceTitle.ForeColor = Theme.TextColor
        _raceTitle.AutoSize = True
        _raceTitle.Location = New Point(0, 4)
        _raceTitle.Text = "レースを選んでください"
        _raceMeta.Font = Theme.UiFont
        _raceMeta.ForeColor = Theme.DimColor
        _raceMeta.AutoSize = True
        ' This is only the starting position; the SizeChanged handler below keeps the meta text 16
        ' px to the right of the title as its width changes.
        _raceMeta.Location = New Point(180, 9)

        _liveRaceButton.Text = "▶ ライブ"
        _liveRaceButton.Size = New Size(92, 28)
        ' Docked right inside the title row; it stays hidden until other code shows it.
        _liveRaceButton.Dock = DockStyle.Right
        _liveRaceButton.Visible = False
        Theme.StyleButton(_liveRaceButton, Theme.AccentColor)
        _toolTip.SetToolTip(_liveRaceButton, "このレースの場のライブ中継を、別のウィンドウで開く")
        AddHandler _liveRaceButton.Click, Sub(s, e)
                                              If _selectedRace.HasValue Then
                                                  ' Opens live video for the selected race's venue
                                                  ' (PlaceCode), not for the race itself.
                                                  OpenLive(_selectedRace.Value.PlaceCode)
                                              End If
                                          End Sub
        titleRow.Controls.Add(_raceTitle)
        titleRow.Controls.Add(_raceMeta)
        titleRow.Controls.Add(_liveRaceButton)
        AddHandler _raceTitle.SizeChanged, Sub(s, e) _raceMeta.Left = _raceTitle.Right + 16

        _racerStrip.Dock = DockStyle.Top
        _racerStrip.Height = RacerStrip.PreferredStripHeight
        _racerStrip.PhotoProvider = AddressOf GetPhotoImage
        ' Every resize of the strip asks for racer info again, so the strip's size is taken into
        ' account when it is repainted.
        AddHandler _racerStrip.Resize, Sub(s, e) RequestRacerInfo()

        ' The title row is added last, so it docks above the racer strip.
        body.Controls.Add(_racerStrip)
        body.Controls.Add(titleRow)
        panel.Controls.Add(body)
        Return panel
    End Function

    Private Function BuildOdds() As Control
        Dim panel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(6, 0, 6, 12),
            .BackColor = Theme.BgColor}
        _betTabs.Dock = DockStyle.Top
        _betTabs.Height = 36
        _betTabs.WrapContents = False
        ' One toggle-style radio button per bet type. They share the _betTabs container, so
        ' checking one unchecks the others, and each button's Tag holds its BetType.
        For Each betType As BetType In BetTypeInfo.AllBetTypes
            Dim rb As New RadioButton()
            rb.Text = BetTypeInfo.DisplayName(betType)
            rb.Tag = betType
            rb.Appearance = Appearance.Button
            rb.FlatStyle = FlatStyle.Flat
            rb.Size = New Size(84, 30)
            rb.TextAlign = ContentAlignment.MiddleCenter
            rb.Margin = New Padding(0, 0, 6, 0)
            rb.Font = Theme.UiFontBold
            ' Checked is set before the handler is attached, so building the tabs does not write
            ' settings or raise _oddsDirty.
            rb.Checked = betType = _selectedBetType
            rb.Cursor = Cursors.Hand
            rb.FlatAppearance.BorderColor = Theme.BorderColor
            rb.FlatAppearance.CheckedBackColor = Theme.RaisedColor
            rb.FlatAppearance.MouseOverBackColor = Theme.RaisedColor
            UpdateTabColors(rb)
            ' CheckedChanged fires for both the button being unchecked and the one being checked.
            ' Colours are refreshed for both, but the state changes only for the newly checked
            ' one.
            AddHandler rb.CheckedChanged, Sub(s, e)
                                              UpdateTabColors(rb)
                                              If rb.Checked Then
                                                  _selectedBetType = CType(rb.Tag, BetType)
                                                  _monitor.FocusBetType = _selectedBetType
                                                  _settings.Ui.SelectedBetType = _selectedBetType
                                                  _oddsDirty = True
                                              End If
                                          End Sub
            _betTabs.Controls.Add(rb)
        Next

        _gridInfo.Dock = DockStyle.Bottom
        _gridInfo.Height = 24
        _gridInfo.ForeColor = Theme.DimColor
        _gridInfo.Font = Theme.SmallFont
        _gridInfo.TextAlign = ContentAlignment.MiddleLeft

        _grid.Dock = DockStyle.Fill
        ' A double-click anywhere in the grid opens the graph; the clicked cell is not passed on.
        AddHandler _grid.CellDoubleClick, Sub(s, e) ShowGraph()
        _grid.ContextMenuStrip = _gridMenu
        AddHandler _gridMenu.Opening, AddressOf OnGridMenuOpening

        ' The grid is added first so it is laid out last and fills the space between the tabs at
        ' the top and the info line at the bottom.
        panel.Controls.Add(_grid)
        panel.Controls.Add(_gridInfo)
        panel.Controls.Add(_betTabs)
        Return panel
    End Function

    ''' <summary>
    ''' The checked tab gets the raised background with accent text and border; the others get panel
    ''' and dim colours.
    ''' </summary>
    Private Shared Sub UpdateTabColors(rb As RadioButton)
        rb.BackColor = If(rb.Checked, Theme.RaisedColor, Theme.PanelColor)
        rb.ForeColor = If(rb.Checked, Theme.AccentColor, Theme.DimColor)
        rb.FlatAppearance.BorderColor = If(rb.Checked, Theme.AccentColor, Theme.BorderColor)
    End Sub

End Class
