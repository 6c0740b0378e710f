' Builds the main window's header strip and bottom status bar, and runs an ordered shutdown when
' the window closes. The header's date picker decides which day the monitor watches: changing it
' restarts the monitor for that date and records whether the form should keep following today.
' Toolbar buttons and the status pill pass their clicks to handlers such as ShowBuyTicket and
' RefreshBalance. Closing happens in two passes, guarded by _shutdownDone, so the asynchronous
' stops finish before the window actually goes away.
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Purchase
Imports BrisaNix.Core.Settings
Imports BrisaNix.Core.Voting

Partial Friend NotInheritable Class MainForm
    Inherits Form



    ''' <summary>
    ''' The first close request is cancelled so the awaited stops can run. After cleanup, the method
    ''' sets _shutdownDone and calls Close again; that second pass returns early without cancelling,
    ''' so the form closes for real.
    ''' </summary>
    Protected Overrides Async Sub OnFormClosing(e As FormClosingEventArgs)
        ' The base handler runs on both passes, so FormClosing subscribers see the event twice.
        MyBase.OnFormClosing(e)
        If Me._shutdownDone Then Return
        e.Cancel = True
        ' Stopped before the awaits so no UI ticks fire while shutdown is still pending.
        Me._uiTimer.Stop()
        Me.SaveWindowSettings()
        ' Exceptions from either stop are swallowed so the client is still disposed and the window
        ' can close. If the monitor's stop throws, the collector's stop is skipped.
        Try
            Await Me._monitor.StopAsync()
            Await Me._resultsCollector.StopAsync()
        Catch
        End Try
        Me._client.Dispose()
        Me._shutdownDone = True
        Me.Close()
    End Sub

    Private Function BuildHeader() As Control
        Dim header = New Panel() With {
        .Dock = DockStyle.Top, .Height = 70, .BackColor = Theme.PanelColor, .Padding = New Padding(16, 0, 12, 0)}
        Dim title = New Label() With {
        .Text = "ZALRIVAN KEIRIN", .Font = Theme.TitleFont, .ForeColor = Theme.AccentColor, .AutoSize = True, .Location = New Point(16, 8)}
        Dim subtitle = New Label() With {
        .Text = "競輪 リアルタイムオッズ", .Font = Theme.SmallFont, .ForeColor = Theme.DimColor, .AutoSize = True, .Location = New Point(19, 38)}
        _datePicker.Format = DateTimePickerFormat.Custom
        _datePicker.CustomFormat = "yyyy/MM/dd (ddd)"
        _datePicker.Font = Theme.UiFont
        _datePicker.Width = 150
        _datePicker.Location = New Point(220, 20)
        _datePicker.Value = _clock.Now.Date
        AddHandler _datePicker.ValueChanged, Async Sub(s, e)
                                                 ' True only when the picked date equals the clock's
                                                 ' current date, so picking yesterday turns following
                                                 ' off and picking today turns it back on.
                                                 Me._followToday = (Me._datePicker.Value.Date = Me._clock.Now.Date)
                                                 Await Me.RestartMonitorAsync(Me._datePicker.Value.Date)
                                             End Sub
        Dim todayBtn = New Button() With {
        .Text = "今日", .Size = New Size(56, 28), .Location = New Point(378, 18)}
        Theme.StyleButton(todayBtn)
        ' Setting Value raises ValueChanged only if the date actually changes, so pressing this
        ' while already on today does not restart the monitor.
        AddHandler todayBtn.Click, Sub() _datePicker.Value = _clock.Now.Date
        _nextLabel.AutoSize = True
        _nextLabel.Font = Theme.UiFont
        _nextLabel.ForeColor = Theme.DimColor
        _nextLabel.Location = New Point(470, 12)

        _countdownLabel.AutoSize = True
        _countdownLabel.Font = Theme.CountdownFont
        _countdownLabel.ForeColor = Theme.TextColor
        _countdownLabel.Location = New Point(466, 30)

        Dim toolbar = New FlowLayoutPanel() With {
        .Dock = DockStyle.Right, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .AutoSize = True, .Padding = New Padding(0, 8, 0, 8), .BackColor = Theme.PanelColor}
        Me._toolTip.SetToolTip(Me._statusPill, "左: 監視の状態。右: 投票サイト（KEIRIN.JP）の購入可能額（クリックすると、投票サイトで読み直します）。")
        ' Until a balance is read, the pill shows "not fetched" when a stored vote-site login
        ' exists and "not logged in" otherwise.
        _statusPill.SetInfo("購入可能額", If(_voteStore.Exists(), "未取得", "未ログイン"), Theme.DimColor)
        ' Clicking the pill's info side rereads the balance from the vote site.
        AddHandler _statusPill.InfoClicked, Sub() RefreshBalance()
        _liveButton = MakeToolButton(ToolButtonKind.View, "ライブ中継 ▾", AddressOf ShowLiveMenu)
        toolbar.Controls.Add(ToolGroup("状態", {_statusPill}, 0))
        toolbar.Controls.Add(ToolGroup("購入", {MakeToolButton(ToolButtonKind.Primary, "車券を買う", AddressOf ShowBuyTicket)}, 0))
        toolbar.Controls.Add(ToolDivider())
        toolbar.Controls.Add(ToolGroup("見る", {_liveButton,
        MakeToolButton(ToolButtonKind.View, "推移グラフ", AddressOf ShowGraph),
         MakeToolButton(ToolButtonKind.View, "レース結果", AddressOf ShowResults),
         MakeToolButton(ToolButtonKind.View, "購入記録", AddressOf ShowPurchaseHistory)}, 0))
        toolbar.Controls.Add(ToolGroup("管理", {
        MakeToolButton(ToolButtonKind.Quiet, "投票サイト", AddressOf OpenVoteSite),
        MakeToolButton(ToolButtonKind.Quiet, "ログフォルダ", AddressOf OpenLogFolder),
        MakeToolButton(ToolButtonKind.Quiet, "設定", AddressOf ShowSettings),
        MakeToolButton(ToolButtonKind.Quiet, "ライセンス", AddressOf ShowLicense),
        MakeToolButton(ToolButtonKind.Quiet, "ヘルプ", AddressOf ShowHelp)}, ToolHeadingHeight))
        header.Controls.AddRange({title, subtitle, _datePicker, todayBtn, _nextLabel, _countdownLabel, toolbar})
        Return header
    End Function

    Private Function BuildStatusBar() As Control
        Dim bar = New StatusStrip() With {.BackColor = Theme.PanelColor, .ForeColor = Theme.DimColor, .SizingGrip = False}
        For Each l In {Me._statusRequests, Me._statusClock, Me._statusDir}
            l.ForeColor = Theme.DimColor
            l.Margin = New Padding(8, 3, 16, 2)
        Next
        ' Spring makes the folder label take all leftover width, which pushes the version label to
        ' the right edge of the bar.
        Me._statusDir.Spring = True
        Me._statusDir.TextAlign = ContentAlignment.MiddleRight
        Me._statusDir.Text = $"保存先: {Me._settings.LogDirectory}"
        Me._statusVersion.ForeColor = Theme.DimColor
        Me._statusVersion.Margin = New Padding(16, 3, 8, 2)
        Me._statusVersion.ToolTipText = "クリックで新しいバージョンを確認・更新"
        ' Async lambda, so the version check does not block the UI thread while it runs.
        AddHandler Me._statusVersion.Click, Async Sub(s, e)
                                                Await Me.OnVersionClickedAsync()
                                            End Sub
        ' Allow tooltip-only text (we set `ToolTipText` above); requires
        ' ShowItemToolTips so the OS tooltip pops up on hover.
        bar.ShowItemToolTips = True
        bar.Items.AddRange({Me._statusRequests, Me._statusClock, Me._statusDir, Me._statusVersion})
        Return bar
    End Function


End Class
