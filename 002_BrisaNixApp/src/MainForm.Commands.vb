' Command handlers for the main window. They build the odds grid's context menu and open or reuse
' the ticket-preparation window. They also apply settings, keep the log box bounded, check for a
' newer version, recheck the license, reread the purchasable balance and restart monitoring for
' another day. Selected grid rows flow into OpenBuyTicketFor, which keeps at most one
' BuyTicketForm in _buyForm and replaces it when another race is requested. Update checks share
' _updateChecking and _updateResult, so a click on the version can reuse the last result instead
' of fetching again.
Imports System.Threading
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Keirin
Imports BrisaNix.Core.Licensing
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Purchase
Imports BrisaNix.Core.Results
Imports BrisaNix.Core.Settings
Imports BrisaNix.Core.Updates

Partial Friend NotInheritable Class MainForm
    Inherits Form

    ''' <summary>オッズの表のメニュー（右クリック・⋮）を開く前に、今の決まりで中を作り直す。</summary>
    Private Sub OnGridMenuOpening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        ' Items are rebuilt on each opening so the captured race, bet type and combinations match
        ' the selection at that moment.
        _gridMenu.Items.Clear()
        Dim combos As IReadOnlyList(Of String) = _grid.SelectedCombinations()
        If Not _selectedRace.HasValue OrElse combos.Count = 0 Then
            e.Cancel = True   ' レースが選ばれていない・行がない時はメニューを出さない
            Return
        End If

        ' Copied into locals so the menu lambda keeps these values even if the selection changes
        ' before the item is clicked.
        Dim race As RaceKey = _selectedRace.Value
        Dim bt As BetType = _selectedBetType
        ' One combination shows as itself; several show as a count, e.g. three selected rows give
        ' "3点".
        Dim label As String = If(combos.Count = 1, combos(0), $"{combos.Count}点")

        ' 選んでいる種類・点数をそのまま文に織り込む（「○○ △▲点を車券の画面に入れる」）。
        Theme.AddMenuItem(_gridMenu, $"{BetTypeInfo.DisplayName(bt)} {label} を車券の画面に入れる",
                    Sub() AddToBuyTicket(race, bt, combos),
                    "", True)
        Theme.AddMenuItem(_gridMenu, "推移グラフを見る", AddressOf ShowGraph, "ダブルクリック", True)
        _gridMenu.Items.Add(New ToolStripSeparator())
        Theme.AddMenuItem(_gridMenu, "Ctrl・Shift を押しながらクリックすると、何行でも選べます", Nothing, "", False)
    End Sub

    ''' <summary>選んだ行の組合せを、いま表示中のレースの車券の準備画面に入れる。</summary>
    Private Sub AddToBuyTicket(race As RaceKey, bt As BetType, combos As IReadOnlyList(Of String))
        Dim bf As BuyTicketForm = OpenBuyTicketFor(race)
        ' Nothing means the monitor does not know the race or the old window refused to close, so
        ' nothing is added.
        If bf Is Nothing Then Return
        Dim msg As String = bf.AddCombinations(bt, combos)
        AppendLog(_clock.Now, $"{race.DisplayName} {msg}")
    End Sub

    Private Sub ShowBuyTicket()
        If Not _selectedRace.HasValue Then
            MessageBox.Show(Me, "先に左の一覧からレースを選んでください。", "車券を買う",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        OpenBuyTicketFor(_selectedRace.Value)
    End Sub

    ''' <summary>指定レースの車券の準備画面を出す（もう開いていれば前に持ってくる）。</summary>
    Private Function OpenBuyTicketFor(key As RaceKey) As BuyTicketForm
        ' A race the monitor cannot return is not prepared, and the caller receives Nothing.
        If _monitor.GetRace(key) Is Nothing Then Return Nothing
        ' When the same race is already open, it is restored from minimized and brought forward
        ' rather than opening a second window.
        If _buyForm IsNot Nothing AndAlso Not _buyForm.IsDisposed AndAlso _buyForm.TargetRace = key Then
            If _buyForm.WindowState = FormWindowState.Minimized Then _buyForm.WindowState = FormWindowState.Normal
            _buyForm.Activate()
            Return _buyForm
        End If
        If _buyForm IsNot Nothing AndAlso Not _buyForm.IsDisposed Then
            ' A window for a different race is closed first, and its own closing handling may
            ' cancel this.
            _buyForm.Close()
            If _buyForm.IsDisposed = False Then
                _buyForm.Activate()
                Return Nothing   ' 閉じるのを止めたら、そのままにする
            End If
        End If
        ' The lambdas ask the monitor each time they run, so the window reads the current race and
        ' confirmed bets for key rather than a snapshot.
        _buyForm = New BuyTicketForm(_purchase, _purchaseLedger, _monitor.History, _clock, key,
            Function() _monitor.GetRace(key), _selectedBetType,
            Function() _monitor.ConfirmedBets(key))
        _buyForm.Show(Me)
        _buyForm.Activate()
        Return _buyForm
    End Function

    Private Sub ShowHelp()
        Using frm As New HelpForm()
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ShowSettings()
        ' Remembered before the dialog so a changed log folder can be reported; the running log
        ' location is not switched here.
        Dim oldLogDir As String = _settings.LogDirectory
        Using frm As New SettingsForm(_settings)
            ' Cancelling returns before anything is applied or saved.
            If frm.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using
        ' Request throttling and raw-sample dumping are pushed to the live client right away,
        ' without a restart.
        _client.MinInterval = TimeSpan.FromMilliseconds(_settings.Monitor.MinRequestIntervalMs)
        _client.DumpSamples = _settings.Monitor.SaveRawSamples
        SettingsStore.Save(_settings, Nothing)
        AppendLog(_clock.Now, "設定を保存しました。")
        If oldLogDir <> _settings.LogDirectory Then
            AppendLog(_clock.Now, "保存先の変更はアプリの再起動後に反映されます。")
        End If
        ' 会場の段も作り直す
        _venueStripKey = ""
        ' Emptying _venueStripKey just before this call makes the strip rebuild rather than being
        ' treated as unchanged.
        RefreshVenueStrip()
        RefreshRaceList()   ' 一覧も作り直す
    End Sub

    Private Sub OpenLogFolder()
        Dim dir As String = AppPaths.EnsureDir(_settings.LogDirectory)
        ' EnsureDir supplies the folder path, which is quoted so a path with spaces reaches
        ' Explorer as one argument.
        Process.Start(New ProcessStartInfo("explorer.exe", $"""{dir}""") With {.UseShellExecute = True})
    End Sub

    Private Shared Sub SetText(c As Control, text As String)
        ' Assigning only when the value differs avoids redundant property changes when this is
        ' called repeatedly with the same text.
        If c.Text <> text Then c.Text = text
    End Sub

    Private Shared Sub SetFore(c As Control, color As Color)
        If c.ForeColor <> color Then c.ForeColor = color
    End Sub

    ''' <summary>
    ''' Once the box passes 60000 characters it keeps only the last 30000, so each trim roughly
    ''' halves the text and leaves room before the next trim.
    ''' </summary>
    Private Sub AppendLog(time As DateTime, message As String)
        ' ログが長くなりすぎないようにする。
        If _logBox.TextLength > 60000 Then _logBox.Text = _logBox.Text.Substring(_logBox.TextLength - 30000)
        _logBox.AppendText($"{time:HH:mm:ss} {message}{Environment.NewLine}")
    End Sub

    '■■■ 新しいバージョンの確認 ■■■

    ' 最新を取りに行き、新しければ案内する。
    ' userInitiated のとき（メニューから押した）は、新しくないと分かればその旨を伝える。
    Private Async Function CheckForUpdateAsync(userInitiated As Boolean) As Task
        ' Overlapping checks are dropped, e.g. a startup check still running when the user clicks
        ' the version.
        If _updateChecking Then Return
        _updateChecking = True
        Dim fail As String = Nothing
        Try
            _updateResult = Await AppUpdate.CheckAsync(CancellationToken.None)
        Catch ex As Exception When AppUpdate.IsCheckFailure(ex)
            fail = ex.Message
        Finally
            _updateChecking = False
        End Try
        ' The form may have closed during the await, so no log entry or dialog is attempted
        ' afterwards.
        If IsDisposed Then Return

        If fail IsNot Nothing Then
            AppendLog(_clock.Now, $"新しいバージョンを確認できませんでした（{fail}）。")
            If userInitiated Then
                MessageBox.Show(Me, $"新しいバージョンを確認できませんでした。{Environment.NewLine}{fail}", ProductInfo.ProductName,
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        ElseIf Not _updateResult.IsNewer Then
            ' Nothing is logged when the version is current; the message box appears only for a
            ' user-initiated check.
            If userInitiated Then MessageBox.Show(Me, $"お使いのバージョン（{AppVersion.ToDisplay(AppUpdate.CurrentVersion)}）が最新です。",
                                                  ProductInfo.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            AppendLog(_clock.Now, $"新しいバージョン {AppVersion.ToDisplay(_updateResult.LatestVersion)} が公開されています" & $"（今のバージョン: {AppVersion.ToDisplay(_updateResult.CurrentVersion)}）。")
            OfferUpdate()
        End If
    End Function

    Private Async Function OnVersionClickedAsync() As Task
        ' A newer result already known is offered again without another network check.
        If _updateResult IsNot Nothing AndAlso _updateResult.IsNewer Then
            OfferUpdate()
        Else
            Await CheckForUpdateAsync(userInitiated:=True)
        End If
    End Function

    Private Async Function RecheckLicenseAsync() As Task
        ' Cleared in Finally, so the flag resets even when the check throws.
        _licenseRechecking = True
        Try
            Dim decision As LicenseDecision = Await LicenseManager.CheckAsync(_settings, CancellationToken.None)
            ' Saved before the disposal check, so any change CheckAsync made to _settings persists
            ' even if the window is gone.
            SettingsStore.Save(_settings, Nothing)
            If IsDisposed Then Return
            If decision.Allowed Then
                AppendLog(_clock.Now, $"ライセンスを確かめました（{LicenseManager.StatusText(_clock.Now)}）。")
            Else
                AppendLog(_clock.Now, $"[注意] ライセンスの期限が過ぎました: {decision.Message}")
                Using dlg As New LicenseForm(_settings, True)
                    ' Any result other than OK in the license dialog closes the main window.
                    If dlg.ShowDialog(Me) <> DialogResult.OK Then Close()
                End Using
            End If
        Finally
            _licenseRechecking = False
        End Try
    End Function

    ''' <summary>購入可能額を投票サイトで読み直す。投票の画面が開いていなければ、レースを開いて読む。</summary>
    Private Async Sub RefreshBalance()
        ' Checked before EnsureVoteForm, because only a window that already existed is asked to
        ' reread in place.
        Dim hadForm As Boolean = _voteForm IsNot Nothing AndAlso Not _voteForm.IsDisposed
        Dim vf As VoteForm = EnsureVoteForm(False)
        If vf Is Nothing Then Return
        ' AndAlso skips RefreshBalanceAsync for a freshly created window, and a False result also
        ' falls through to opening a race.
        Dim isOpen As Boolean = hadForm AndAlso Await vf.RefreshBalanceAsync()
        If isOpen Then
            AppendLog(_clock.Now, "購入可能額を投票サイトで読み直しています…")
            Return
        End If
        ' The selected race is preferred; otherwise NextOpenRace supplies one, and Nothing from
        ' both ends here.
        Dim key As RaceKey? = If(_selectedRace, NextOpenRace())
        If Not key.HasValue Then
            AppendLog(_clock.Now, "[注意] 購入可能額を読むレースがありません（発売中のレースの投票の画面で読みます）。")
            Return
        End If
        AppendLog(_clock.Now, "購入可能額を読むため、投票サイトを開いています…")
        Await vf.OpenRaceAsync(key.Value, False)
    End Sub

    Private Async Function RunStartupChecksAsync() As Task
        Await CheckForUpdateAsync(False)
    End Function

    ' 指定の日で監視していなければ、監視と結果の取り込みをその日で始め直す。
    Private Async Function RestartMonitorAsync(day As DateTime) As Task
        ' Same day and already running means nothing changes, so the current selection survives.
        If day = _monitor.RaceDate AndAlso _monitor.IsRunning Then Return
        ' Both background tasks are awaited to stop before the selection, lists and grid are
        ' emptied.
        Await _monitor.StopAsync()
        Await _resultsCollector.StopAsync()
        _selectedRace = Nothing
        _betsCheckedAt = DateTime.MinValue
        _liveSwappedRace = Nothing
        _liveRestorePending = True
        _monitor.FocusRace = Nothing
        _raceList.SetRaces(Array.Empty(Of RaceInfo)())
        _venueStripKey = ""
        _venueStrip.Controls.Clear()
        ShowRaceHeader(Nothing)
        _grid.SetRows(New List(Of OddsRow)())
        ' Monitoring and result collection restart on the same day only after the views are
        ' cleared.
        _monitor.Start(day)
        _resultsCollector.Start(day)
    End Function
End Class
