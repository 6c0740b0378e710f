' Shows one row's live stream inside a WebView2, under a small header with a title, a swap button
' and a venue drop-down, and above a bets-and-result strip that folds away when there are no bets.
' ShowRace, ShowVenue and ShowWaiting record the wanted URL and venue and then call Sync. Sync
' creates the WebView2 lazily from an environment shared by all panels, and navigates only when
' the wanted URL differs from the one shown. After each successful navigation, the video is
' stretched to fill the page and EnsurePlayingAsync polls playback once a second. A generation
' counter cancels older polls. The panel's own height is derived from its padding, the header, the
' video height and the bets strip, and it is recomputed on resize and whenever the bets change.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Keirin
Imports BrisaNix.Core.Models

''' <summary>
''' レース欄 1 行のライブ映像パネル。
''' 上部の小さな内部ヘッダ（タイトルと ▲入れ替えボタン）だけを持ち、
''' 外枠の矩形線と背景色は親がグループ全体にかけるため描かない。
''' 公式ライブ（Keirin の配信ページ）を WebView2 の埋め込みで映す。
''' 買い目と的中結果は映像の下に出す（買い目が無いときは畳む）。
''' メインに入れた場だけ音を出す。
''' 音ありで再生を始められなかったときは音なしで再生し、それでも始まらないときはログに出す。
''' 映像の部分を画面いっぱいに広げ、ブラウザの右クリックと開発者ツールは止めている。
''' WebView2 ランタイムが無いと映像を映せないので、公式サイトで見るよう案内する。
''' </summary>
Friend NotInheritable Class LivePanel
    Inherits Panel

    ''' <summary>上部の内部ヘッダの高さ（ピクセル）。</summary>
    Public Const HeaderHeight As Integer = 30

    ''' <summary>買い目本文の高さの上限（ピクセル。超えた分は省略記号で畳む。全文はツールチップで見られる）。</summary>
    Private Const MaxBetsTextHeight As Integer = 112

    ''' <summary>買い目と的中結果の全文を出すツールチップ。</summary>
    Private ReadOnly _tip As New ToolTip

    ''' <summary>WebView2 の初期化環境。全枠共通で 1 インスタンスを使う。</summary>
    Private Shared _environment As Task(Of CoreWebView2Environment)

    ''' <summary>選択欄の先頭（映さない）の項目。</summary>
    Private Const NoVenueText As String = "（映さない）"

    ''' <summary>
    ''' Header title; it fills whatever width the drop-down and the swap button leave.
    ''' </summary>
    Private ReadOnly _title As New Label
    ''' <summary>▲ 入れ替えボタン。</summary>
    Private ReadOnly _swapButton As New Button
    ''' <summary>場の選択欄（手動の行だけに出す）。</summary>
    Private ReadOnly _venueBox As New ComboBox
    ''' <summary>選択欄の各項目の場コード（先頭の 0 は映さない）。</summary>
    Private _venueCodes As New List(Of Integer) From {0}
    ''' <summary>手動で場を選ぶ行か。</summary>
    Private _manualMode As Boolean
    ''' <summary>映す場の場コード。</summary>
    Private _wantedPlace As Integer

    ''' <summary>
    ''' Video area between the header and the bets strip; it holds the placeholder, and later the
    ''' WebView2 is brought to the front above it.
    ''' </summary>
    Private ReadOnly _body As New Panel
    ''' <summary>
    ''' Message shown while no page is wanted, or permanently once the runtime is known to be
    ''' missing.
    ''' </summary>
    Private ReadOnly _placeholder As New Label

    ''' <summary>買い目欄と的中結果を載せる区画。</summary>
    Private ReadOnly _betsPanel As New Panel
    ''' <summary>出走と予想の行。</summary>
    Private ReadOnly _betsLabel As New Label
    ''' <summary>的中結果・着順の行。</summary>
    Private ReadOnly _resultLabel As New Label

    ''' <summary>
    ''' Stays Nothing until CreateWebAsync has finished configuring the control, and is set back to
    ''' Nothing after the browser process exits.
    ''' </summary>
    Private _web As WebView2
    ''' <summary>WebView2 の初期化中（二重に作らないため）。</summary>
    Private _initializing As Boolean
    ''' <summary>この PC に WebView2 ランタイムが無い（以後ライブは映さない）。</summary>
    Private _unavailable As Boolean
    ''' <summary>
    ''' Decides which panel is unmuted and hides the swap button.
    ''' </summary>
    Private _isMain As Boolean
    ''' <summary>映像（WebView2）の高さ。</summary>
    Private _videoHeight As Integer = 270
    ''' <summary>
    ''' True whenever the bets text is non-empty; it drives the strip's visibility, BetsHeight and
    ''' the strip's share of the total height.
    ''' </summary>
    Private _hasBets As Boolean
    ''' <summary>映したい配信ページの URL。</summary>
    Private _wantedUrl As String = ""
    ''' <summary>いま開いている配信ページの URL。</summary>
    Private _shownUrl As String = ""
    ''' <summary>映す場の名前（ログ用）。</summary>
    Private _wantedVenue As String = ""
    ''' <summary>外部表示用としてポップアウトされているか。</summary>
    Private _standalone As Boolean

    ''' <summary>ステータスメッセージをフォーム側へ流すためのイベント。</summary>
    Public Event LogMessage As EventHandler(Of String)
    ''' <summary>▲ボタンが押されたことを通知する。</summary>
    Public Event SwapRequested As EventHandler
    ''' <summary>場の選択が明示的に行われたことを通知する。</summary>
    Public Event VenueSelected As EventHandler
    ''' <summary>買目欄の高さが変わったことを通知する。</summary>
    Public Event BetsHeightChanged As EventHandler

    ''' <summary>映像の要素を画面いっぱいに広げるスクリプト。</summary>
    Friend Const FocusVideoScript As String = "(function(){var n=0;var t=setInterval(function(){var v=document.getElementById('videoPlayer');if(v){v.style.cssText+=';position:fixed;left:0;top:0;width:100vw;height:100vh;z-index:2147483000;background:#000;object-fit:contain;';document.documentElement.style.overflow='hidden';if(document.body)document.body.style.overflow='hidden';clearInterval(t);}if(++n>40)clearInterval(t);},250);})();"

    ''' <summary>映像の再生を試み、その状態を返すスクリプト。</summary>
    Friend Const StartVideoScript As String = "(function(){if(/エラー/.test(document.title))return 'error:page';var v=document.getElementById('videoPlayer');var m=document.getElementById('videoMsgArea');if(!v)return (m&&/dispon/.test(m.className))?'unavailable':'waiting';if(!(v.currentSrc||v.src))return 'waiting';if(!window.__oeVol){window.__oeVol=true;v.muted=false;v.volume=1;}if(!v.paused&&!v.ended)return v.muted?'muted':'playing';var p;try{p=v.play();}catch(e){return 'error:'+e.message;}if(p&&typeof p.catch==='function'){p.catch(function(err){window.__oePlayError=String(err&&err.name||err);if(err&&err.name==='NotAllowedError'){v.muted=true;var q=v.play();if(q&&q.catch)q.catch(function(){});}});}return window.__oePlayError?'error:'+window.__oePlayError:'started';})()"

    ''' <summary>再生確認の世代（新しい読み込みが始まったら古い確認をやめる）。</summary>
    Private _playGeneration As Integer

    ''' <summary>
    ''' Layout relies on docking: the header sits at the top, the bets strip at the bottom, and the
    ''' body fills the rest.
    ''' </summary>
    Public Sub New()
        ' The top and bottom padding of 4 add 8 to the total that UpdateHeight computes.
        Padding = New Padding(0, 4, 0, 4)
        BackColor = Theme.BgColor

        ' 内部のヘッダ（タイトル・▲入れ替えボタン）だけを描く。枠線と枠色は親の役目
        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = HeaderHeight, .Padding = New Padding(0, 3, 0, 3)}
        _title.Dock = DockStyle.Fill
        _title.Font = Theme.UiFontBold
        _title.ForeColor = Theme.TextColor
        _title.TextAlign = ContentAlignment.MiddleLeft
        _swapButton.Size = New Size(104, 24)
        _swapButton.Dock = DockStyle.Right
        _swapButton.Visible = False
        Theme.StyleButton(_swapButton)
        _swapButton.Font = Theme.SmallFont
        _swapButton.Text = "▲ 上と入れ替え"
        ' The button only raises SwapRequested; the actual reordering is left to whoever handles
        ' it.
        AddHandler _swapButton.Click, Sub(s, e) RaiseEvent SwapRequested(Me, EventArgs.Empty)
        _venueBox.Dock = DockStyle.Left
        _venueBox.Width = 124
        _venueBox.DropDownStyle = ComboBoxStyle.DropDownList
        _venueBox.FlatStyle = FlatStyle.Flat
        _venueBox.BackColor = Theme.PanelColor
        _venueBox.ForeColor = Theme.TextColor
        _venueBox.Font = Theme.UiFont
        _venueBox.Visible = False
        ' Index 0 of the items always pairs with code 0 in _venueCodes, so item indices and codes
        ' stay aligned.
        _venueBox.Items.Add(NoVenueText)
        _venueBox.SelectedIndex = 0
        ' SelectionChangeCommitted fires only for user choices, so selections set from code (such
        ' as in SetVenues) never raise VenueSelected.
        AddHandler _venueBox.SelectionChangeCommitted, Sub(s, e) RaiseEvent VenueSelected(Me, EventArgs.Empty)
        header.Controls.Add(_title)
        header.Controls.Add(_swapButton)
        header.Controls.Add(_venueBox)
        ' 映像の領域と（下の）情報の区画
        _body.Dock = DockStyle.Fill
        _body.BackColor = Theme.PanelColor
        _placeholder.Dock = DockStyle.Fill
        _placeholder.TextAlign = ContentAlignment.MiddleCenter
        _placeholder.ForeColor = Theme.FaintColor
        _placeholder.Font = Theme.SmallFont
        _body.Controls.Add(_placeholder)
        _betsPanel.Dock = DockStyle.Bottom
        _betsPanel.Padding = New Padding(8, 6, 8, 6)
        _betsPanel.BackColor = Theme.RaisedColor
        _betsPanel.Visible = False
        ' Both labels have fixed heights that UpdateHeight assigns; text that does not fit is cut
        ' with an ellipsis, and the tooltip carries the full text.
        For Each label In {_betsLabel, _resultLabel}
            label.Dock = DockStyle.Top
            label.AutoSize = False
            label.AutoEllipsis = True
        Next
        _betsLabel.Font = Theme.UiFont
        _betsLabel.ForeColor = Theme.TextColor
        _resultLabel.Font = Theme.UiFontBold
        _betsPanel.Controls.Add(_resultLabel) ' 上に出走と予想、その下に的中結果を出す
        _betsPanel.Controls.Add(_betsLabel)

        ' Controls dock in reverse order of addition, so the header (added last) takes the top
        ' first, then the strip takes the bottom, and the body fills what remains.
        Controls.Add(_body)
        Controls.Add(_betsPanel)
        Controls.Add(header)
    End Sub

    ''' <summary>映しているレース（場だけを映すときは Nothing）。</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Race As RaceKey?

    ''' <summary>メインに入っているか。</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property IsMain As Boolean
        Get
            Return _isMain
        End Get
        Set(value As Boolean)
            _isMain = value
            ' Re-applies the button visibility and the mute immediately, so moving into or out of
            ' the main slot needs no reload.
            UpdateButtons()
            ApplyMute()
        End Set
    End Property

    ''' <summary>映す場の場コード。</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Venue As Integer
        Get
            Return _wantedPlace
        End Get
    End Property

    ''' <summary>手動で場を選ぶ行か（場の選択欄を出す）。</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ManualMode As Boolean
        Get
            Return _manualMode
        End Get
        Set(value As Boolean)
            _manualMode = value
            _venueBox.Visible = value
            _title.Padding = New Padding(If(value, 8, 0), 0, 0, 0)
        End Set
    End Property

    ''' <summary>選択欄で選ばれている場コード（0 は映さない）。</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedVenue As Integer
        Get
            Dim index = _venueBox.SelectedIndex
            ' An index of -1 or one beyond the code list reads as 0, meaning no venue.
            Return If(index < 0 OrElse index >= _venueCodes.Count, 0, _venueCodes(index))
        End Get
        Set(value As Integer)
            Dim index = _venueCodes.IndexOf(value)
            ' A code that is not in the list selects the first item, so unknown venues fall back
            ' to "not shown".
            _venueBox.SelectedIndex = If(index >= 0, index, 0)
        End Set
    End Property

    ''' <summary>手動の行で「映さない」が選ばれている（畳む）。</summary>
    Public ReadOnly Property IsCollapsed As Boolean
        Get
            ' Rows that are not manual never collapse, whatever the drop-down holds.
            Return _manualMode AndAlso SelectedVenue = 0
        End Get
    End Property

    ''' <summary>選択欄の中身と並びを揃える。選択中のコードは保つ。</summary>
    Public Sub SetVenues(venues As IReadOnlyList(Of KeyValuePair(Of Integer, String)))
        ' Prepends code 0 and its text so the lists line up with the drop-down; for example,
        ' venues (3,A),(5,B) give codes [0,3,5] and items [（映さない）,A,B].
        Dim venueCodes = {0}.Concat(venues.Select(Function(v) v.Key)).ToList
        Dim items = {NoVenueText}.Concat(venues.Select(Function(v) v.Value)).ToList
        ' 中身が変わったときだけ入れ直す（開いている最中は触らない）
        If Not venueCodes.SequenceEqual(_venueCodes) OrElse Not items.SequenceEqual(_venueBox.Items.Cast(Of String)) Then
            ' While the list is open the update is skipped; _venueCodes stays stale, so the next
            ' call with the same data tries again.
            If Not _venueBox.DroppedDown Then
                Dim selected = SelectedVenue
                _venueBox.BeginUpdate()
                _venueBox.Items.Clear()
                _venueBox.Items.AddRange(items.ToArray)
                _venueBox.EndUpdate()
                _venueCodes = venueCodes
                ' The selection is restored by code, not by index; for example, a selected 5
                ' against new codes [0,5,7] lands on index 1, and a code that vanished falls back
                ' to 0.
                SelectedVenue = selected
            End If
        End If
    End Sub

    ''' <summary>外部表示用にポップアウトされているか。</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Standalone As Boolean
        Get
            Return _standalone
        End Get
        Set(value As Boolean)
            _standalone = value
            UpdateButtons()
        End Set
    End Property

    ''' <summary>映像の高さ（ピクセル）。</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property VideoHeight As Integer
        Get
            Return _videoHeight
        End Get
        Set(value As Integer)
            ' Recalculates only on a real change, avoiding a needless height update.
            If _videoHeight <> value Then
                _videoHeight = value
                UpdateHeight()
            End If
        End Set
    End Property

    ''' <summary>買目欄の高さ（畳んでいるときは 0）。</summary>
    Public ReadOnly Property BetsHeight As Integer
        Get
            ' Reports 0 when folded, even though _betsPanel.Height still keeps its last computed
            ' value.
            If Not _hasBets Then Return 0
            Return _betsPanel.Height
        End Get
    End Property

    ''' <summary>
    ''' _Race is the backing field of the read-only Race property; the title combines the venue, the
    ''' race number and the deadline as hours and minutes.
    ''' </summary>
    Public Sub ShowRace(info As RaceInfo, broadcastCode As Integer)
        _Race = info.Key
        SetTitle(String.Format("{0} {1}R（{2:HH:mm} 締切）", info.Key.VenueName, info.Key.RaceNo, info.Deadline))
        ' Because Sync compares this with _shownUrl, calling again with the same date and
        ' broadcast code does not reload the page.
        _wantedUrl = KeirinUrls.StreamPage(info.Key.RaceDate, broadcastCode)
        _wantedVenue = info.Key.VenueName
        _wantedPlace = info.Key.PlaceCode
        UpdateButtons()
        Sync()
    End Sub

    Public Sub ShowVenue(raceDate As DateTime, placeCode As Integer, broadcastCode As Integer, title As String)
        _Race = Nothing
        SetTitle(title)
        ' With no race there are no bets, so the strip folds and the height shrinks.
        SetBets("", "", False, Nothing)
        _wantedUrl = KeirinUrls.StreamPage(raceDate, broadcastCode)
        _wantedVenue = VenueCatalog.VenueName(placeCode)
        _wantedPlace = placeCode
        UpdateButtons()
        Sync()
    End Sub

    Public Sub SetHeading(text As String)
        SetTitle(text)
    End Sub

    Private Sub UpdateButtons()
        Dim hasUrl = _wantedUrl <> ""
        ' Hidden in standalone and main rows; otherwise shown only while a page is wanted.
        _swapButton.Visible = If(_standalone OrElse _isMain, False, hasUrl)
    End Sub

    ''' <summary>
    ''' Clearing _wantedUrl makes Sync navigate to about:blank, hiding the video and showing the
    ''' placeholder instead.
    ''' </summary>
    Public Sub ShowWaiting(message As String, Optional heading As String = "")
        _Race = Nothing
        SetTitle(heading)
        ' Once the runtime is known to be missing, the installation notice is kept rather than
        ' overwritten by waiting messages.
        If _placeholder.Text <> message AndAlso Not _unavailable Then
            _placeholder.Text = message
        End If
        SetBets("", "", False, Nothing)
        _wantedUrl = ""
        _wantedPlace = 0
        UpdateButtons()
        Sync()
    End Sub

    ''' <summary>
    ''' fullText, when given, replaces betsText only in the tooltip, so a shortened label can still
    ''' offer the whole text on hover.
    ''' </summary>
    Public Sub SetBets(betsText As String, resultText As String, isHit As Boolean, Optional fullText As String = Nothing)
        Dim resultColor = If(isHit, Theme.AccentColor, Theme.DimColor)
        ' Nothing is done when text and colour are unchanged, so repeated refreshes do not raise
        ' BetsHeightChanged.
        If _betsLabel.Text <> betsText OrElse _resultLabel.Text <> resultText OrElse _resultLabel.ForeColor <> resultColor Then
            _tip.SetToolTip(_betsLabel, If(fullText, betsText))
            _tip.SetToolTip(_resultLabel, resultText)
            _betsLabel.Text = betsText
            _resultLabel.Text = resultText
            _resultLabel.ForeColor = resultColor
            ' A result with empty bets text still folds the strip, because visibility depends only
            ' on the bets text.
            _hasBets = betsText <> ""
            _betsPanel.Visible = _hasBets
            UpdateHeight()
            ' Raised after the height has been recomputed, so handlers read the new BetsHeight.
            RaiseEvent BetsHeightChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Private Sub SetTitle(text As String)
        If _title.Text <> text Then
            _title.Text = text
        End If
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        UpdateHeight()
    End Sub

    ''' <summary>
    ''' For example, with a video height of 270 and no bets the total is 8+30+270=308; with 40 px of
    ''' bets text and an 18 px result the strip is 40+(18+4)+12=74, giving 382.
    ''' </summary>
    Private Sub UpdateHeight()
        Dim innerWidth = ClientSize.Width - Padding.Horizontal
        Dim panelHeight = 0
        Dim total As Integer
        If _hasBets Then
            ' A 50 px floor keeps the measuring width positive before the panel has been laid out.
            Dim textWidth = Math.Max(innerWidth - _betsPanel.Padding.Horizontal, 50)
            _betsLabel.Height = Math.Min(TextHeight(_betsLabel, textWidth), MaxBetsTextHeight)
            ' The result line is capped at 40 px plus 4 of spacing, and takes no height when it is
            ' empty.
            _resultLabel.Height = If(_resultLabel.Text = "", 0, Math.Min(TextHeight(_resultLabel, textWidth), 40) + 4)
            panelHeight = _betsLabel.Height + _resultLabel.Height + _betsPanel.Padding.Vertical
            _betsPanel.Height = panelHeight
        End If
        total = Padding.Vertical + HeaderHeight + _videoHeight + panelHeight
        ' Setting Height raises OnResize, which runs this again; the second pass finds the same
        ' total and stops.
        If Height <> total Then
            Height = total
        End If
    End Sub

    Private Shared Function TextHeight(label As Label, maxWidth As Integer) As Integer
        ' Measures with word wrapping at the given width and no height limit; the caller applies
        ' the caps.
        Return TextRenderer.MeasureText(label.Text, label.Font, New Size(maxWidth, Integer.MaxValue), TextFormatFlags.WordBreak).Height
    End Function

    ''' <summary>メインに入っている場だけ音を出す。</summary>
    Private Sub ApplyMute()
        ' The exception is swallowed so that changing IsMain never fails because of the web view's
        ' state.
        Try
            If _web?.CoreWebView2 IsNot Nothing Then
                _web.CoreWebView2.IsMuted = Not _isMain
            End If
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>WebView2 の初期化環境を全枠で共有する（作れなかったときは作り直す）。</summary>
    Friend Shared Function GetEnvironmentAsync() As Task(Of CoreWebView2Environment)
        ' A new environment is created when none exists or the last attempt faulted;
        ' OnProcessFailed also clears it after a browser exit.
        If _environment Is Nothing OrElse _environment.IsFaulted Then
            ' Lets the video start without a click, which the playback polling depends on.
            Dim options As New CoreWebView2EnvironmentOptions("--autoplay-policy=no-user-gesture-required", Nothing, Nothing, False, Nothing)
            ' All panels share one user-data folder under the settings directory.
            _environment = CoreWebView2Environment.CreateAsync(Nothing, Path.Combine(AppPaths.SettingsDirectory, "WebView2"), options)
        End If
        Return _environment
    End Function

    ''' <summary>スクリプトの戻り値（JSON）から文字列を読む。</summary>
    Private Shared Function ReadString(json As String) As String
        Try
            ' ExecuteScriptAsync returns JSON, so a string result arrives quoted and is unquoted
            ' here; null or undefined results read as "", and a Nothing input throws
            ' JsonException, which also yields "".
            Using doc = JsonDocument.Parse(If(json, ""))
                Return If(doc.RootElement.ValueKind = JsonValueKind.String, doc.RootElement.GetString(), "")
            End Using
        Catch ex As JsonException
            Return ""
        End Try
    End Function

    Private Sub OnProcessFailed(kind As CoreWebView2ProcessFailedKind)
        If _web IsNot Nothing Then
            RaiseEvent LogMessage(Me, String.Format("[注意] ライブ映像の表示が止まったので開き直します（{0}）。", kind))
            ' Only after a browser-process exit are the control and the shared environment
            ' discarded; other failure kinds keep the control and just navigate again.
            If kind = CoreWebView2ProcessFailedKind.BrowserProcessExited Then
                _body.Controls.Remove(_web)
                _web.Dispose()
                _web = Nothing
                _environment = Nothing
            End If
            ' In VB, Nothing compares equal to "", so Sync reopens the page only when a URL is
            ' actually wanted.
            _shownUrl = Nothing
            Sync()
        End If
    End Sub

    Private Sub Web_ProcessFailed(s As Object, e As CoreWebView2ProcessFailedEventArgs)
        ' Defers the handling through the message queue, so the WebView2 is not disposed while it
        ' is still raising this event.
        BeginInvoke(New Action(Sub() OnProcessFailed(e.ProcessFailedKind)))
    End Sub

    ''' <summary>映したい配信ページを WebView2 で開く（必要なら WebView2 を作る）。</summary>
    Private Async Sub Sync()
        Try
            ' Nothing to do when the runtime is missing or the wanted page is already open.
            If _unavailable OrElse _wantedUrl = _shownUrl Then Return
            If _web Is Nothing Then
                ' Sync is an Async Sub and can be entered again during the await; this flag makes
                ' later calls return so that only one control is created.
                If _wantedUrl = "" OrElse _initializing Then Return
                _initializing = True
                Try
                    Await CreateWebAsync()
                Finally
                    _initializing = False
                End Try
                ' Still Nothing when the runtime was not found.
                If _web Is Nothing Then Return
            End If
            ' Checked again because _wantedUrl may have changed during creation; the latest value
            ' is the one opened.
            If _wantedUrl = _shownUrl Then Return
            _shownUrl = _wantedUrl
            ' An empty wanted URL loads about:blank, which stops the previous stream's video and
            ' sound.
            _web.CoreWebView2.Navigate(If(_wantedUrl = "", "about:blank", _wantedUrl))
            _web.Visible = _wantedUrl <> ""
            _placeholder.Visible = _wantedUrl = ""
        Catch ex As Exception
            RaiseEvent LogMessage(Me, String.Format("[注意] ライブ映像を表示できませんでした: {0}", ex.Message))
        End Try
    End Sub

    Private Async Function CreateWebAsync() As Task
        Dim web As New WebView2 With {.Dock = DockStyle.Fill, .DefaultBackgroundColor = Theme.PanelColor, .Visible = False}
        Try
            Dim environment = Await GetEnvironmentAsync()
            ' The control is added, hidden, before initialization; Sync makes it visible once it
            ' navigates to a real page.
            _body.Controls.Add(web)
            web.BringToFront()
            Await web.EnsureCoreWebView2Async(environment)
        Catch ex As WebView2RuntimeNotFoundException
            web.Dispose()
            _unavailable = True
            _placeholder.Text = "この PC には WebView2 ランタイム（Edge）がないため、ここにライブを映せません。公式サイトでご覧ください。"
            _placeholder.Visible = True
            RaiseEvent LogMessage(Me, "[注意] WebView2 ランタイムが見つからないため、ライブ映像を画面の中に映せません。")
            Return
        Catch
            ' The control already added to the body is thrown away before Sync reports the error.
            web.Dispose()
            Throw
        End Try
        ' ブラウザの導線（右クリック、開発者ツールなど）は止める
        Dim settings = web.CoreWebView2.Settings
        settings.AreDefaultContextMenusEnabled = False
        settings.AreDevToolsEnabled = False
        settings.IsStatusBarEnabled = False
        settings.IsZoomControlEnabled = False
        ' Only top-level document requests under the stream page base are intercepted, and each
        ' one gets a Referer header pointing at the top page.
        web.CoreWebView2.AddWebResourceRequestedFilter(KeirinUrls.StreamPageBase & "*", CoreWebView2WebResourceContext.Document)
        AddHandler web.CoreWebView2.WebResourceRequested,
            Sub(s, e) e.Request.Headers.SetHeader("Referer", KeirinUrls.TopPage)
        ' 新しい窓は既定のブラウザで開く
        AddHandler web.CoreWebView2.NewWindowRequested,
            Sub(s, e)
                ' Marking the request handled stops WebView2 from opening its own window; a
                ' failure from the shell is ignored.
                e.Handled = True
                Try
                    Process.Start(New ProcessStartInfo(e.Uri) With {.UseShellExecute = True})
                Catch ex As Win32Exception
                End Try
            End Sub
        AddHandler web.CoreWebView2.ProcessFailed, AddressOf Web_ProcessFailed
        AddHandler web.CoreWebView2.NavigationCompleted,
            Async Sub(s, e)
                ' Navigations that failed, and the about:blank load for an empty URL, start no
                ' playback polling.
                If Not e.IsSuccess OrElse _wantedUrl = "" Then Return
                Try
                    ' The script checks every 250 ms, up to about 40 times, for the video element
                    ' and pins it over the whole viewport; a failure here still leaves playback to
                    ' be attempted.
                    Await web.CoreWebView2.ExecuteScriptAsync(FocusVideoScript)
                Catch ex As Exception
                End Try
                Await EnsurePlayingAsync()
            End Sub
        ' Assigned only after setup, so Sync never navigates a half-configured control; ApplyMute
        ' then applies the current main state.
        _web = web
        ApplyMute()
    End Function

    ''' <summary>映像が再生されるまで 1 秒おきに再生を試み、結果をログに出す。</summary>
    Private Async Function EnsurePlayingAsync() As Task
        ' Bumping the counter makes any loop from an earlier navigation exit at its next check;
        ' the URL and venue are captured for this loop.
        _playGeneration += 1
        Dim generation = _playGeneration
        Dim url = _wantedUrl
        Dim venueName = _wantedVenue
        Dim state = ""
        ' At most 30 tries, one second apart, so roughly 30 seconds.
        For attempt = 1 To 30
            Try
                Await Task.Delay(1000)
                ' Stops when a newer loop has started, the wanted page has changed, or the web
                ' view is gone.
                If generation <> _playGeneration OrElse url <> _wantedUrl OrElse _web?.CoreWebView2 Is Nothing Then Return
                ' The script reports error:page for an error title, unavailable or waiting when no
                ' playable video exists, playing or muted when it is already running, and
                ' otherwise calls play, retrying muted after a NotAllowedError.
                state = ReadString(Await _web.CoreWebView2.ExecuteScriptAsync(StartVideoScript))
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is COMException
                Return
            End Try
            ' Only these four states end the loop; started, waiting and any other error text are
            ' retried on the next tick.
            Select Case state
                Case "playing"
                    Return
                Case "muted"
                    RaiseEvent LogMessage(Me, String.Format("[ライブ] {0}: 音ありで自動再生できなかったため、音なしで再生しています（映像の音量のボタンで音を出せます）。", venueName))
                    Return
                Case "unavailable"
                    RaiseEvent LogMessage(Me, String.Format("[ライブ] {0}: いまは映像が配信されていません。", venueName))
                    Return
                Case "error:page"
                    RaiseEvent LogMessage(Me, String.Format("[注意] [ライブ] {0}: 公式サイトの映像の画面を開けませんでした（公式サイトがエラーの画面を返しました）。", venueName))
                    Return
            End Select
        Next
        ' Reached only after all 30 tries; it reports the last state, or 応答なし when none was read.
        RaiseEvent LogMessage(Me, String.Format("[注意] [ライブ] {0}: 映像を自動で再生できませんでした（{1}）。映像の再生ボタンを押してみてください。", venueName, If(state = "", "応答なし", state)))
    End Function
End Class
