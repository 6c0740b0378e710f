' Hosts the betting site in a WebView2 browser inside a form, logs in with saved credentials,
' opens a race's vote page by posting a form, and can fill the bet list, reach the confirm page
' and, by mode, press the final buttons. Completed navigations bump _navCount and call
' OnPageChanged, which drives automatic login and one re-post of a pending race after login.
' Public calls wait on _readyTcs until OnShown has initialized the browser. FillCartAsync and
' SubmitAsync run injected scripts through RunCartAsync and RunSubmitAsync in 250 ms polling
' loops. A 500 ms timer fills the PIN and reads the balance, and the flags _attemptRunning,
' _filling, _pinBusy and _probing keep overlapping async work from starting twice.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Keirin
Imports BrisaNix.Core.Purchase
Imports BrisaNix.Core.Voting

''' <summary>投票サイト（KEIRIN.JP）の操作・確認ウィンドウ。</summary>
Partial Friend NotInheritable Class VoteForm
    Inherits Form

    ''' <summary>
    ''' Supplies the URLs and the page tests (IsLoginPage, IsVotePage, IsSameSite, LeaksPassword)
    ''' that every navigation decision in this form goes through.
    ''' </summary>
    Private ReadOnly _site As VoteSiteInfo
    ''' <summary>
    ''' Credentials are read with TryLoad at each use rather than cached, so changes saved in the
    ''' credentials dialog apply to the next login, fill or timer tick.
    ''' </summary>
    Private ReadOnly _store As VoteCredentialStore
    ''' <summary>
    ''' Resolves a race to the value posted as the encp field. PostRaceAsync catches its HTTP,
    ''' timeout and parse exceptions and turns them into a status message.
    ''' </summary>
    Private ReadOnly _getRaceSiteKey As Func(Of RaceKey, Task(Of String))
    ''' <summary>
    ''' When Nothing, automatic probing and diagnostic saves are skipped and UpdateButtons keeps the
    ''' probe button disabled.
    ''' </summary>
    Private ReadOnly _probeDirectory As String
    ''' <summary>
    ''' Becomes True only after OnShown has initialized WebView2. Navigate, reload and the timer do
    ''' nothing before that.
    ''' </summary>
    Private _ready As Boolean
    ''' <summary>
    ''' Completes once: True when the browser is ready, False when initialization fails or the form
    ''' closes. Later TrySetResult calls are ignored, so all waiters see the first outcome.
    ''' </summary>
    Private ReadOnly _readyTcs As New TaskCompletionSource(Of Boolean)()

    '--- ログイン ---

    Private _attemptRunning As Boolean
    Private _autoArmed As Boolean = True   ' ログインの画面で一度だけ自動でログインする（失敗のあとは自動でやり直さない）
    ''' <summary>
    ''' After a failure, OnPageChanged leaves the failure message on screen instead of replacing it
    ''' with the idle login prompt.
    ''' </summary>
    Private _lastAttemptFailed As Boolean
    Private _loggedIn As Boolean           ' ログインを終えたあと

    '--- 投票画面を開く要求 ----

    ''' <summary>投票画面を開く要求。ログインの画面に戻されたときは、ログインのあとにもう一度開く。</summary>
    Private _pendingRace As RaceKey?
    ''' <summary>
    ''' Limits the re-post of the pending race after login to one per OpenRaceAsync call.
    ''' </summary>
    Private _pendingRetried As Boolean
    ''' <summary>
    ''' The race RefreshBalanceAsync reopens when the vote page's own refresh button cannot be
    ''' clicked.
    ''' </summary>
    Private _lastRace As RaceKey?

    '--- 作りの診断（ログインの画面は保存しない） ---

    Private ReadOnly _probedPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Blocks a second ProbeAsync while one is still polling or saving.
    ''' </summary>
    Private _probing As Boolean
    ''' <summary>
    ''' Created on the first probe that saves, then reused, so all probes from one window go into
    ''' one timestamped folder.
    ''' </summary>
    Private _probeFolder As String

    ''' <summary>買い目を入れている最中。</summary>
    Private _filling As Boolean

    '--- ページ遷移の数と、暗証番号の自動入力 ---

    Private _navCount As Integer
    ''' <summary>
    ''' Starts at the end of OnShown and stops in OnFormClosed. Each Tick runs OnPinTimerTick.
    ''' </summary>
    Private ReadOnly _pinTimer As New Timer() With {.Interval = 500}
    ''' <summary>
    ''' The tick handler awaits scripts, so this flag stops a new tick from starting while the
    ''' previous one is still running.
    ''' </summary>
    Private _pinBusy As Boolean

    '--- 残高の読み取り ---

    ''' <summary>動作ログに渡す行。</summary>
    Public Event LogMessage As EventHandler(Of String)

    ''' <summary>投票画面の残高を読み取り、前回と変わったときに発火する。</summary>
    Public Event BalanceRead As EventHandler(Of VoteBalance)

    ''' <summary>タイマーの回数（4 回に 1 回、残高を読む）。</summary>
    Private _balanceTick As Integer
    ''' <summary>
    ''' Holds the last reported balance as "limit|today|updated". Clearing it makes the next read
    ''' raise BalanceRead even when the values did not change.
    ''' </summary>
    Private _lastBalanceKey As String = ""

    ''' <summary>
    ''' Builds the controls only. The browser is initialized later, in OnShown, so nothing navigates
    ''' here.
    ''' </summary>
    Public Sub New(site As VoteSiteInfo, store As VoteCredentialStore, getRaceSiteKey As Func(Of RaceKey, Task(Of String)), probeDirectory As String, Optional mode As VoteMode = VoteMode.PrepareOnly)
        _site = site
        _store = store
        _getRaceSiteKey = getRaceSiteKey
        _probeDirectory = probeDirectory
        Text = "投票サイト（KEIRIN.JP）"
        Theme.StyleForm(Me)
        Size = New Size(1240, 960)
        MinimumSize = New Size(760, 520)
        StartPosition = FormStartPosition.CenterParent

        Dim bar As New Panel() With {.Dock = DockStyle.Top, .Height = 44, .BackColor = Theme.PanelColor, .Padding = New Padding(10, 8, 10, 8)}
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Right, .AutoSize = True, .WrapContents = False, .BackColor = Theme.PanelColor}
        ' Buttons are added to the right-docked flow panel in this order. Only the login button
        ' gets the accent color; the others pass Nothing to StyleButton.
        For Each entry In {(_loginButton, "ログインする"), (_credButton, "ログイン情報"), (_topButton, "トップ"), (_reloadButton, "再読み込み"), (_probeButton, "画面の作りを保存")}
            entry.Item1.Text = entry.Item2
            entry.Item1.AutoSize = True
            entry.Item1.MinimumSize = New Size(0, 28)
            entry.Item1.Margin = New Padding(6, 0, 0, 0)
            Theme.StyleButton(entry.Item1, If(entry.Item1 IsNot _loginButton, Nothing, Theme.AccentColor))
            buttons.Controls.Add(entry.Item1)
        Next
        _toolTip.SetToolTip(_probeButton, "いま開いている画面の「作り」（入力欄・ボタンの名前と、サイトのスクリプト）をログフォルダに保存します。" & Environment.NewLine & "買い目を自動で入れる機能を作る・直すための資料です。残高・氏名・入力した値は保存しません。")

        _status.Dock = DockStyle.Fill
        _status.TextAlign = ContentAlignment.MiddleLeft
        _status.ForeColor = Theme.DimColor
        _status.AutoEllipsis = True
        ' The Fill label is added before the right-docked button panel. WinForms docks the
        ' later-added control first, so the label takes only the width the buttons leave.
        bar.Controls.Add(_status)
        bar.Controls.Add(buttons)

        _note.Dock = DockStyle.Bottom
        _note.Height = 24
        _note.BackColor = Theme.PanelColor
        _note.ForeColor = Theme.DimColor
        _note.Font = Theme.SmallFont
        _note.TextAlign = ContentAlignment.MiddleLeft
        _note.Padding = New Padding(10, 0, 0, 0)
        ' Shows the note for the constructor's mode. FillCartAsync calls it again with the mode a
        ' fill really runs in.
        SetModeNote(mode)

        Controls.Add(_web)
        Controls.Add(_note)
        Controls.Add(bar)

        AddHandler _loginButton.Click, Sub(s, e) LoginNow()
        AddHandler _credButton.Click, Sub(s, e) EditCredentials()
        ' Navigate and the reload handler both check _ready, and UpdateButtons also keeps these
        ' buttons disabled until the browser is initialized.
        AddHandler _topButton.Click, Sub(s, e) Navigate(_site.TopUrl)
        AddHandler _reloadButton.Click, Sub(s, e)
                                            If _ready Then _web.Reload()
                                        End Sub
        ' Passes manual=True, so a probe started by the button reports problems in the status bar.
        ' Automatic probes from OnPageChanged pass False and stay silent.
        AddHandler _probeButton.Click, Async Sub(s, e) Await ProbeAsync(True)
        UpdateButtons()
    End Sub

    Private Sub SetModeNote(mode As VoteMode)
        ' Any mode other than Submit and DryRun, PrepareOnly included, gets the note asking the
        ' user to press the final buttons themselves.
        Select Case mode
            Case VoteMode.Submit
                _note.Text = "「車券を買う」の「投票する」で、この画面で投票の確定（暗証番号・「投票」・「OK」）まで自動で行います。手で開いた確認画面では、ボタンは押しません。"
            Case VoteMode.DryRun
                _note.Text = "【動作確認モード】「車券を買う」の「投票する」で、「投票」まで押して確認の金額を確かめ、「キャンセル」します（投票はしません）。"
            Case Else
                _note.Text = "投票の確定（確認画面の「投票」と「OK」）は、この画面でご自身で押してください（設定で、自動で押すようにもできます）。"
        End Select
    End Sub

    ''' <summary>
    ''' Initializes WebView2 with the environment from LivePanel, wires the navigation events, opens
    ''' the login page unless a race open is already pending, then releases everything waiting on
    ''' _readyTcs. Each failure path sets the result to False so waiting callers return instead of
    ''' hanging.
    ''' </summary>
    Protected Overrides Async Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        SetStatus("投票サイトを開いています…", Theme.DimColor)
        Try
            Dim environment = Await LivePanel.GetEnvironmentAsync()
            Await _web.EnsureCoreWebView2Async(environment)
        Catch ex As WebView2RuntimeNotFoundException
            SetStatus("この PC には WebView2 ランタイム（Edge）がないため、アプリの中で開けません。", Theme.RedColor)
            _readyTcs.TrySetResult(False)
            Return
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is COMException
            SetStatus(String.Format("投票サイトを開けませんでした: {0}", ex.Message), Theme.RedColor)
            _readyTcs.TrySetResult(False)
            Return
        End Try
        ' The form can be closed while initialization is awaited. In that case no handlers are
        ' wired and waiters get False.
        If IsDisposed Then
            _readyTcs.TrySetResult(False)
            Return
        End If
        Dim core = _web.CoreWebView2
        core.Settings.IsStatusBarEnabled = False
        AddHandler core.NavigationStarting, AddressOf OnNavigationStarting
        ' Every completed navigation bumps _navCount before OnPageChanged runs.
        ' WaitForVotePageAsync compares this count against the value taken before a post, to tell
        ' a newly loaded page from the one shown before.
        AddHandler core.NavigationCompleted, Sub(s, args)
                                                 _navCount += 1
                                                 OnPageChanged()
                                             End Sub
        AddHandler core.NewWindowRequested, AddressOf OnNewWindowRequested
        _ready = True
        UpdateButtons()
        ' When OpenRaceAsync was called before Shown, the login page is skipped. PostRaceAsync
        ' goes to the top page itself when the current page is not on the site.
        If Not _pendingRace.HasValue Then Navigate(_site.LoginUrl)
        _readyTcs.TrySetResult(True)
        AddHandler _pinTimer.Tick, AddressOf OnPinTimerTick
        _pinTimer.Start()
    End Sub

    ''' <summary>
    ''' Sets _readyTcs to False if it is still pending, so a call waiting for initialization returns
    ''' once the form is closed.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        _pinTimer.Stop()
        _pinTimer.Dispose()
        _readyTcs.TrySetResult(False)
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>開いているページ。WebView2 がまだ無ければ null。</summary>
    Private ReadOnly Property CurrentUri As Uri
        Get
            ' _web.Source can throw before initialization or after disposal. Both cases give
            ' Nothing, which every caller checks.
            Try
                Return _web.Source
            Catch ex As Exception When TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                Return Nothing
            End Try
        End Get
    End Property

    ' ======================================================
    '   動きの共通部分
    ' ======================================================

    ''' <summary>投票画面を POST で開くスクリプト（encp と disp を隠し項目で送る）。</summary>
    Private Shared Function PostFormScript(action As String, raceSiteKey As String) As String
        ' Builds a hidden POST form with the encp and disp fields and submits it. "}})" in the
        ' format string is an escaped "})" that closes the function, and each argument goes
        ' through Js, so quotes or backslashes in a value stay inside a string literal.
        Return "(function(action,encp,disp){var f=document.createElement('form');f.method='post';f.action=action;var add=function(n,v){var i=document.createElement('input');i.type='hidden';i.name=n;i.value=v;f.appendChild(i);};add('encp',encp);add('disp',disp);document.body.appendChild(f);f.submit();return 'ok';" & String.Format("}})({0},{1},{2})", Js(action), Js(raceSiteKey), Js(VoteSiteInfo.VoteDisplayId))
    End Function

    Private Shared Function Js(value As String) As String
        ' Serializes the value as a JSON string literal. Nothing becomes an empty string literal,
        ' so a missing key posts an empty field rather than breaking the script.
        Return JsonSerializer.Serialize(If(value, ""))
    End Function

    Private Sub Navigate(url As String)
        ' Calls before the browser is ready are silently ignored.
        If _ready Then _web.CoreWebView2.Navigate(url)
    End Sub

    Private Sub OnNavigationStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs)
        Dim target As Uri = Nothing
        ' A navigation whose URL _site.LeaksPassword flags is cancelled before the request goes
        ' out. Fail marks the login as failed, so OnPageChanged does not retry automatically.
        If Uri.TryCreate(e.Uri, UriKind.Absolute, target) AndAlso _site.LeaksPassword(target) Then
            e.Cancel = True
            Fail("送信の仕方がいつもと違ったため、送信を止めました（パスワードが URL に入るおそれがありました）。")
        End If
    End Sub

    Private Sub OnNewWindowRequested(sender As Object, e As CoreWebView2NewWindowRequestedEventArgs)
        ' Handled = True stops WebView2 from opening its own window. Same-site targets load in
        ' this view, other http/https URLs open in the default browser through the shell, and
        ' other schemes or unparseable URLs are dropped.
        e.Handled = True
        Dim target As Uri = Nothing
        If Uri.TryCreate(e.Uri, UriKind.Absolute, target) Then
            If _site.IsSameSite(target) Then
                Navigate(e.Uri)
                Return
            End If
            If target.Scheme <> Uri.UriSchemeHttp AndAlso target.Scheme <> Uri.UriSchemeHttps Then Return
            Try
                ' A Win32Exception from the shell start is ignored, so a missing URL handler only
                ' means the link does not open.
                Process.Start(New ProcessStartInfo(e.Uri) With {.UseShellExecute = True})
            Catch ex As Win32Exception
            End Try
        End If
    End Sub

    ''' <summary>画面が表示しているレースを文にする（例:「別のレース」）。</summary>
    Private Shared Function PageRaceText(r As CartScriptResult) As String
        ' With no race read from the page, the text is the fixed "別のレース". Otherwise the venue
        ' comes from Item2 through VenueCatalog, the race number is Item3 followed by "R", and
        ' Item1 goes in parentheses; a tuple whose Item3 is 7 gives "<venue> 7R（<Item1>）".
        If Not r.PageRace.HasValue Then
            Return "別のレース"
        End If
        Dim pageRace = r.PageRace.Value
        Return String.Format("{0} {1}R（{2}）", VenueCatalog.VenueName(pageRace.Item2), pageRace.Item3, pageRace.Item1)
    End Function

    Private Function IsOnLoginPage() As Boolean
        Dim current = CurrentUri
        ' False when no page is loaded yet.
        Return current IsNot Nothing AndAlso _site.IsLoginPage(current)
    End Function

    ''' <summary>失敗として状態に出し、動作ログに渡す。</summary>
    Private Function Failed(message As String) As BetPrepareResult
        ' The status is set only while the form exists, but the log event is always raised, so a
        ' failure is recorded even after the window has closed.
        If Not IsDisposed Then SetStatus(message, Theme.RedColor)
        RaiseEvent LogMessage(Me, "[投票サイト] [注意] " & message)
        Return New BetPrepareResult() With {.Status = LedgerStatus.Failed, .Message = message}
    End Function

    ''' <summary>投票できたかわからないとき（「OK」を押したあと）。投票サイトの照会で確かめるよう促す。</summary>
    Private Function Uncertain(message As String) As BetPrepareResult
        ' Used when OK may already have been pressed. The result carries the Unknown status rather
        ' than Failed, and the message asks the user to check the site's inquiry page.
        Dim text = message & "（買えたかどうかを、投票サイトの照会で確かめてください）"
        If Not IsDisposed Then SetStatus(text, Theme.RedColor)
        RaiseEvent LogMessage(Me, "[投票サイト] [要確認] " & text)
        Return New BetPrepareResult() With {.Status = LedgerStatus.Unknown, .Message = text}
    End Function

    ''' <summary>買い目スクリプトの結果（JSON）を診断として保存する。</summary>
    Private Sub SaveDiagnostics(kind As String, r As CartScriptResult)
        ' Skipped when there is no probe directory, no result, or an empty Raw. Files are named
        ' cart_<yyyyMMdd_HHmmss>_<kind>.json, so two saves of one kind within the same second
        ' overwrite each other.
        If _probeDirectory IsNot Nothing AndAlso r IsNot Nothing AndAlso r.Raw <> "" Then
            Try
                Directory.CreateDirectory(_probeDirectory)
                ' IO and access errors are swallowed, so a diagnostic save can never replace the
                ' caller's result with an exception.
                File.WriteAllText(Path.Combine(_probeDirectory, String.Format("cart_{0:yyyyMMdd_HHmmss}_{1}.json", DateTime.Now, kind)), r.Raw, New UTF8Encoding(False))
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            End Try
        End If
    End Sub

    Public Async Function OpenRaceAsync(race As RaceKey, Optional activate As Boolean = True) As Task
        ' The race is recorded before waiting for ready. OnShown then skips the login page, and
        ' OnPageChanged can post the race again after a login. Resetting _pendingRetried allows
        ' one retry per call.
        _pendingRace = race
        _pendingRetried = False
        _lastRace = race
        Dim ready = Await _readyTcs.Task
        If Not ready OrElse IsDisposed Then Return
        If activate Then Me.Activate()
        Await PostRaceAsync(race)
    End Function

    ''' <summary>レースの投票画面を開く。開く前のページ遷移の数を返す（開けなければ -1）。</summary>
    Private Async Function PostRaceAsync(race As RaceKey) As Task(Of Integer)
        ' The returned value is _navCount taken just before the form script runs, for
        ' WaitForVotePageAsync. -1 means the race could not be posted, and a status message is
        ' already set.
        Dim siteKey As String
        Try
            siteKey = Await _getRaceSiteKey(race)
        Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is TimeoutException OrElse TypeOf ex Is KeirinParseException
            SetStatus(String.Format("{0} を投票サイトで開けませんでした: {1}", race.DisplayName, ex.Message), Theme.RedColor)
            Return -1
        End Try
        If IsDisposed OrElse Not _ready Then Return -1
        SetStatus(String.Format("{0} の投票の画面を開いています…", race.DisplayName), Theme.DimColor)
        Try
            Dim current = CurrentUri
            ' The form is submitted from the current document, so when the browser is not on the
            ' site it first loads the top page. It then polls up to 60 × 250 ms (15 s) for a
            ' same-site URL whose readyState is "complete"; on timeout the post is still
            ' attempted.
            If current Is Nothing OrElse Not _site.IsSameSite(current) Then
                Navigate(_site.TopUrl)
                For i = 1 To 60
                    Await Task.Delay(250)
                    If IsDisposed Then Return -1
                    current = CurrentUri
                    If current IsNot Nothing AndAlso _site.IsSameSite(current) AndAlso VoteLoginScript.ReadString(Await _web.ExecuteScriptAsync("document.readyState")) = "complete" Then Exit For
                Next
            End If
            ' Read before the script runs, so the navigation the post causes is counted after this
            ' value.
            Dim since = _navCount
            Await _web.ExecuteScriptAsync(PostFormScript(_site.VoteUrl, siteKey))
            Return since
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is COMException
            SetStatus(String.Format("投票サイトの画面を操作できませんでした: {0}", ex.Message), Theme.RedColor)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Async Sub run after each completed navigation. On the login page it may start an automatic
    ''' login. On a vote page it clears the pending race and probes once per path. On any other
    ''' same-site page it posts the pending race once after login. Off-site pages are ignored.
    ''' </summary>
    Private Async Sub OnPageChanged()
        Dim current = CurrentUri
        If current Is Nothing OrElse IsDisposed Then Return
        If _site.IsLoginPage(current) Then
            ' While an attempt runs, login-page reloads are left to AttemptLoginAsync. Otherwise
            ' reaching the login page clears _loggedIn, so a pending race waits for a new login.
            If _attemptRunning Then Return
            _loggedIn = False
            Dim cred = _store.TryLoad()
            If cred Is Nothing OrElse Not cred.IsComplete Then
                SetStatus("ログイン情報が保存されていません。「ログイン情報」で保存すると、次から自動でログインします（この画面で手で入れてもログインできます）。", Theme.AmberColor)
                Return
            End If
            If Not _autoArmed Then
                If Not _lastAttemptFailed Then SetStatus("ログインの画面です。「ログインする」を押すと、保存したログイン情報でログインします。", Theme.DimColor)
                Return
            End If
            ' Disarmed before the attempt starts, so the automatic login runs once per arming;
            ' LoginNow re-arms it. AttemptLoginAsync is not awaited, and the _attemptRunning flag
            ' it sets at once guards against a second start.
            _autoArmed = False
            AttemptLoginAsync(cred)
            Return
        End If
        If Not _site.IsSameSite(current) Then Return
        If _site.IsVotePage(current) Then
            If _pendingRace.HasValue Then
                SetStatus(String.Format("{0} の投票の画面です。買い目の入力と投票は、この画面でご自身で行ってください。", _pendingRace.Value.DisplayName), Theme.AccentColor)
            End If
            _pendingRace = Nothing
            ' Each path is probed automatically at most once per window (compared
            ' case-insensitively). Script-call exceptions are swallowed here because an Async Sub
            ' has no caller to return them to.
            If _probeDirectory Is Nothing OrElse _probedPaths.Contains(current.AbsolutePath) Then Return
            Try
                Await ProbeAsync(False)
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is COMException
            End Try
            Return
        End If
        ' Example: a race is posted while logged out and the site shows the login page. The
        ' automatic login succeeds, and AttemptLoginAsync's Finally calls OnPageChanged on the
        ' same-site page it landed on, which posts the race again. _pendingRetried stops a second
        ' re-post.
        If Not _pendingRace.HasValue OrElse Not _loggedIn OrElse _pendingRetried OrElse _attemptRunning Then Return
        _pendingRetried = True
        Await PostRaceAsync(_pendingRace.Value)
    End Sub

    ''' <summary>
    ''' Enters the app's bets into the site's list and opens the confirm page. In Submit and DryRun
    ''' modes it goes on to SubmitAsync; PrepareOnly mode stops at the confirm page.
    ''' </summary>
    Public Async Function FillCartAsync(race As RaceKey, items As IReadOnlyList(Of CartItem), mode As VoteMode) As Task(Of BetPrepareResult)
        ' Returns before the Try, so a rejected call leaves _filling and the pending race
        ' untouched.
        If _filling Then Return Failed("ほかの買い目を入れている途中です。終わってから、もう一度押してください。")
        If items Is Nothing OrElse items.Count = 0 Then Return Failed("買い目がありません。")
        ' A fill in Submit or DryRun mode falls back to PrepareOnly when no PIN is saved, because
        ' SubmitAsync needs a 4-digit PIN in the confirm page's field.
        If mode <> VoteMode.PrepareOnly Then
            Dim saved = _store.TryLoad()
            If saved Is Nothing OrElse Not saved.HasPincode Then
                ' Without a saved PIN, the confirm page cannot be completed, so the fill stops
                ' there as in PrepareOnly mode.
                mode = VoteMode.PrepareOnly
                RaiseEvent LogMessage(Me, "[投票サイト] 暗証番号が保存されていないため、投票の確認画面で止めます（「ログイン情報」で暗証番号を保存すると、投票まで自動で行います）。")
            End If
        End If
        ' Set after the PIN check, so the note tells the mode this fill really runs in.
        SetModeNote(mode)
        _filling = True
        ' Clearing the pending race stops OnPageChanged from posting the race on its own while
        ' this fill drives the page. _lastRace is kept for RefreshBalanceAsync.
        _pendingRace = Nothing
        _lastRace = race
        Dim last As CartScriptResult = Nothing
        Try
            ' False means initialization failed or the form closed before it was ready.
            If Not (Await _readyTcs.Task) Then Return Failed("投票サイトの画面を開けませんでした。")
            Activate()
            ' Waits up to 100 × 250 ms (25 s) while an automatic login is running or about to run.
            ' It exits once no attempt runs and either the page is not the login page, automatic
            ' login is disarmed, or no credentials are saved, so nothing would log in by itself.
            For i = 1 To 100
                If Not _attemptRunning AndAlso (Not IsOnLoginPage() OrElse Not _autoArmed OrElse Not _store.Exists()) Then Exit For
                Await Task.Delay(250)
                If IsDisposed Then Return Failed("投票サイトの画面が閉じられました。")
            Next

            Dim page As CartScriptResult = Nothing
            ' At most two posts. If the first lands on the login page with nothing read, it logs
            ' in, waits up to 25 s for the login page to be left, and posts again. It stops after
            ' the first post when a page was read or when it was not on the login page, since a
            ' login would not help there.
            For attempt = 1 To 2
                SetStatus(String.Format("{0} の投票の画面を開いています…", race.DisplayName), Theme.DimColor)
                Dim since = Await PostRaceAsync(race)
                If since < 0 Then Return Failed(String.Format("{0} の投票の画面を開けませんでした。", race.DisplayName))
                page = Await WaitForVotePageAsync(race, since)
                If page IsNot Nothing OrElse attempt = 2 OrElse Not IsOnLoginPage() Then Exit For
                ' With no saved credentials LoginNow would only show a prompt, so the fill stops
                ' here.
                If Not _store.Exists() Then Return Failed("投票サイトにログインしていません。この画面でログインしてから、もう一度押してください。")
                LoginNow()
                For w = 1 To 100
                    Await Task.Delay(250)
                    If IsDisposed Then Return Failed("投票サイトの画面が閉じられました。")
                    If Not _attemptRunning AndAlso Not IsOnLoginPage() Then Exit For
                Next
                If IsOnLoginPage() Then Return Failed("投票サイトにログインできませんでした。この画面でログインしてから、もう一度押してください。")
            Next

            last = page
            If page Is Nothing Then
                If IsOnLoginPage() Then Return Failed("投票サイトにログインしていません。この画面でログインしてから、もう一度押してください。")
                Return Failed("投票の画面を読み取れませんでした（サイトの作りが変わった可能性があります）。この画面で、手で買い目を入れてください。")
            End If
            Select Case page.State
                ' OtherRace means the site showed a different race. ConfirmScreen means an earlier
                ' confirm page is still open, where the list cannot be filled.
                Case CartScriptState.OtherRace
                    Return Failed(String.Format("投票サイトで {0} を開けませんでした（画面は {1} を表示しています。発売していないか、締切を過ぎている可能性があります）。", race.DisplayName, PageRaceText(page)))
                Case CartScriptState.ConfirmScreen
                    Return Failed("投票サイトが投票の確認画面のままです。確認画面の「買い目変更」を押してから、もう一度押してください。")
            End Select

            ' Replace clears the site's list before adding the app's bets. Only a No answer in the
            ' dialog below switches to Append.
            Dim fillMode = VoteCartScript.CartMode.Replace
            Dim kept As CartScriptResult = Nothing
            ' In Submit and DryRun modes, leftover list items and drafts are always replaced
            ' without asking, so they are never voted with the app's bets. The logged count
            ' covers list items only.
            If (page.ItemCount > 0 OrElse page.DraftCount > 0) AndAlso mode <> VoteMode.PrepareOnly Then
                RaiseEvent LogMessage(Me, String.Format("[投票サイト] 買い目リストに残っていた買い目（{0}点）を消してから、アプリの買い目を入れます（一緒に投票されないように）。", page.ItemCount))
            ElseIf page.ItemCount > 0 OrElse page.DraftCount > 0 Then
                ' Counts list items that belong to other races, so the dialog can warn that
                ' keeping them votes them together with this race.
                Dim otherCount = VoteCartScript.OtherRaceItemCount(page, race)
                ' Example: 3 list items totalling 1,200 yen plus a draft give
                ' "買い目リストに3点（1,200円）、選んでいる途中の買い目". With no list items, only the draft phrase
                ' remains, without the leading comma.
                Dim what = If(page.ItemCount > 0, String.Format("買い目リストに{0}点（{1:#,0}円）", page.ItemCount, page.ListYen), "") & If(page.DraftCount > 0, If(page.ItemCount > 0, "、", "") & "選んでいる途中の買い目", "")
                Dim answer = MessageBox.Show(Me, String.Format("投票サイトに、すでに{0}があります。", what) & If(otherCount > 0, String.Format("（ほかのレースの買い目 {0}点 を含みます。残すと、一緒に投票されます）", otherCount), "") & Environment.NewLine & Environment.NewLine & "はい: それを消してから、アプリの買い目を入れる" & Environment.NewLine & "いいえ: それを残したまま、アプリの買い目を足す" & Environment.NewLine & "キャンセル: 入れない", "投票サイトの買い目リスト", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                ' Yes keeps Replace. No switches to Append and keeps the page read in kept, so
                ' Contains can allow the existing items. Cancel stops without touching the list.
                If answer = DialogResult.Cancel Then Return Failed("投票サイトの買い目リストに入れるのをやめました。")
                If answer = DialogResult.No Then
                    fillMode = VoteCartScript.CartMode.Append
                    kept = page
                End If
            End If

            ' Each unit is 100 yen, summed as Long; items with 3 and 2 units give 500 yen. The
            ' results later clamp this to Integer.MaxValue for their Integer field.
            Dim total = items.Sum(Function(item) item.Units * 100L)
            SetStatus(String.Format("{0} の買い目リストに {1}点（{2:#,0}円）を入れています…", race.DisplayName, items.Count, total), Theme.DimColor)
            Dim added = Await RunCartAsync(race, items, fillMode)
            last = added
            ' Any state but Filled stops the fill. TooMany gets its own message naming
            ' VoteCartScript.MaxItems.
            If added.State <> CartScriptState.Filled Then
                If added.State = CartScriptState.TooMany Then Return Failed(String.Format("投票サイトの買い目リストに入れられるのは {0}点 までです。", VoteCartScript.MaxItems))
                Return Failed(String.Format("買い目リストに入れられませんでした（{0}{1}）。この画面で、手で買い目を入れてください。", added.State, If(added.Message = "", "", ": " & added.Message)))
            End If

            Dim check = added
            ' The page may lag behind the script, so the list is re-read in Check mode up to 12
            ' times, 250 ms apart (3 s), until Contains finds the app's bets (plus any kept
            ' items).
            Dim matched = VoteCartScript.Contains(check, race, items, kept)
            For i = 1 To 12
                If matched Then Exit For
                Await Task.Delay(250)
                check = Await RunCartAsync(race, Array.Empty(Of CartItem)(), VoteCartScript.CartMode.Check)
                matched = VoteCartScript.Contains(check, race, items, kept)
            Next
            last = check
            If Not matched Then
                Return Failed(String.Format("買い目リストの中身が、入れた買い目と一致しませんでした（入れた {0}点、リスト {1}点）。", items.Count, check.ItemCount) & "この画面で買い目リストを確かめてください（「投票」は押していません）。")
            End If
            ' listYen covers every list item, including ones kept in Append mode. The
            ' PrepareOnly-mode warnings below compare against it.
            Dim listYen = check.ListYen
            RaiseEvent LogMessage(Me, String.Format("[投票サイト] {0} の買い目リストに入れました: {1}点 計{2:#,0}円（{3}）", race.DisplayName, items.Count, total, VoteCartScript.Describe(items, 8)))
            If check.Message <> "" Then
                RaiseEvent LogMessage(Me, String.Format("[投票サイト] 画面の表示の更新で注意: {0}（買い目リストには入っています）", check.Message))
            End If

            SetStatus("投票の確認画面を開いています…", Theme.DimColor)
            ' Confirm mode asks the script to move to the confirm page. On Disabled the vote page
            ' is posted again and Confirm retried once; if that repost fails, confirmRun stays
            ' Disabled and the confirm loop below is skipped.
            Dim confirmRun = Await RunCartAsync(race, Array.Empty(Of CartItem)(), VoteCartScript.CartMode.Confirm)
            last = confirmRun
            If confirmRun.State = CartScriptState.Disabled Then
                RaiseEvent LogMessage(Me, "[投票サイト] 「投 票」が押せない状態だったので、画面を開き直してもう一度押します。")
                Dim again = Await PostRaceAsync(race)
                If again >= 0 AndAlso (Await WaitForVotePageAsync(race, again)) IsNot Nothing Then
                    confirmRun = Await RunCartAsync(race, Array.Empty(Of CartItem)(), VoteCartScript.CartMode.Confirm)
                    last = confirmRun
                End If
            End If

            Dim confirm As CartScriptResult = Nothing
            ' This polls up to 15 s. The latest Confirm read is kept, but polling goes on
            ' until a positive total is readable. A confirm page with no total can therefore
            ' come out of the loop and fail the Submit check below.
            If confirmRun.State = CartScriptState.Clicked OrElse confirmRun.State = CartScriptState.ConfirmScreen Then
                For i = 1 To 60
                    Await Task.Delay(250)
                    If IsDisposed Then Return Failed("投票サイトの画面が閉じられました。")
                    Dim shown = Await RunCartAsync(race, Array.Empty(Of CartItem)(), VoteCartScript.CartMode.Check)
                    If shown.State = CartScriptState.ConfirmScreen Then
                        confirm = shown
                        If shown.TotalYen.HasValue AndAlso shown.TotalYen.Value > 0 Then Exit For
                    End If
                Next
            End If
            ' Brings the window to the front after the waits, since the user may have switched
            ' windows meanwhile.
            Activate()

            ' The list is filled but the confirm page was never read. This is a failure outside
            ' PrepareOnly mode, and in PrepareOnly mode the result is still Prepared.
            If confirm Is Nothing Then
                Dim message = String.Format("{0}: {1}点 計{2:#,0}円 を買い目リストに入れました。", race.DisplayName, items.Count, total) & String.Format("確認画面へは進めませんでした（{0}）。この画面の「投 票」を押して、内容を確かめてから投票してください（投票はしていません）。", confirmRun.State)
                SetStatus(message, Theme.AmberColor)
                RaiseEvent LogMessage(Me, "[投票サイト] " & message)
                SaveDiagnostics("confirm", confirmRun)
                ' Outside PrepareOnly mode, not reaching the confirm page is a failure. PrepareOnly mode
                ' reports the list as Prepared.
                If mode <> VoteMode.PrepareOnly Then Return Failed(message)
                ' The total is clamped to Integer.MaxValue because TotalYen is an Integer and
                ' total is a Long.
                Return New BetPrepareResult() With {.Status = LedgerStatus.Prepared, .TotalYen = CInt(Math.Min(total, Integer.MaxValue)), .Message = "投票サイトの買い目リストに入力（投票はしていません）"}
            End If

            last = confirm
            ' Notices the site shows on the confirm page end the fill in every mode, and the page
            ' is saved for diagnosis.
            If confirm.Errors <> "" Then
                SaveDiagnostics("confirm_errors", confirm)
                Return Failed(String.Format("投票の確認画面に、サイトの注意が出ました: {0}　内容を確かめてください（投票はしていません）。", confirm.Errors))
            End If

            Dim cred = _store.TryLoad()
            Dim pinFilled = False
            ' The PIN is filled whenever one is saved, in every mode. Errors are swallowed: in
            ' PrepareOnly mode only the message changes, and SubmitAsync checks the PIN field
            ' again.
            If cred IsNot Nothing AndAlso cred.HasPincode Then
                Try
                    ' Both "filled" and "done" count as the PIN being in the field; any other
                    ' state leaves pinFilled False.
                    Dim pinState = VoteLoginScript.ParsePincodeState(Await _web.ExecuteScriptAsync(VoteLoginScript.BuildPincode(_site, cred.Pincode)))
                    pinFilled = pinState = "filled" OrElse pinState = "done"
                Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is COMException
                End Try
            End If

            If mode <> VoteMode.PrepareOnly Then
                ' Submit and DryRun only go ahead when the confirm page's total equals the app's
                ' total exactly. In these modes the list was always replaced, so leftover
                ' items cannot make the totals match.
                If Not confirm.TotalYen.HasValue OrElse confirm.TotalYen.Value <> total Then
                    Return Failed(String.Format("確認画面の合計（{0}）が、", If(confirm.TotalYen.HasValue, confirm.TotalYen.Value.ToString("#,0") & "円", "読めません")) & String.Format("入れた買い目の合計 {0:#,0}円 と違うため、投票しませんでした。この画面で内容を確かめてください。", total))
                End If
                ' SubmitAsync reads the confirm page again, presses the vote button, checks the
                ' amount in the site's dialog and then presses OK, or Cancel in DryRun mode.
                Try
                    Return Await SubmitAsync(race, items, total, mode)
                Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is COMException
                    ' In Submit mode the exception may come after OK was pressed, so the result
                    ' is Uncertain rather than Failed. DryRun mode never presses OK, so it can
                    ' only fail.
                    If mode = VoteMode.Submit Then Return Uncertain(String.Format("投票の途中で投票サイトの画面を操作できなくなりました: {0}", ex.Message))
                    Return Failed(String.Format("投票サイトの画面を操作できませんでした: {0}", ex.Message))
                End Try
            End If

            Dim warning = ""
            ' PrepareOnly warnings: first a confirm total that differs from the list total;
            ' otherwise a list total above the app's total. Example: app 500 yen, list 1,700 yen
            ' with 1,200 yen kept warns that 1,700 yen would be voted together.
            If confirm.TotalYen.HasValue AndAlso confirm.TotalYen.Value <> listYen Then
                warning = String.Format("　※確認画面の合計 {0:#,0}円 が、買い目リストの合計 {1:#,0}円 と違います。内容をよく確かめてください。", confirm.TotalYen.Value, listYen)
            ElseIf listYen <> total Then
                warning = String.Format("　※買い目リストには、ほかの買い目もあります（合計 {0:#,0}円。一緒に投票されます）。", listYen)
            End If
            ' The closing hint depends on whether the PIN was filled above.
            Dim done = String.Format("{0}: {1}点 計{2:#,0}円 を入れて、投票の確認画面まで進めました。", race.DisplayName, items.Count, total) & If(pinFilled, "暗証番号は入れてあります。内容を確かめて「投票」→「OK」を押すと投票されます。", "暗証番号を入れて「投票」→「OK」を押すと投票されます。") & warning
            SetStatus(done, If(warning = "", Theme.AccentColor, Theme.AmberColor))
            RaiseEvent LogMessage(Me, "[投票サイト] " & done)
            Return New BetPrepareResult() With {.Status = LedgerStatus.Prepared, .TotalYen = CInt(Math.Min(total, Integer.MaxValue)), .Message = "投票サイトの投票の確認画面まで入力（投票はしていません）"}
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is COMException
            Return Failed(String.Format("投票サイトの画面を操作できませんでした: {0}", ex.Message))
        Finally
            ' Whatever path returns, an Error from the last script run is saved for
            ' diagnosis.
            If last IsNot Nothing AndAlso last.State = CartScriptState.Error Then
                SaveDiagnostics("error", last)
            End If
            ' Cleared on every path, exceptions included, so the next fill and the timer's PIN
            ' message are not blocked.
            _filling = False
        End Try
    End Function

    ''' <summary>
    ''' Polls 80 × 250 ms (20 s). Reads are skipped until _navCount passes sinceNav, so the page
    ''' shown before the post is never taken. The login page returns Nothing at once, so the caller
    ''' can log in. Ready and ConfirmScreen return at once, and OtherRace only from the 41st poll;
    ''' after timeout only a last OtherRace read is returned.
    ''' </summary>
    Private Async Function WaitForVotePageAsync(race As RaceKey, sinceNav As Integer) As Task(Of CartScriptResult)
        Dim seen As CartScriptResult = Nothing
        For i = 1 To 80
            Await Task.Delay(250)
            If IsDisposed Then Return Nothing
            If _navCount <= sinceNav Then Continue For
            Dim current = CurrentUri
            If current Is Nothing Then Continue For
            If _site.IsLoginPage(current) Then Return Nothing
            If Not _site.IsVotePage(current) Then Continue For
            seen = Await RunCartAsync(race, Array.Empty(Of CartItem)(), VoteCartScript.CartMode.Check)
            Select Case seen.State
                Case CartScriptState.Ready, CartScriptState.ConfirmScreen
                    Return seen
                Case CartScriptState.OtherRace
                    If i > 40 Then Return seen
            End Select
        Next
        Return If(seen IsNot Nothing AndAlso seen.State = CartScriptState.OtherRace, seen, Nothing)
    End Function

    Private Async Function RunCartAsync(race As RaceKey, items As IReadOnlyList(Of CartItem), mode As VoteCartScript.CartMode) As Task(Of CartScriptResult)
        Dim json As String
        Try
            ' The current time, formatted yyyyMMddHHmm with the invariant culture, goes to the
            ' script builder together with the race, items and mode.
            json = Await _web.ExecuteScriptAsync(VoteCartScript.Build(_site, race, items, mode, DateTime.Now.ToString("yyyyMMddHHmm", CultureInfo.InvariantCulture)))
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is COMException
            ' Script failures become Error instead of throwing, so callers only branch
            ' on State.
            Return New CartScriptResult() With {.State = CartScriptState.Error}
        End Try
        ' Parse turns the script's JSON reply into the State and counts that callers branch on.
        Return VoteCartScript.Parse(json)
    End Function

    ''' <summary>
    ''' Script failures map to Waiting, which callers treat as "not ready yet" and poll again.
    ''' expectedYen defaults to 0, and only the Ok call here passes it.
    ''' </summary>
    Private Async Function RunSubmitAsync(action As SubmitAction, Optional expectedYen As Long = 0) As Task(Of SubmitScriptResult)
        Try
            Return VoteSubmitScript.Parse(Await _web.ExecuteScriptAsync(VoteSubmitScript.Build(_site, action, expectedYen)))
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is COMException
            Return New SubmitScriptResult() With {.State = SubmitScriptState.Waiting}
        End Try
    End Function

    ''' <summary>確認画面で「投票」→「OK」を押し、受付の画面を確かめる（動作確認モードでは「キャンセル」する）。</summary>
    Private Async Function SubmitAsync(race As RaceKey, items As IReadOnlyList(Of CartItem), total As Long, mode As VoteMode) As Task(Of BetPrepareResult)
        ' Reads the state up to 9 times, 250 ms apart, until the confirm page is shown with a PIN
        ' of length 4 in its field. Anything else stops here, before any button is pressed.
        Dim r = Await RunSubmitAsync(SubmitAction.State)
        For i = 1 To 8
            If r.State = SubmitScriptState.Confirm AndAlso r.PinLength = 4 Then Exit For
            Await Task.Delay(250)
            r = Await RunSubmitAsync(SubmitAction.State)
        Next
        If r.State <> SubmitScriptState.Confirm Then Return Failed(String.Format("投票の確認画面を読めませんでした（{0}）。投票はしていません。", r.State))
        If r.PinLength <> 4 Then Return Failed("確認画面の暗証番号の欄に、暗証番号（4桁）を入れられませんでした。投票はしていません。")

        SetStatus(String.Format("{0}: 「投票」を押します…", race.DisplayName), Theme.DimColor)
        ' After the vote click, polls up to 40 × 250 ms (10 s) for either the site's amount
        ' confirmation or an alert.
        r = Await RunSubmitAsync(SubmitAction.Vote)
        If r.State <> SubmitScriptState.VoteClicked Then Return Failed(String.Format("確認画面の「投票」を押せませんでした（{0}）。投票はしていません。", r.State))
        For i = 1 To 40
            Await Task.Delay(250)
            If IsDisposed Then Return Failed("投票サイトの画面が閉じられました。投票はしていません。")
            r = Await RunSubmitAsync(SubmitAction.State)
            If r.ConfirmOpen OrElse r.AlertOpen Then Exit For
        Next
        ' An alert is closed before returning, so the page is not left with a dialog open. Nothing
        ' has been voted at this point.
        If r.AlertOpen Then
            Dim alertText = r.AlertText
            Await RunSubmitAsync(SubmitAction.CloseAlert)
            Return Failed(String.Format("投票サイトの注意: {0}（投票はしていません）", alertText))
        End If
        If Not r.ConfirmOpen Then Return Failed("「投票成立予定金額」の確認が出ませんでした。投票はしていません。")
        ' The amount in the site's dialog must equal the app's total exactly, or the dialog is
        ' cancelled. Example: total 500 with 500 shown continues; 600 shown cancels.
        If Not r.ConfirmYen.HasValue OrElse r.ConfirmYen.Value <> total Then
            Await RunSubmitAsync(SubmitAction.Cancel)
            Return Failed(String.Format("確認の金額（{0}）が、入れた買い目の合計 {1:#,0}円 と違うため、投票しませんでした。", r.ConfirmText, total))
        End If

        ' DryRun stops here, the last step before OK, and cancels the dialog, so it returns the
        ' DryRun status without voting.
        If mode = VoteMode.DryRun Then
            Await RunSubmitAsync(SubmitAction.Cancel)
            Dim message = String.Format("{0}: 動作確認 — 暗証番号を入れて「投票」を押し、確認の金額（{1:#,0}円）を確かめて「キャンセル」しました（投票はしていません）。", race.DisplayName, total)
            SetStatus(message, Theme.AccentColor)
            RaiseEvent LogMessage(Me, "[投票サイト] " & message)
            Return New BetPrepareResult() With {.Status = LedgerStatus.DryRun, .TotalYen = CInt(Math.Min(total, Integer.MaxValue)), .Message = String.Format("動作確認: 「投票」まで押して確認の金額（{0:#,0}円）を確かめ、「キャンセル」しました（投票はしていません）", total)}
        End If

        ' The expected total goes with the OK click so the script can refuse with
        ' Mismatch instead of pressing OK. This is a second check on top of the one just
        ' above.
        r = Await RunSubmitAsync(SubmitAction.Ok, total)
        ' Mismatch means the script read a different amount and did not press OK, so the dialog is
        ' cancelled.
        If r.State = SubmitScriptState.Mismatch Then
            Await RunSubmitAsync(SubmitAction.Cancel)
            Return Failed(String.Format("確認の金額（{0}）が、入れた買い目の合計 {1:#,0}円 と違うため、投票しませんでした。", r.ConfirmText, total))
        End If
        ' Any state other than Submitted is treated as OK not having been pressed.
        If r.State <> SubmitScriptState.Submitted Then Return Failed(String.Format("確認の「OK」を押せませんでした（{0}）。投票はしていません。", r.State))
        RaiseEvent LogMessage(Me, String.Format("[投票サイト] {0}: 「OK」を押しました（{1}点 計{2:#,0}円）。受付の画面を待っています…", race.DisplayName, items.Count, total))
        SetStatus(String.Format("{0}: 投票しています…", race.DisplayName), Theme.DimColor)

        ' Counts WrongPage reads over the whole wait, not in a row. After OK has been pressed, 8
        ' such reads give Uncertain rather than Failed.
        Dim errorPages = 0
        ' Polls 120 × 250 ms (30 s) for the site's answer. An alert on the confirm page means the
        ' site refused the vote, and it is never retried, since repeated PIN errors can lock the
        ' account.
        For i = 1 To 120
            Await Task.Delay(250)
            If IsDisposed Then Return Uncertain("「OK」を押したあと、投票サイトの画面が閉じられました。")
            r = Await RunSubmitAsync(SubmitAction.State)
            Select Case r.State
                Case SubmitScriptState.Confirm
                    If r.AlertOpen Then
                        Dim rejected = r.AlertText
                        Await RunSubmitAsync(SubmitAction.CloseAlert)
                        Return Failed(String.Format("投票サイトが投票を受け付けませんでした: {0}（暗証番号の誤りは、ロックを避けるため自動ではやり直しません）", rejected))
                    End If
                Case SubmitScriptState.WrongPage
                    errorPages += 1
                    If errorPages >= 8 Then Return Uncertain("「OK」を押したあと、投票サイトがエラーの画面に移りました。")
                Case SubmitScriptState.Result
                    ' Evaluate compares the receipt rows with the item count and total. Confirmed
                    ' returns at once. Otherwise, while fewer rows than items are shown and the
                    ' last poll has not come, it keeps polling; then the outcome is returned as
                    ' needing a check.
                    Dim outcome = VoteSubmitScript.Evaluate(r, items.Count, total)
                    If outcome.Status = LedgerStatus.Confirmed Then
                        Dim placed = String.Format("{0}: 投票しました（成立）。{1}", race.DisplayName, outcome.Message)
                        SetStatus(placed, Theme.AccentColor)
                        RaiseEvent LogMessage(Me, "[投票サイト] " & placed)
                        Return outcome
                    End If
                    If i < 120 AndAlso r.Rows.Count < items.Count Then Exit Select
                    If Not IsDisposed Then SetStatus(outcome.Message, Theme.RedColor)
                    RaiseEvent LogMessage(Me, "[投票サイト] [要確認] " & outcome.Message)
                    Return outcome
            End Select
        Next
        ' Reached only when the 30 s run out without a result or rejection, so the vote may or may
        ' not have gone through.
        Return Uncertain("「OK」を押してから30秒たっても、受付の画面が出ませんでした。")
    End Function

    ''' <summary>
    ''' Runs only on vote pages. The balance is read on the vote-page ticks 1, 5, 9 and so on, and
    ''' the saved PIN is filled on every tick. Only the "filled" state, not "done", sets the
    ''' message, and never during a fill, so FillCartAsync's own status is not overwritten.
    ''' </summary>
    Private Async Sub OnPinTimerTick(sender As Object, e As EventArgs)
        If _pinBusy OrElse Not _ready OrElse IsDisposed Then Return
        Dim current = CurrentUri
        If current Is Nothing OrElse Not _site.IsVotePage(current) Then Return
        _pinBusy = True
        Try
            _balanceTick += 1
            If _balanceTick Mod 4 = 1 Then Await ReadBalanceAsync()
            Dim cred = _store.TryLoad()
            If cred IsNot Nothing AndAlso cred.HasPincode Then
                Dim result = Await _web.ExecuteScriptAsync(VoteLoginScript.BuildPincode(_site, cred.Pincode))
                If VoteLoginScript.ParsePincodeState(result) = "filled" AndAlso Not IsDisposed AndAlso Not _filling Then
                    SetStatus("暗証番号を入れました。内容を確かめて「投票」→「OK」を押すと投票されます（このアプリは押しません）。", Theme.AccentColor)
                    RaiseEvent LogMessage(Me, "[投票サイト] 暗証番号を入れました。内容を確かめて「投票」→「OK」を押すと投票されます（このアプリは押しません）。")
                End If
            End If
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is COMException
        Finally
            ' Released in Finally so a failed script call does not stop all later ticks.
            _pinBusy = False
        End Try
    End Sub

    Private Async Function ReadBalanceAsync() As Task
        ' Parse can return Nothing, in which case nothing is raised.
        Dim balance = VoteBalanceScript.Parse(Await _web.ExecuteScriptAsync(VoteBalanceScript.Build(_site)), DateTime.Now)
        If balance IsNot Nothing AndAlso Not IsDisposed Then
            ' Example: two reads with the same limit, today amount and site time give the same
            ' key, so BalanceRead is raised once.
            Dim key = String.Format("{0}|{1}|{2}", balance.LimitYen, balance.TodayYen, balance.SiteUpdated)
            If key <> _lastBalanceKey Then
                _lastBalanceKey = key
                RaiseEvent BalanceRead(Me, balance)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns False when the browser is not ready, the form is closed or a fill is running. On a
    ''' vote page it first tries the site's refresh button; otherwise it posts _lastRace again. True
    ''' means a refresh was started; the new balance arrives later through BalanceRead.
    ''' </summary>
    Public Async Function RefreshBalanceAsync() As Task(Of Boolean)
        If Not (Await _readyTcs.Task) OrElse IsDisposed OrElse _filling Then Return False
        Try
            Dim current = CurrentUri
            If current IsNot Nothing AndAlso _site.IsVotePage(current) Then
                If VoteLoginScript.ReadString(Await _web.ExecuteScriptAsync(VoteBalanceScript.BuildRefresh(_site))) = "clicked" Then
                    ' Clearing the key makes the next timer read report the balance even if it did
                    ' not change.
                    _lastBalanceKey = ""
                    Return True
                End If
            End If
            If _lastRace.HasValue Then
                _lastBalanceKey = ""
                Return (Await PostRaceAsync(_lastRace.Value)) >= 0
            End If
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is COMException
        End Try
        Return False
    End Function

    ''' <summary>
    ''' ログインの試行を始める。ログインの画面でなければログインのページを開くだけで、
    ''' 読み込みでログインの補助が自動で動く。
    ''' </summary>
    Private Sub LoginNow()
        If Not _ready OrElse _attemptRunning Then Return
        _autoArmed = True
        _lastAttemptFailed = False
        Dim current = CurrentUri
        If current IsNot Nothing AndAlso _site.IsLoginPage(current) Then
            OnPageChanged()
            Return
        End If
        Navigate(_site.LoginUrl)
    End Sub

    ''' <summary>
    ''' Leaving the login page for a same-site page at any point sets reachedSite, and Finally then
    ''' calls Succeeded and OnPageChanged; that second call is where a pending race gets posted
    ''' again.
    ''' </summary>
    Private Async Function AttemptLoginAsync(cred As VoteCredentials) As Task
        _attemptRunning = True
        UpdateButtons()
        SetStatus("ログインしています…", Theme.DimColor)
        Dim reachedSite = False
        Try
            Dim script = VoteLoginScript.Build(_site, cred)
            Dim loginState = LoginScriptState.Waiting
            ' The login script is re-run every 300 ms, up to 40 times (about 12 s), while it
            ' reports Waiting.
            For i = 1 To 40
                If IsDisposed Then Return
                Dim current = CurrentUri
                If current Is Nothing Then Return
                If Not _site.IsLoginPage(current) Then
                    If _site.IsSameSite(current) Then reachedSite = True
                    Return
                End If
                loginState = VoteLoginScript.ParseState(Await _web.ExecuteScriptAsync(script))
                If loginState <> LoginScriptState.Waiting Then Exit For
                Await Task.Delay(300)
            Next
            ' WrongPage ends the attempt without marking a failure.
            If loginState = LoginScriptState.WrongPage Then Return
            ' Any state other than Waiting, WrongPage or Submitted, including a loop that ended
            ' still Waiting, is treated as an unreadable login page.
            If loginState <> LoginScriptState.Submitted Then
                Fail("ログインの画面を読み取れませんでした（サイトの作りが変わった可能性があります）。この画面で手で入れてログインしてください。")
                Return
            End If
            RaiseEvent LogMessage(Me, "[投票サイト] ログイン情報を入れて「ログイン」を押しました。")
            ' After an initial 800 ms, polls 50 × 300 ms. A same-site page means success and an
            ' off-site page fails with the base message. From the 6th poll, when the document is
            ' complete, error text on the page ends the attempt, and from the 20th such poll it
            ' gives up.
            Await Task.Delay(800)
            For i = 1 To 50
                Await Task.Delay(300)
                If IsDisposed Then Return
                Dim current = CurrentUri
                If current Is Nothing Then Return
                If Not _site.IsLoginPage(current) Then
                    If _site.IsSameSite(current) Then
                        reachedSite = True
                    Else
                        Fail("")
                    End If
                    Return
                End If
                If i >= 6 AndAlso VoteLoginScript.ReadString(Await _web.ExecuteScriptAsync("document.readyState")) = "complete" Then
                    Dim errors = VoteLoginScript.ParseErrors(Await _web.ExecuteScriptAsync(VoteLoginScript.ReadErrorsScript))
                    If errors <> "" Then
                        Fail(String.Format("（サイトの表示: {0}）", errors))
                        Return
                    End If
                    If i >= 20 Then Exit For
                End If
            Next
            Fail("（ログインの画面から先に進みませんでした。認証IDとパスワードを確かめてください）")
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is COMException
        Finally
            ' Cleared before Succeeded and OnPageChanged run, so OnPageChanged's _attemptRunning
            ' checks let the re-post go ahead.
            _attemptRunning = False
            If Not IsDisposed Then
                UpdateButtons()
                If reachedSite Then
                    Succeeded()
                    OnPageChanged()
                End If
            End If
        End Try
    End Function

    ''' <summary>ログインが成功した。</summary>
    Private Sub Succeeded()
        ' Repeated successes log only once until Fail or the login page clears _loggedIn.
        If _loggedIn Then Return
        _loggedIn = True
        _lastAttemptFailed = False
        SetStatus("ログインしました。", Theme.AccentColor)
        RaiseEvent LogMessage(Me, "[投票サイト] ログインしました。")
    End Sub

    ''' <summary>ログインに失敗した。</summary>
    Private Sub Fail(detail As String)
        _lastAttemptFailed = True
        _loggedIn = False
        ' An empty detail or one starting with "（" is appended to the base sentence; other text is
        ' shown as it is. Example: "（サイトの表示: X）" becomes "ログインできませんでした（サイトの表示: X）。".
        Dim message = If(detail.StartsWith("（") OrElse detail = "", String.Format("ログインできませんでした{0}。", detail), detail)
        SetStatus(message, Theme.RedColor)
        RaiseEvent LogMessage(Me, "[投票サイト] [注意] " & message & " 自動ではやり直しません（続けて失敗するとロックされることがあるため）。ログイン情報を確かめて「ログインする」を押すか、投票サイトの画面で手でログインしてください。")
    End Sub

    ''' <summary>ファイル名にできない文字を置き換える。</summary>
    Private Shared Function SafeName(name As String) As String
        ' Replaces characters that are not allowed in file names with "_", turns an empty result
        ' into "page" and cuts anything longer to 80 characters; "vote/list" becomes "vote_list".
        Dim invalid = Path.GetInvalidFileNameChars()
        Dim safe = New String(name.Select(Function(c) If(invalid.Contains(c), "_"c, c)).ToArray())
        If safe.Length = 0 Then Return "page"
        If safe.Length <= 80 Then Return safe
        Return safe.Substring(0, 80)
    End Function

    Private Sub SetStatus(text As String, color As Color)
        If IsDisposed Then Return
        _status.Text = text
        _status.ForeColor = color
        ' The label ends long text with an ellipsis, so the tooltip carries the full message.
        _toolTip.SetToolTip(_status, text)
    End Sub

    Private Sub UpdateButtons()
        ' The login button stays disabled during an attempt, so LoginNow cannot be started twice
        ' from the UI.
        _loginButton.Enabled = _ready AndAlso Not _attemptRunning
        _topButton.Enabled = _ready
        _reloadButton.Enabled = _ready
        _probeButton.Enabled = _ready AndAlso _probeDirectory IsNot Nothing
    End Sub

    ''' <summary>保存したログインの設定を変える。</summary>
    Private Sub EditCredentials()
        ' The dialog is disposed by Using. Only OK goes on: the log says saved or cleared
        ' according to Exists, and saved credentials start a login at once.
        Using dialog As New VoteCredentialForm(_store)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using
        RaiseEvent LogMessage(Me, If(_store.Exists(), "[投票サイト] ログイン情報を保存しました。", "[投票サイト] ログイン情報を消しました。"))
        If _store.Exists() Then LoginNow()
    End Sub

    ''' <summary>いまの画面の作りを保存する。</summary>
    Private Async Function ProbeAsync(manual As Boolean) As Task
        ' Never runs on the login page or off the site, so the saved structure comes only from
        ' logged-in site pages. The path is added before running, so a probe that fails is not
        ' retried automatically.
        If _probing OrElse Not _ready OrElse _probeDirectory Is Nothing Then Return
        Dim page = CurrentUri
        If page Is Nothing OrElse Not _site.IsSameSite(page) Then
            If manual Then SetStatus("投票サイトのページを開いてから押してください。", Theme.AmberColor)
            Return
        End If
        If _site.IsLoginPage(page) Then
            If manual Then SetStatus("ログインしてから押してください（ログインの画面は保存しません）。", Theme.AmberColor)
            Return
        End If
        _probing = True
        _probedPaths.Add(page.AbsolutePath)
        Try
            ' Only a manual probe clears window.__oeProbe before starting.
            If manual Then Await _web.ExecuteScriptAsync("window.__oeProbe=null;")
            Await _web.ExecuteScriptAsync(VotePageProbeScript.Start(_site))
            Dim finished = False
            ' Polls 120 × 250 ms (30 s) for the probe script to report "done".
            For i = 1 To 120
                Await Task.Delay(250)
                If IsDisposed Then Return
                If VotePageProbeScript.Unwrap(Await _web.ExecuteScriptAsync(VotePageProbeScript.StateScript)) = "done" Then
                    finished = True
                    Exit For
                End If
            Next
            If Not finished Then
                If manual Then SetStatus("画面の作りを読み取れませんでした。", Theme.AmberColor)
                Return
            End If

            Dim summary = VotePageProbeScript.Unwrap(Await _web.ExecuteScriptAsync(VotePageProbeScript.ReadSummary))
            If summary = "" Then Return
            If _probeFolder Is Nothing Then _probeFolder = Path.Combine(_probeDirectory, DateTime.Now.ToString("yyyyMMdd_HHmmss"))
            Dim jsFolder = Path.Combine(_probeFolder, "js")
            Directory.CreateDirectory(jsFolder)
            ' The page path becomes the file name: "/a/b" is trimmed to "a/b", then "a_b",
            ' prefixed with the time as HHmmss.
            Dim pageName = SafeName(page.AbsolutePath.Trim("/"c).Replace("/"c, "_"c))
            File.WriteAllText(Path.Combine(_probeFolder, String.Format("{0:HHmmss}_{1}.json", DateTime.Now, pageName)), summary, New UTF8Encoding(False))

            Dim sourceCount = 0
            Using summaryDoc = JsonDocument.Parse(summary)
                ' The summary's sourceCount sets how many script sources are fetched one by one
                ' below; a missing property raises KeyNotFoundException, caught below.
                sourceCount = summaryDoc.RootElement.GetProperty("sourceCount").GetInt32()
            End Using
            For i = 0 To sourceCount - 1
                Dim source = VotePageProbeScript.Unwrap(Await _web.ExecuteScriptAsync(VotePageProbeScript.ReadScript(i)))
                If source <> "" Then
                    Using sourceDoc = JsonDocument.Parse(source)
                        Dim url = sourceDoc.RootElement.GetProperty("url").GetString()
                        Dim body = sourceDoc.RootElement.GetProperty("text").GetString()
                        If Not String.IsNullOrEmpty(body) Then
                            ' Each source is saved under the last segment of its URL path, so two
                            ' scripts with the same file name overwrite each other.
                            Dim fileName = SafeName(New Uri(url).AbsolutePath.Split("/"c).Last())
                            File.WriteAllText(Path.Combine(jsFolder, fileName), body, New UTF8Encoding(False))
                        End If
                    End Using
                End If
            Next

            Dim message = String.Format("この画面の作りを保存しました（{0}）。", _probeFolder)
            If manual Then SetStatus(message, Theme.AccentColor)
            RaiseEvent LogMessage(Me, "[投票サイト] " & message & " 買い目を自動で入れる機能を作るための資料です（残高・氏名・入力した値は入っていません）。")
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is KeyNotFoundException OrElse TypeOf ex Is UriFormatException
            If manual Then SetStatus(String.Format("画面の作りを保存できませんでした: {0}", ex.Message), Theme.AmberColor)
        Finally
            ' Released in Finally so a failed probe does not block later ones.
            _probing = False
        End Try
    End Function

End Class
