' Builds the bet-entry window for one race. The user picks a bet type and a method, then enters
' combinations as text or with car or bracket toggle buttons, and the window previews the expanded
' combinations with odds, popularity and payouts. Each input change runs Recalculate. It builds a
' BetSelection, expands and validates it, fills the preview, stores the orders in _orders and the
' problems in the problems label's Tag, and ends in UpdateGuardState, which asks
' PurchaseService.CheckBatch and enables or disables the buttons. Sets can be queued in a pending
' list; placing sends the pending sets followed by the current input. A one-second timer refreshes
' the deadline and re-runs the calculation when a new odds snapshot appears, and the _building
' flag stops change handlers from recalculating while controls are rebuilt in code.
Imports System.Text
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Purchase

''' <summary>車券購入ウィンドウ。</summary>
''' <remarks>
''' 遷移ガードは <see cref="PurchaseService.CheckBatch"/> に集約されている。ここはその上に
''' 「画面内で解決できていないエラー」による無効化と、入力補助（バリデーション）を重ねる。
''' </remarks>
Friend NotInheritable Class BuyTicketForm
    Inherits Form

    ''' <summary>
    ''' Purchase service that supplies the vote mode, the batch guard (CheckBatch) and the actual
    ''' placement (PrepareBatchAsync).
    ''' </summary>
    Private ReadOnly _purchase As PurchaseService
    Private ReadOnly _ledger As PurchaseLedger
    Private ReadOnly _history As OddsHistoryStore
    ''' <summary>
    ''' Invoked on every use instead of being cached, so the deadline, roster, absences and brackets
    ''' always reflect the latest race info; it may return Nothing, and every caller handles that.
    ''' </summary>
    Private ReadOnly _getRace As Func(Of RaceInfo)
    ''' <summary>
    ''' Optional; when Nothing, AddTestPlan decides which bracket bets are sold from the racer count
    ''' instead.
    ''' </summary>
    Private ReadOnly _getSold As Func(Of IReadOnlyList(Of BetType))
    Private ReadOnly _raceKey As RaceKey
    Private ReadOnly _clock As IClock

    Private ReadOnly _raceLabel As New Label()
    Private ReadOnly _betTypeChoice As New ChoiceButtons(Of BetType)()
    Private ReadOnly _methodChoice As New ChoiceButtons(Of BetMethod)()
    Private ReadOnly _unitCombo As New ComboBox()
    ''' <summary>
    ''' Whether the previous bet type used bracket numbers; BuildInputs compares it with the new
    ''' type so button selections are carried over only when the numbers mean the same kind of thing
    ''' (car numbers versus bracket numbers).
    ''' </summary>
    Private _lastWasBracket As Boolean

    Private ReadOnly _inputPanel As New TableLayoutPanel()
    Private ReadOnly _hint As New Label()
    Private ReadOnly _note As New Label()
    Private ReadOnly _textBox As New TextBox()
    Private ReadOnly _preview As New DataGridView()
    Private ReadOnly _summary As New Label()
    Private ReadOnly _payoutLine As New Label()
    Private ReadOnly _problems As New Label()
    Private ReadOnly _ledgerLine As New Label()
    Private ReadOnly _placeButton As New Button()
    Private ReadOnly _toolTip As New ToolTip()
    ''' <summary>
    ''' Ticks once a second; started in the Shown handler and disposed in the FormClosed handler.
    ''' </summary>
    Private ReadOnly _timer As New Timer() With {.Interval = 1000}

    ''' <summary>
    ''' Its items are Item(Of Integer()) whose Value lists the finishing positions given to axis
    ''' cars; with Multi checked the array is just 1..n and only its length matters.
    ''' </summary>
    Private ReadOnly _axisPattern As New ComboBox()
    Private ReadOnly _multi As New CheckBox()
    ''' <summary>
    ''' Current button rows in display order; each row's FlowLayoutPanel is reached through the
    ''' parent of its first button, which is how rows are removed and disposed.
    ''' </summary>
    Private ReadOnly _rows As New List(Of CarRow)()

    ''' <summary>
    ''' Re-entrancy guard. While it is True, change handlers skip Recalculate and method switching.
    ''' Helpers save and restore the previous value instead of resetting it to False, so a nested
    ''' call cannot end an outer rebuild early.
    ''' </summary>
    Private _building As Boolean
    ''' <summary>
    ''' The snapshot used by the last Recalculate; OnTick compares it by reference to notice that
    ''' newer odds have arrived.
    ''' </summary>
    Private _lastSnapshot As OddsSnapshot
    ''' <summary>
    ''' Orders built from the current input only; left empty when the unit amount is invalid, which
    ''' also disables adding and placing.
    ''' </summary>
    Private _orders As IReadOnlyList(Of BetOrder) = Array.Empty(Of BetOrder)()
    ''' <summary>
    ''' Replaced on each BuildSelection call and read right afterwards by Recalculate.
    ''' </summary>
    Private _inputProblems As New List(Of String)()
    ''' <summary>
    ''' True while PlaceAsync is awaiting the purchase service; it keeps both action buttons
    ''' disabled and makes AddCombinations refuse input.
    ''' </summary>
    Private _placing As Boolean

    ''' <summary>ウィンドウの元のタイトル</summary>
    Private _baseTitle As String = ""

    ''' <summary>
    ''' Sets moved out of the input with "add to list"; AllOrders puts them ahead of the current
    ''' input when placing.
    ''' </summary>
    Private ReadOnly _pendingOrders As New List(Of BetOrder)()
    Private ReadOnly _pendingList As New ListBox()
    Private ReadOnly _pendingLabel As New Label()
    Private ReadOnly _addToListButton As New Button()
    Private ReadOnly _clearListButton As New Button()

    ' ───── 車番ボタンのフォント ─────
    ' 各ボタンに専用の Font オブジェクトを持たせず、全ボタンで1つを共有する。
    Private Shared ReadOnly CarFont As New Font("Yu Gothic UI", 12.0F, FontStyle.Bold)

    Public ReadOnly Property TargetRace As RaceKey
        Get
            ' Identifies which race this window was opened for.
            Return _raceKey
        End Get
    End Property


    ''' <summary>
    ''' Order matters here. The layout is built first, then the bet types and unit amounts are
    ''' filled in under _building so that selecting them does not run OnBetTypeChanged early.
    ''' OnBetTypeChanged is then called once explicitly to build the method buttons and input rows.
    ''' </summary>
    Public Sub New(purchase As PurchaseService, ledger As PurchaseLedger,
                   history As OddsHistoryStore, clock As IClock,
                   raceKey As RaceKey, getRace As Func(Of RaceInfo),
                   initialBetType As BetType, Optional getSold As Func(Of IReadOnlyList(Of BetType)) = Nothing)
        _getSold = getSold
        _purchase = purchase
        _ledger = ledger
        _history = history
        _clock = clock
        _raceKey = raceKey
        _getRace = getRace

        Text = $"車券を買う - {raceKey.DisplayName}"
        _baseTitle = Text
        Theme.StyleForm(Me)
        Size = New Size(820, 900)
        MinimumSize = New Size(720, 760)
        StartPosition = FormStartPosition.CenterParent

        ' The row styles follow the order of the controls added below: six auto-size rows (banner
        ' through note), one 100% row so the preview grid takes the spare height, then six
        ' auto-size rows (pending list through buttons).
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 1, .Padding = New Padding(14, 10, 14, 10)}
        For i As Integer = 1 To 6
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        For i As Integer = 1 To 5
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next

        layout.Controls.Add(BuildBanner())
        layout.Controls.Add(BuildRaceLabel())
        layout.Controls.Add(BuildTopControls())
        layout.Controls.Add(BuildInputPanel())
        layout.Controls.Add(BuildHint())
        layout.Controls.Add(BuildNote())
        layout.Controls.Add(BuildPreview())
        layout.Controls.Add(BuildPendingList())
        layout.Controls.Add(BuildSummary())
        layout.Controls.Add(BuildPayoutLine())
        layout.Controls.Add(BuildProblems())
        layout.Controls.Add(BuildLedgerLine())
        layout.Controls.Add(BuildButtons())
        Controls.Add(layout)

        _building = True
        For Each bt In BetTypeInfo.AllBetTypes
            _betTypeChoice.Add(BetTypeInfo.DisplayName(bt), bt)
        Next
        Dim units = New Integer() {100, 200, 300, 500, 1000, 2000, 5000, 10000}
        For Each u In units
            _unitCombo.Items.Add(u.ToString())
        Next
        _unitCombo.SelectedIndex = 0
        ' IndexOf returns -1 when the requested type is not offered, and Math.Max turns that into
        ' the first bet type.
        _betTypeChoice.SelectIndex(Math.Max(0, _betTypeChoice.IndexOf(initialBetType)))
        ' Seeds the bracket/car flag with the starting type so the first BuildInputs sees no
        ' change of number kind.
        _lastWasBracket = BetTypeInfo.IsBracket(SelectedBetType)
        _building = False

        OnBetTypeChanged()

        AddHandler _timer.Tick, Sub(s, e) OnTick()
        ' The timer starts only once the window is shown, so ticks never run against a form that
        ' is not yet visible.
        AddHandler Shown, Sub(s, e)
                              Theme.UseDarkScrollbars(_preview)
                              _timer.Start()
                          End Sub
        ' Asks before closing while queued sets exist.
        AddHandler FormClosing, AddressOf ConfirmPendingListBeforeClose
        AddHandler FormClosed, Sub(s, e)
                                   _timer.Dispose()
                                   _toolTip.Dispose()
                               End Sub
        UpdateRaceLabel()
    End Sub

    ' ───── 動作モードの表示文言 ─────

    ''' <summary>動作モードに応じた案内文・ボタン文言に更新する。</summary>
    Private Sub UpdateModeTexts()
        Dim msg As String
        Dim button As String
        ' The banner and button text follow the service's current mode. The mode is read again on
        ' every guard update, so a change in settings shows up without reopening the window.
        Select Case _purchase.Mode
            Case VoteMode.Submit
                msg = "「投票する」を押すと、投票サイト（KEIRIN.JP）の画面を開いて、このレースの買い目リストに買い目を入れ、投票の確定（暗証番号・「投票」・確認の「OK」）まで自動で行います。実際に購入します。結果（成立・要確認・失敗）はメイン画面のログと「購入記録」に残り、ライブ映像の下で当たり外れを確かめられます。（暗証番号を保存していなければ、確認画面で止めます）"
                button = "投票する（実際に購入）"
            Case VoteMode.DryRun
                msg = "【動作確認モード】「投票する」を押すと、投票サイトの買い目リストに入れて、暗証番号を入れて「投票」まで押し、確認の金額を確かめてから「キャンセル」します。お金は使いません（設定の「投票サイトでの購入」で切り替えられます）。"
                button = "投票する（動作確認）"
            Case Else
                msg = "「投票サイトに入れる」を押すと、投票サイト（KEIRIN.JP）の画面を開いて、このレースの買い目リストに買い目を入れ、投票の確認画面まで進めます（暗証番号を保存していれば、欄にも入れます）。確認画面の「投票」と「OK」は、ご自身で押してください。"
                button = "投票サイトに入れる"
        End Select
        ' Assigns only on change because this runs on every timer tick, and reassigning an
        ' auto-size label's text causes a needless re-layout.
        If _banner.Text <> msg Then _banner.Text = msg
        If _placeButton.Text <> button Then _placeButton.Text = button
    End Sub

    ' ───── 上部ラベル類 ─────

    Private Function BuildBanner() As Control
        ' The maximum width lets the long mode explanation wrap instead of widening the window.
        With _banner
            .AutoSize = True
            .ForeColor = Theme.AmberColor
            .Font = Theme.UiFontBold
            .BackColor = Theme.RaisedColor
            .Padding = New Padding(10, 8, 10, 8)
            .Margin = New Padding(0, 0, 0, 8)
            .MaximumSize = New Size(780, 0)
        End With
        ' Fills the banner and place-button texts right away, before the first guard update.
        UpdateModeTexts()
        Return _banner
    End Function

    ''' <summary>
    ''' Declared after its first use in BuildBanner; field initialisers still run before the
    ''' constructor body, so the label already exists when the layout is built.
    ''' </summary>
    Private ReadOnly _banner As New Label()

    Private Function BuildRaceLabel() As Control
        _raceLabel.AutoSize = True
        _raceLabel.Font = Theme.HeadingFont
        _raceLabel.ForeColor = Theme.TextColor
        _raceLabel.Margin = New Padding(0, 0, 0, 6)
        Return _raceLabel
    End Function

    Private Function BuildTopControls() As Control
        Dim panel As New TableLayoutPanel() With {.AutoSize = True, .ColumnCount = 1, .Margin = New Padding(0, 0, 0, 6)}

        Dim typeLine As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0, 0, 0, 4)}
        typeLine.Controls.Add(RowLabel("券種", 34))
        ' The callback is ignored during rebuilds so that selecting a type in code does not
        ' trigger a second method rebuild.
        _betTypeChoice.Changed = Sub()
                                     If _building Then Return
                                     OnBetTypeChanged()
                                 End Sub
        typeLine.Controls.Add(_betTypeChoice.Panel)
        panel.Controls.Add(typeLine)

        Dim methodLine As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
        methodLine.Controls.Add(RowLabel("方式", 34))
        _methodChoice.Changed = Sub()
                                    If _building Then Return
                                    OnMethodChanged()
                                End Sub
        _methodChoice.Panel.MinimumSize = New Size(400, 0)
        methodLine.Controls.Add(_methodChoice.Panel)

        Dim unitLabel = FieldLabel("1点")
        unitLabel.Margin = New Padding(0, 9, 6, 0)
        methodLine.Controls.Add(unitLabel)
        StyleCombo(_unitCombo, 100)
        ' StyleCombo sets a drop-down list, which is switched back to an editable drop-down here
        ' so any amount can be typed; UnitYen parses whatever text is present.
        _unitCombo.DropDownStyle = ComboBoxStyle.DropDown
        _unitCombo.Margin = New Padding(0, 5, 6, 0)
        AddHandler _unitCombo.TextChanged, Sub() Recalculate()
        methodLine.Controls.Add(_unitCombo)
        methodLine.Controls.Add(New Label() With {
            .Text = "円", .AutoSize = True, .ForeColor = Theme.DimColor, .Margin = New Padding(0, 9, 0, 0)})
        panel.Controls.Add(methodLine)

        Return panel
    End Function

    ''' <summary>
    ''' Only prepares the shared controls. BuildInputs decides which of them to place into the panel
    ''' for the current method.
    ''' </summary>
    Private Function BuildInputPanel() As Control
        _inputPanel.AutoSize = True
        _inputPanel.ColumnCount = 1
        _inputPanel.Margin = New Padding(0, 2, 0, 2)

        Theme.StyleTextBox(_textBox)
        _textBox.Multiline = True
        _textBox.ScrollBars = ScrollBars.Vertical
        _textBox.Size = New Size(560, 90)
        _textBox.Font = Theme.MonoFont
        AddHandler _textBox.TextChanged, Sub() Recalculate()

        StyleCombo(_axisPattern, 150)
        ' Changing the axis pattern rebuilds only the wheel rows and carries the chosen cars over.
        AddHandler _axisPattern.SelectedIndexChanged, Sub()
                                                          If Not _building Then RebuildWheelRows()
                                                      End Sub

        _multi.Text = "マルチ（軸と相手の着順を問わない）"
        _multi.AutoSize = True
        _multi.ForeColor = Theme.TextColor
        _multi.Margin = New Padding(12, 6, 0, 0)
        ' Toggling Multi changes the meaning of the pattern list (finishing positions versus an
        ' axis count), so the list is refilled before the rows are rebuilt.
        AddHandler _multi.CheckedChanged, Sub()
                                              If _building Then Return
                                              FillAxisPatterns()
                                              RebuildWheelRows()
                                          End Sub

        Return _inputPanel
    End Function

    Private Function BuildHint() As Control
        _hint.AutoSize = True
        _hint.ForeColor = Theme.DimColor
        _hint.Font = Theme.SmallFont
        _hint.MaximumSize = New Size(780, 0)
        _hint.Margin = New Padding(0, 2, 0, 6)
        Return _hint
    End Function

    Private Function BuildNote() As Control
        _note.AutoSize = True
        _note.ForeColor = Theme.AmberColor
        _note.Font = Theme.SmallFont
        _note.MaximumSize = New Size(780, 0)
        _note.Margin = New Padding(0, 0, 0, 4)
        Return _note
    End Function

    Private Sub UpdateNote(notes As IReadOnlyList(Of String))
        ' Each note becomes a bullet line; an empty list clears the label.
        Dim text = String.Join(Environment.NewLine, notes.Select(Function(n) "・" & n))
        If _note.Text <> text Then _note.Text = text
    End Sub

    Private Function BuildPreview() As Control
        _preview.Dock = DockStyle.Fill
        Theme.StyleGrid(_preview)
        _preview.AllowUserToAddRows = False
        _preview.AllowUserToDeleteRows = False
        _preview.ReadOnly = True
        _preview.RowHeadersVisible = False
        _preview.SelectionMode = DataGridViewSelectionMode.FullRowSelect

        ' The column names are used by Recalculate to address cells. The first column holds the
        ' combination text, which Recalculate compares to decide whether rows must be rebuilt.
        _preview.Columns.Add(NewCol("combo", "買い目", 120))
        _preview.Columns.Add(NewCol("amount", "金額", 90, right:=True))
        _preview.Columns.Add(NewCol("odds", "オッズ", 100, right:=True))
        _preview.Columns.Add(NewCol("pop", "人気", 70, right:=True))
        Dim payout = NewCol("payout", "的中なら", 150, right:=True)
        payout.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        _preview.Columns.Add(payout)
        Return _preview
    End Function

    Private Function BuildPendingList() As Control
        Dim panel As New TableLayoutPanel() With {.AutoSize = True, .ColumnCount = 1, .Margin = New Padding(0, 4, 0, 0)}

        Dim topRow As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0, 0, 0, 2)}
        _pendingLabel.Text = "追加済みの買い目: なし"
        _pendingLabel.AutoSize = True
        _pendingLabel.ForeColor = Theme.DimColor
        _pendingLabel.Font = Theme.SmallFont
        _pendingLabel.Margin = New Padding(0, 7, 12, 0)
        topRow.Controls.Add(_pendingLabel)
        _addToListButton.Text = "この買い目をリストに追加"
        Theme.StyleButton(_addToListButton, Nothing)
        _addToListButton.AutoSize = True
        _addToListButton.MinimumSize = New Size(180, 30)
        AddHandler _addToListButton.Click, Sub() AddCurrentToPendingList()
        topRow.Controls.Add(_addToListButton)
        _clearListButton.Text = "リストを空にする"
        Theme.StyleButton(_clearListButton, Nothing)
        _clearListButton.AutoSize = True
        _clearListButton.MinimumSize = New Size(120, 30)
        _clearListButton.Margin = New Padding(8, 3, 0, 3)
        AddHandler _clearListButton.Click, Sub() ClearPendingList()
        _toolTip.SetToolTip(_clearListButton, "一覧に出ている買い目と、追加済みの買い目を、すべて消します（投票サイトの買い目リストは変わりません）。")
        topRow.Controls.Add(_clearListButton)
        panel.Controls.Add(topRow)

        _pendingList.Height = 80
        _pendingList.Width = 560
        _pendingList.BackColor = Theme.RaisedColor
        _pendingList.ForeColor = Theme.TextColor
        _pendingList.BorderStyle = BorderStyle.FixedSingle
        _pendingList.Font = Theme.SmallFont
        panel.Controls.Add(_pendingList)

        Return panel
    End Function

    Private Sub AddCurrentToPendingList()
        ' Nothing is queued when the current input produces no orders, for example on an empty
        ' form or an invalid unit.
        If _orders.Count = 0 Then Return
        _pendingOrders.AddRange(_orders)
        ' Clearing the input after queueing empties _orders through Recalculate, so the same set
        ' is not counted twice in AllOrders.
        ClearInputs()
        UpdatePendingListUi()
    End Sub

    Private Sub AddTestPlan()
        ' With no race info the racer list is empty, which makes PickCars fail and shows the
        ' explanation below.
        Dim race = _getRace.Invoke()
        Dim racers = If(race?.Racers, New List(Of RacerEntry)())
        ' The latest quinella snapshot is passed along with the racers to pick which cars the test
        ' bets use.
        Dim cars = TestBetPlan.PickCars(racers, _history.Latest(_raceKey, BetType.Quinella))
        If cars Is Nothing Then
            MessageBox.Show(Me, "出走表がまだ読めていないため、テスト用の買い目を作れません（欠車でない車が4車以上要ります）。少し待ってから押してください。",
                            "テスト用の買い目", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Without a supplier, bracket bet types count as sold only with eight or more racers,
        ' matching the eight-car threshold that RaceProblems applies to bracket bets.
        Dim sold = If(_getSold?.Invoke(),
            If(racers.Count >= 8, BetTypeInfo.AllBetTypes, BetTypeInfo.CarBetTypes))
        Dim orders = TestBetPlan.Build(_raceKey, cars, TestBetPlan.BracketsOf(racers, sold), 100)
        ' Each line shows the order's source without its test prefix, its combinations and its
        ' point count, for the confirmation dialog.
        Dim detail = orders.Select(Function(o) $"・{o.Source.Replace("テスト: ", "")}  {String.Join(" ", o.Combinations)}  {o.Combinations.Count}点").ToList()
        Dim total = orders.Sum(Function(o) o.TotalYenLong)
        If MessageBox.Show(Me,
                $"{_raceKey.DisplayName} で、全券種・全方式を1回ずつ、各100円で入れます（使う車: {String.Join("・", cars)}）。{Environment.NewLine}{Environment.NewLine}" &
                String.Join(Environment.NewLine, detail) & $"{Environment.NewLine}{Environment.NewLine}" &
                $"合計 {orders.Sum(Function(o) o.Combinations.Count)}点  {total:#,0}円{Environment.NewLine}" &
                If(_pendingOrders.Count > 0, $"（リストにすでにある買い目は、消してから入れます）{Environment.NewLine}", "") &
                "リストに入れますか？（このあと下のボタンを押すと、設定に応じて投票まで・確認画面まで・動作確認のどれかを行います）",
                "テスト用の買い目", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> DialogResult.OK Then Return
        ' After confirmation the test plan replaces any queued sets rather than adding to them, as
        ' the dialog warns.
        _pendingOrders.Clear()
        _pendingOrders.AddRange(orders)
        ClearInputs()
        UpdatePendingListUi()
    End Sub

    ''' <summary>
    ''' Used from outside to push combinations into this window. It returns a message for the caller
    ''' to show and never throws on unreadable input. The bet type and the text method are switched
    ''' as needed, and combinations already present in the text box or in queued sets of the same
    ''' type are skipped.
    ''' </summary>
    Public Function AddCombinations(bt As BetType, combos As IReadOnlyList(Of String)) As String
        Dim name = BetTypeInfo.DisplayName(bt)
        If _placing Then Return $"{name} の買い目は入れませんでした（投票サイトに入れている途中です）。"
        'オッズ表から渡された組番を入力欄に足す。券種・方式が違えば切り替え、
        '入力中の買い目は追加済みの買い目リストへ移す。
        Dim selected = BetSelection.ParseText(bt, String.Join(" ", combos)).Combinations
        ' The combinations are parsed with the target bet type before anything is changed, so
        ' unreadable input leaves the window untouched.
        If selected.Count = 0 Then Return $"{name} の買い目を読めませんでした: {String.Join(" ", combos)}"
        Dim moved = ""
        If SelectedBetType <> bt OrElse SelectedMethod <> BetMethod.Normal Then
            ' Current input is moved to the queue only when the add button is enabled, meaning it
            ' has orders and no problems; otherwise the input is discarded by the clear below.
            If _orders.Count > 0 AndAlso _addToListButton.Enabled Then
                moved = $"（入力中だった{BetTypeInfo.DisplayName(SelectedBetType)}の買い目は「追加済みの買い目」に移しました）"
                AddCurrentToPendingList()
            End If
            ' The text box is cleared and the type selected under the guard so no intermediate
            ' recalculation runs. OnBetTypeChanged then rebuilds the method buttons, and selecting
            ' Normal afterwards fires the method change normally.
            _building = True
            _textBox.Clear()
            _betTypeChoice.SelectIndex(_betTypeChoice.IndexOf(bt))
            _building = False
            OnBetTypeChanged()
            _methodChoice.SelectIndex(_methodChoice.IndexOf(BetMethod.Normal))
        End If
        'すでにある買い目（入力欄と追加済み両方）はまた入れない
        Dim existing = BetSelection.ParseText(bt, _textBox.Text).Combinations.ToHashSet()
        For Each o In _pendingOrders.Where(Function(x) x.BetType = bt)
            existing.UnionWith(o.Combinations)
        Next
        Dim added = selected.Where(Function(c) Not existing.Contains(c)).ToList()
        Dim skipped = selected.Count - added.Count
        If added.Count > 0 Then
            Dim cur = _textBox.Text.TrimEnd()
            ' New combinations go on their own line so existing per-line yen amounts stay attached
            ' to their own lines.
            _textBox.Text = (If(cur = "", "", cur & Environment.NewLine)) & String.Join(" ", added)
            _textBox.SelectionStart = _textBox.TextLength
            _textBox.ScrollToCaret()
            '一覧の最後の買い目が見える位置までスクロールする
            Try
                ' By this point the text change has already run Recalculate, so the grid contains
                ' the new rows. Scrolling can raise InvalidOperationException when the grid cannot
                ' scroll yet, and that case is ignored.
                If _preview.RowCount > 0 Then _preview.FirstDisplayedScrollingRowIndex = _preview.RowCount - 1
            Catch ex As InvalidOperationException
            End Try
        End If
        If added.Count = 0 Then Return $"{name} {String.Join(" ", selected)} は、すでに車券の画面に入っています。"
        Return $"{name} {String.Join(" ", added)} を車券の画面に入れました（{added.Count}点）。" &
               $"{If(skipped > 0, $"すでに入っていた{skipped}点は足していません。", "")}{moved}"
    End Function

    Private Sub ClearPendingList()
        ' Only this window's queue is emptied; whatever was already entered on the voting site
        ' stays as it is.
        _pendingOrders.Clear()
        UpdatePendingListUi()
        ClearInputs()
    End Sub

    Private Sub UpdatePendingListUi()
        _pendingList.Items.Clear()
        For Each o In _pendingOrders
            ' The list is rebuilt completely from the queue each time, so it always mirrors
            ' _pendingOrders.
            _pendingList.Items.Add(o.Describe())
        Next
        If _pendingOrders.Count = 0 Then
            _pendingLabel.Text = "追加済みの買い目: なし"
        Else
            Dim total = _pendingOrders.Sum(Function(o) o.TotalYenLong)
            _pendingLabel.Text = $"追加済みの買い目: {_pendingOrders.Count}セット  合計 {total:#,0}円"
        End If
        ' The queue is part of AllOrders, so the guard and the button states must be re-evaluated.
        UpdateGuardState()
    End Sub

    Private Function BuildSummary() As Control
        _summary.AutoSize = True
        _summary.Font = Theme.HeadingFont
        _summary.ForeColor = Theme.AccentColor
        _summary.Margin = New Padding(0, 8, 0, 2)
        Return _summary
    End Function

    Private Function BuildPayoutLine() As Control
        _payoutLine.AutoSize = True
        _payoutLine.ForeColor = Theme.DimColor
        _payoutLine.MaximumSize = New Size(780, 0)
        _payoutLine.Margin = New Padding(0, 0, 0, 2)
        Return _payoutLine
    End Function

    Private Function BuildProblems() As Control
        _problems.AutoSize = True
        _problems.ForeColor = Theme.RedColor
        _problems.MaximumSize = New Size(780, 0)
        _problems.Margin = New Padding(0, 2, 0, 2)
        Return _problems
    End Function

    Private Function BuildLedgerLine() As Control
        _ledgerLine.AutoSize = True
        _ledgerLine.ForeColor = Theme.FaintColor
        _ledgerLine.Font = Theme.SmallFont
        _ledgerLine.MaximumSize = New Size(780, 0)
        _ledgerLine.Margin = New Padding(0, 2, 0, 4)
        Return _ledgerLine
    End Function

    ' ───── 選択状態の取得 ─────

    Private ReadOnly Property SelectedBetType As BetType
        Get
            ' Returns the enum default when nothing is selected; Recalculate checks HasSelection
            ' before relying on it.
            Return _betTypeChoice.SelectedValue
        End Get
    End Property

    Private ReadOnly Property SelectedMethod As BetMethod
        Get
            ' Falls back to Normal while the method buttons are being cleared and rebuilt.
            Return If(_methodChoice.HasSelection, _methodChoice.SelectedValue, BetMethod.Normal)
        End Get
    End Property

    ''' <summary>入力中の選択肢が枠番ボタン（フォーメーション／ボックス）か。</summary>
    Private ReadOnly Property IsBracketButtons As Boolean
        Get
            ' For bracket types, formation and box are not handed to BetSelection's own expansion.
            ' BracketCombinationsFromButtons turns the buttons into explicit combinations entered
            ' as the Normal method.
            Return BetTypeInfo.IsBracket(SelectedBetType) AndAlso SelectedMethod <> BetMethod.Normal
        End Get
    End Property

    ''' <summary>券種クリック：対応する方式に切り替える。</summary>
    Private Sub OnBetTypeChanged()
        Dim bt = SelectedBetType
        ' -1 is a sentinel that matches no method, used when nothing was selected yet.
        Dim prev = If(_methodChoice.HasSelection, SelectedMethod, CType(-1, BetMethod))
        ' The method buttons are rebuilt under the guard so the SelectIndex below does not fire
        ' OnMethodChanged; it is called once explicitly at the end.
        _building = True
        _methodChoice.Clear()
        If BetTypeInfo.IsBracket(bt) Then
            _methodChoice.Add("フォーメーション", BetMethod.Formation)
            _methodChoice.Add("ボックス", BetMethod.Box)
            _methodChoice.Add("組番を入力", BetMethod.Normal)
        Else
            _methodChoice.Add("フォーメーション", BetMethod.Formation)
            _methodChoice.Add("ながし", BetMethod.Wheel)
            _methodChoice.Add("ボックス", BetMethod.Box)
            _methodChoice.Add("組番を入力", BetMethod.Normal)
        End If
        ' The previous method is kept when the new type offers it. Going from Wheel to a bracket
        ' type, which has no Wheel, falls back to the first button, Formation.
        Dim i = _methodChoice.IndexOf(prev)
        If i < 0 Then i = 0
        _methodChoice.SelectIndex(i)
        _building = False
        OnMethodChanged()
    End Sub

    Private Sub OnMethodChanged()
        BuildInputs()
        Recalculate()
    End Sub

    ' ───── 入力欄構築 ─────

    Private Sub BuildInputs()
        ' Both the guard and the suspended layout are held for the whole rebuild and released at
        ' the end; the recalculation is left to the caller, OnMethodChanged.
        _building = True
        _inputPanel.SuspendLayout()

        Dim bt = SelectedBetType
        ' Switching between car and bracket numbering drops all kept selections, because button 3
        ' would mean car 3 before and bracket 3 after.
        Dim numberKindChanged = _lastWasBracket <> BetTypeInfo.IsBracket(bt)
        _lastWasBracket = BetTypeInfo.IsBracket(bt)
        ' Kept selections are matched to the new rows by role, index and position, so for example
        ' a formation's second group survives a switch from exacta to trifecta.
        Dim kept = If(numberKindChanged,
            New List(Of KeptRow)(),
            _rows.Select(Function(r) New KeptRow With {
                .Role = r.Role, .Index = r.Index, .Position = r.Position,
                .Cars = r.Selected()}).ToList())

        ' Each row's line panel is disposed with its buttons. The axis pattern line is not a
        ' row, and its list and Multi box are used again.
        For Each row In _rows
            row.Buttons(0).Parent.Dispose()
        Next
        ' The text box and the wheel axis line are removed here but not disposed, since they are
        ' reused.
        _inputPanel.Controls.Clear()
        _rows.Clear()
        ' The number of cars in one combination (for example 3 for trifecta), which sets how many
        ' formation groups and how many axes are possible.
        Dim count = BetTypeInfo.CarCount(bt)
        Dim label = BetTypeInfo.DisplayName(bt)

        Select Case SelectedMethod
            Case BetMethod.Normal
                If BetTypeInfo.IsBracket(bt) Then
                    _hint.Text = $"枠番（1〜6）の組番を空白・改行で区切って入力します（例：{ExampleCombos(bt)}）。" &
                        "同じ枠どうし（4-4 など）は、その枠に2車いるレースだけ買えます。9車立ての枠は 1・2・3・4-5・6-7・8-9 です。" &
                        "行の中に「500円」と書くと、その行の買い目だけ1点500円になります。" &
                        "メイン画面のオッズ表で行を右クリックしても入れられます。" &
                        "枠番をボタンで選ぶときは「フォーメーション」などを使います。"
                Else
                    _hint.Text = $"組番を空白・改行で区切って入力します（例：{ExampleCombos(bt)}）。" &
                        $"{If(BetTypeInfo.IsOrdered(bt), "着順どおりに「-」で区切るか「123」と続けて書きます。", "着順なしなので順番は問いません（「1=2=3」「1-2-3」「123」）。")}" &
                        "行の中に「500円」と書くと、その行の買い目だけ1点500円になります。" &
                        "メイン画面のオッズ表で行を右クリックしても入れられます（Ctrl・Shift で何行でも選べます）。" &
                        "車をボタンで選ぶときは「フォーメーション」などを使います。"
                End If
                _inputPanel.Controls.Add(_textBox)

            Case BetMethod.Box
                If BetTypeInfo.IsBracket(bt) Then
                    _hint.Text = $"押した枠の全ての{If(BetTypeInfo.IsOrdered(bt), "並び", "組み合わせ")}を買います（2枠以上）。「全」でこのレースの枠をすべて選びます。" &
                        "同じ枠どうし（4-4 など）は入りません。買うときは「フォーメーション」で、同じ枠を両方の着（組）で押します。"
                    ' Bracket rows get bracket-number buttons taken from the race's bracket map
                    ' instead of car numbers.
                    AddRow(RowRole.Box, 0, 0, "ボックス（枠）", radio:=False, bracket:=True)
                Else
                    _hint.Text = $"押した車の全ての{If(BetTypeInfo.IsOrdered(bt), "並び", "組み合わせ")}を買います（{count}車以上）。「全」でこのレースに出る車（欠車を除く）をすべて選びます。"
                    AddRow(RowRole.Box, 0, 0, "ボックス", radio:=False)
                End If

            Case BetMethod.Formation
                Dim names = BetSelection.FormationLabels(bt)
                If BetTypeInfo.IsBracket(bt) Then
                    _hint.Text =
                        $"{If(BetTypeInfo.IsOrdered(bt), "着ごとに枠を押します（何枠でも）。「全」でその着のこのレースの枠をすべて選びます（もう一度押すと外します）。",
                                  "組ごとに枠を押し、各組から1枠ずつ取った組み合わせを買います（着順なし。同じ組み合わせは1点にまとめます）。「全」でその組のこのレースの枠をすべて選びます（もう一度押すと外します）。")}" &
                        "同じ枠を両方に押すと、同じ枠どうし（4-4 など）も買います（その枠に2車いるときだけ）。" &
                        $"例：{BracketFormationExample(bt)}"
                    ' One group row per position in the combination; its Index is what
                    ' BuildSelection and the bracket code use to tell first, second and third
                    ' apart.
                    For i = 0 To count - 1
                        AddRow(RowRole.Group, i, 0, names(i) & "の枠", radio:=False, bracket:=True)
                    Next
                Else
                    _hint.Text =
                        $"{If(BetTypeInfo.IsOrdered(bt), "着ごとに車を押します（何車でも）。「全」でその着のこのレースに出る車（欠車を除く）をすべて選びます（もう一度押すと外します）。同じ車が2つの着に入る並びは自動で除きます。1点だけ買うときは、着ごとに1車ずつ押します。",
                                  "組ごとに車を押し、各組から1車ずつ取った組み合わせを買います（着順なし。同じ組み合わせは1点にまとめます）。「全」でその組のこのレースに出る車（欠車を除く）をすべて選びます（もう一度押すと外します）。")}" &
                        $"例：{FormationExample(bt)}"
                    For i = 0 To count - 1
                        AddRow(RowRole.Group, i, 0, names(i), radio:=False)
                    Next
                End If

            Case BetMethod.Wheel
                If BetTypeInfo.IsOrdered(bt) Then
                    _hint.Text = $"軸の着を選び、その着に置く車と相手を押します。「全」で軸以外の車（欠車を除く）をすべて相手にします" &
                        $"（例：1着 軸① 相手「全」→ {If(count = 3, "1-全-全", "1-全")}）。マルチにすると軸と相手の着順を問いません。"
                    ' The ordered wheel puts the axis pattern and the Multi box on their own line
                    ' above the radio rows for the axes.
                    Dim axisLine As New FlowLayoutPanel() With {
                        .AutoSize = True, .WrapContents = False, .Margin = New Padding(0, 0, 0, 2)}
                    axisLine.Controls.Add(RowLabel("軸の着", 30))
                    axisLine.Controls.Add(_axisPattern)
                    axisLine.Controls.Add(_multi)
                    _inputPanel.Controls.Add(axisLine)
                    ' Runs while the guard is still held, so setting the pattern index does not
                    ' trigger RebuildWheelRows.
                    FillAxisPatterns()
                    AddWheelRows()
                Else
                    ' An unordered wheel takes up to count - 1 axis cars with check boxes, and its
                    ' axis row gets no "全" button.
                    _hint.Text = $"軸（{count - 1}車まで）と相手を押します。軸を必ず含む組み合わせを買います。「全」で軸以外の車（欠車を除く）をすべて相手にします。"
                    AddRow(RowRole.Axis, 0, 0, $"軸（{count - 1}車まで）", radio:=False)
                    AddRow(RowRole.Opponents, 0, 0, "相手", radio:=False)
                End If
        End Select

        ' Radio-button rows can hold only one car, so a kept multi-car selection contributes just
        ' its first car there.
        For Each row In _rows
            Dim src = kept.FirstOrDefault(Function(k) k.Role = row.Role AndAlso
                                                      k.Index = row.Index AndAlso k.Position = row.Position)
            If Not src Is Nothing AndAlso src.Cars.Count > 0 Then
                SetSelected(row, If(TypeOf row.Buttons(0) Is RadioButton,
                    src.Cars.Take(1).ToList(), src.Cars))
            End If
        Next
        ' Repaints the "全" buttons, which the restored selections may now fill completely.
        UpdateAllButtons()

        _inputPanel.ResumeLayout()
        _building = False
    End Sub

    ''' <summary>
    ''' Hint text only. The point counts shown are fixed examples for a nine-car race and are not
    ''' computed.
    ''' </summary>
    Private Shared Function FormationExample(bt As BetType) As String
        Select Case bt
            Case BetType.Trifecta : Return "1着①・2着「全」・3着「全」→ 1-全-全（9車立てで56点）"
            Case BetType.Trio : Return "1組目①・2組目「全」・3組目「全」→ 1=全=全（9車立てで28点）"
            Case BetType.Exacta : Return "1着①・2着「全」→ 1-全（9車立てで8点）"
            Case Else : Return "1組目①・2組目「全」→ 1=全（9車立てで8点）"
        End Select
    End Function

    Private Shared Function BracketFormationExample(bt As BetType) As String
        If BetTypeInfo.IsOrdered(bt) Then _
            Return "1着の枠①・2着の枠「全」→ 1-全（9車立てで5点。①は1車だけの枠なので 1-1 は入りません）"
        Return "1組目の枠④・2組目の枠④⑤ → 4=4・4=5（4枠に2車いるとき）"
    End Function

    Private Sub FillAxisPatterns()
        Dim count = BetTypeInfo.CarCount(SelectedBetType)
        ' Remembers how many axes the current pattern has (default 1), so toggling Multi keeps the
        ' same number of axis rows.
        Dim keep = If(_axisPattern.SelectedItem IsNot Nothing,
            CType(_axisPattern.SelectedItem, Item(Of Integer())).Value.Length, 1)
        Dim was = _building
        _building = True
        _axisPattern.Items.Clear()
        ' With Multi only the axis count matters, so the items are "軸1車" up to one less than the
        ' combination size.
        If _multi.Checked Then
            For len = 1 To count - 1
                _axisPattern.Items.Add(New Item(Of Integer())($"軸{len}車", Enumerable.Range(1, len).ToArray()))
            Next
        ElseIf count = 3 Then
            For Each pattern In {New Integer() {1}, New Integer() {2}, New Integer() {3},
                                 New Integer() {1, 2}, New Integer() {1, 3}, New Integer() {2, 3}}
                _axisPattern.Items.Add(New Item(Of Integer())($"{String.Join("・", pattern)}着", pattern))
            Next
        Else
            ' Two-car ordered types allow only one axis, in first or in second place.
            For Each pattern In {New Integer() {1}, New Integer() {2}}
                _axisPattern.Items.Add(New Item(Of Integer())($"{pattern(0)}着", pattern))
            Next
        End If
        Dim idx = -1
        For i = 0 To _axisPattern.Items.Count - 1
            If CType(_axisPattern.Items(i), Item(Of Integer())).Value.Length = keep Then
                idx = i
                Exit For
            End If
        Next
        ' Picks the first item with the remembered axis count, or the first item. For example,
        ' Multi turned on while "1・3着" was selected chooses "軸2車".
        _axisPattern.SelectedIndex = If(idx >= 0, idx, 0)
        _building = was
    End Sub

    Private ReadOnly Property AxisPositions As Integer()
        Get
            ' Defaults to a single first-place axis while the list has no selection.
            Return If(_axisPattern.SelectedItem Is Nothing,
                New Integer() {1}, CType(_axisPattern.SelectedItem, Item(Of Integer())).Value)
        End Get
    End Property

    Private Sub AddWheelRows()
        For Each position In AxisPositions
            ' All axis rows share index 0 and are told apart by Position. They use radio buttons,
            ' so each axis holds exactly one car.
            AddRow(RowRole.Axis, 0, position, If(_multi.Checked, $"軸{position}", $"軸（{position}着）"), radio:=True)
        Next
        AddRow(RowRole.Opponents, 0, 0, "相手", radio:=False)
    End Sub

    ''' <summary>
    ''' Replaces only the wheel rows and leaves the axis line in place. The previous axis choices
    ''' are restored in row order and the opponents as a whole, then the calculation is redone.
    ''' </summary>
    Private Sub RebuildWheelRows()
        Dim was = _building
        _building = True
        _inputPanel.SuspendLayout()

        ' Axis selections are captured in row order. Going from "1着" with car 3 to "1・2着" puts car
        ' 3 in the new first row and leaves the second row empty.
        Dim axisCars = _rows.Where(Function(r) r.Role = RowRole.Axis).
            Select(Function(r) r.Selected()).ToList()
        Dim opponentCars = Selected(RowRole.Opponents)

        For Each row In _rows.ToList()
            _inputPanel.Controls.Remove(row.Buttons(0).Parent)
            row.Buttons(0).Parent.Dispose()
            _rows.Remove(row)
        Next
        AddWheelRows()

        Dim axisRows = _rows.Where(Function(r) r.Role = RowRole.Axis).ToList()
        For i = 0 To Math.Min(axisRows.Count, axisCars.Count) - 1
            SetSelected(axisRows(i), axisCars(i))
        Next
        Dim opponents = _rows.FirstOrDefault(Function(r) r.Role = RowRole.Opponents)
        If Not opponents Is Nothing Then SetSelected(opponents, opponentCars)

        _inputPanel.ResumeLayout()
        ' The outer guard value is restored first, so when called during another rebuild the
        ' Recalculate below returns without doing anything.
        _building = was
        Recalculate()
    End Sub

    ''' <summary>
    ''' Buttons are matched through their Tag, which holds the car or bracket number. Setting
    ''' Checked fires the button's change handler, so whether it recalculates depends on the caller
    ''' holding the guard.
    ''' </summary>
    Private Shared Sub SetSelected(row As CarRow, cars As List(Of Integer))
        For Each btn In row.Buttons
            Dim isOn = cars.Contains(CInt(btn.Tag))
            Dim check = TryCast(btn, CheckBox)
            If Not check Is Nothing Then
                check.Checked = isOn
            Else
                ' Radio buttons in the same row share one panel, so checking one unchecks the
                ' others and a radio row ends up with at most one selection.
                DirectCast(btn, RadioButton).Checked = isOn
            End If
        Next
    End Sub

    Private Function CarsInRace() As Integer
        Dim race = _getRace.Invoke()
        ' Without a roster the buttons cover the full nine cars.
        If race Is Nothing OrElse race.Racers.Count = 0 Then Return 9
        ' Uses the highest car number clamped to 2 through 9; cars numbered 1 to 7 give seven
        ' buttons.
        Return Math.Max(2, Math.Min(9, race.Racers.Max(Function(r) r.Car)))
    End Function

    Private Function AbsentCars() As HashSet(Of Integer)
        Dim race = _getRace.Invoke()
        If race Is Nothing Then Return New HashSet(Of Integer)()
        ' Cars flagged as absent; these buttons are disabled and left out of "全".
        Return race.Racers.Where(Function(r) r.Absent).Select(Function(r) r.Car).ToHashSet()
    End Function

    Private Function RunningCars() As List(Of Integer)
        Dim absent = AbsentCars()
        ' Cars numbered from 1 up to the car count, minus the absent ones.
        Return Enumerable.Range(1, CarsInRace()).Where(Function(c) Not absent.Contains(c)).ToList()
    End Function

    ''' <summary>枠番ごとの車番（出走表がなければ 1〜6 枠を空で返す）。</summary>
    Private Function BracketsInRace() As SortedDictionary(Of Integer, List(Of Integer))
        Dim map As New SortedDictionary(Of Integer, List(Of Integer))()
        Dim race = _getRace.Invoke()
        If Not race Is Nothing Then
            ' Only brackets 1 through 6 are mapped, each with its cars sorted by number.
            For Each g In race.Racers.Where(Function(r) r.Bracket >= 1 AndAlso r.Bracket <= 6).
                    GroupBy(Function(r) r.Bracket)
                map(g.Key) = g.Select(Function(r) r.Car).OrderBy(Function(c) c).ToList()
            Next
        End If
        ' With no roster, six empty brackets still give bracket buttons;
        ' BracketCombinationsFromButtons then allows same-bracket pairs because it cannot check
        ' them.
        If map.Count = 0 Then
            For b = 1 To 6
                map(b) = New List(Of Integer)()
            Next
        End If
        Return map
    End Function

    ''' <param name="bracket">True の行は枠番のボタンにする。</param>
    Private Sub AddRow(role As RowRole, index As Integer, position As Integer,
                       title As String, radio As Boolean, Optional bracket As Boolean = False)
        Dim row As New CarRow With {.Role = role, .Index = index, .Position = position, .IsBracket = bracket}

        Dim line As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0, 1, 0, 3)}
        line.Controls.Add(RowLabel(title))
        ' Absences are not applied to bracket buttons, since a bracket stays buyable as long as it
        ' exists in the race.
        Dim absent = If(bracket, New HashSet(Of Integer)(), AbsentCars())
        Dim brackets = If(bracket, BracketsInRace(), Nothing)
        Dim carList = If(bracket,
            New List(Of Integer)(brackets.Keys),
            Enumerable.Range(1, CarsInRace()).ToList())
        For Each car In carList
            Dim button As ButtonBase
            If radio Then
                button = New RadioButton() With {.Appearance = Appearance.Button}
            Else
                button = New CheckBox() With {.Appearance = Appearance.Button}
            End If
            button.Text = car.ToString()
            button.Tag = car
            button.Size = New Size(44, 36)
            button.Margin = New Padding(0, 0, 6, 0)
            button.TextAlign = ContentAlignment.MiddleCenter
            button.Font = CarFont
            button.FlatStyle = FlatStyle.Flat
            button.Cursor = Cursors.Hand
            If absent.Contains(car) Then
                button.Enabled = False
                _toolTip.SetToolTip(button, $"{car}番は欠車です")
            ElseIf bracket AndAlso brackets(car).Count > 0 Then
                _toolTip.SetToolTip(button, $"{car}枠（{String.Join("・", brackets(car))}番）")
            End If
            PaintCarButton(button, False)
            ' The handler repaints the button, refreshes every "全" button (an opponents row's
            ' candidates depend on the axes) and recalculates unless a rebuild is in progress.
            Dim onChanged As EventHandler = Sub(s, e)
                                                PaintCarButton(DirectCast(s, ButtonBase), IsChecked(s))
                                                UpdateAllButtons()
                                                If Not _building Then Recalculate()
                                            End Sub
            If radio Then
                AddHandler DirectCast(button, RadioButton).CheckedChanged, onChanged
            Else
                AddHandler DirectCast(button, CheckBox).CheckedChanged, onChanged
            End If
            row.Buttons.Add(button)
            line.Controls.Add(button)
        Next

        ' Radio rows and the unordered axis row get no "全" button; row.AllButton stays Nothing for
        ' them, which UpdateAllButtons skips.
        If Not radio AndAlso role <> RowRole.Axis Then
            Dim allButton As New Button() With {
                .Text = "全", .Size = New Size(52, 36),
                .Margin = New Padding(6, 0, 0, 0), .Font = CarFont,
                .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand, .UseVisualStyleBackColor = False}
            AddHandler allButton.Click, Sub(s, e) ToggleAll(row)
            _toolTip.SetToolTip(allButton, If(bracket, "このレースの枠をすべて選びます（もう一度押すと外します）",
                If(role = RowRole.Opponents, "軸以外の車（欠車を除く）をすべて相手にします（もう一度押すと外します）",
                "このレースに出る車（欠車を除く）をすべて選びます（もう一度押すと外します）")))
            PaintAllButton(allButton, False)
            row.AllButton = allButton
            line.Controls.Add(allButton)
        End If

        _rows.Add(row)
        _inputPanel.Controls.Add(line)
    End Sub

    ''' <summary>「全」を押したときに選ぶ対象の車。</summary>
    Private Function AllCandidates(row As CarRow) As List(Of Integer)
        ' Bracket rows take every bracket button.
        If row.IsBracket Then Return row.Buttons.Select(Function(b) CInt(b.Tag)).ToList()
        Dim running = RunningCars()
        ' Car rows take only running cars whose buttons are enabled. Opponents also leave out
        ' every car chosen as an axis: in a seven-car race with car 4 absent and axis 1, this
        ' gives 2, 3, 5, 6 and 7.
        Dim candidates = running.Where(Function(c) row.Buttons.Any(Function(b) CInt(b.Tag) = c AndAlso b.Enabled)).ToList()
        If row.Role = RowRole.Opponents Then
            Dim axisCars = _rows.Where(Function(r) r.Role = RowRole.Axis).
                SelectMany(Function(r) r.Selected()).ToHashSet()
            candidates = candidates.Where(Function(c) Not axisCars.Contains(c)).ToList()
        End If
        Return candidates
    End Function

    Private Function IsAllSelected(row As CarRow) As Boolean
        Dim selected = row.Selected()
        Dim candidates = AllCandidates(row)
        ' A row with no candidates never counts as fully selected, so its "全" button stays unlit.
        Return candidates.Count > 0 AndAlso candidates.All(Function(c) selected.Contains(c))
    End Function

    Private Sub ToggleAll(row As CarRow)
        Dim was = _building
        _building = True
        ' A full row is cleared and anything else is replaced by exactly the candidates. Cars
        ' outside the candidates, such as an axis car picked as an opponent, are dropped too.
        SetSelected(row, If(IsAllSelected(row), New List(Of Integer)(), AllCandidates(row)))
        _building = was
        ' The guard suppressed the per-button recalculation, so one refresh and one calculation
        ' run here at the end.
        UpdateAllButtons()
        Recalculate()
    End Sub

    Private Sub UpdateAllButtons()
        For Each row In _rows
            If row.AllButton Is Nothing Then Continue For
            PaintAllButton(row.AllButton, IsAllSelected(row))
        Next
    End Sub

    ''' <summary>
    ''' A lit "全" button uses the accent fill and a thicker border, matching the style of the choice
    ''' buttons.
    ''' </summary>
    Private Shared Sub PaintAllButton(btn As Button, isOn As Boolean)
        If isOn Then
            btn.BackColor = Theme.AccentColor
            btn.ForeColor = Theme.BgColor
            btn.FlatAppearance.BorderColor = Theme.AccentColor
            btn.FlatAppearance.MouseOverBackColor = Theme.AccentColor
        Else
            btn.BackColor = Theme.PanelColor
            btn.ForeColor = Theme.DimColor
            btn.FlatAppearance.BorderColor = Theme.BorderColor
            btn.FlatAppearance.MouseOverBackColor = Theme.RaisedColor
        End If
        btn.FlatAppearance.BorderSize = If(isOn, 2, 1)
    End Sub

    Private Shared Sub PaintCarButton(btn As ButtonBase, isOn As Boolean)
        Dim c = CInt(btn.Tag)
        If isOn Then
            ' A selected car button takes that car's own colours from the theme.
            btn.BackColor = Theme.CarBack(c)
            btn.ForeColor = Theme.CarFore(c)
            btn.FlatAppearance.BorderColor = Theme.AccentColor
            btn.FlatAppearance.BorderSize = 2
        Else
            btn.BackColor = Theme.PanelColor
            btn.ForeColor = Theme.FaintColor
            btn.FlatAppearance.BorderColor = Theme.BorderColor
            btn.FlatAppearance.BorderSize = 1
        End If
        ' Flat checked buttons otherwise use their own checked background, so it is set to the
        ' colour just chosen.
        btn.FlatAppearance.CheckedBackColor = btn.BackColor
    End Sub

    Private Shared Function IsChecked(sender As Object) As Boolean
        Dim check = TryCast(sender, CheckBox)
        If Not check Is Nothing Then Return check.Checked
        Return DirectCast(sender, RadioButton).Checked
    End Function

    Private Sub ClearInputs()
        ' Everything is cleared under the guard, then a single calculation empties _orders and the
        ' preview.
        Dim was = _building
        _building = True
        _textBox.Clear()
        For Each row In _rows
            SetSelected(row, New List(Of Integer)())
        Next
        _building = was
        Recalculate()
    End Sub

    ' ───── 入力の解釈と計算 ─────

    Private Function BuildSelection() As BetSelection
        Dim selection As New BetSelection With {.BetType = SelectedBetType, .Method = SelectedMethod}
        ' Reset on every call, so problems from earlier input do not linger.
        _inputProblems = New List(Of String)()
        If IsBracketButtons Then
            ' Bracket combinations from the buttons are entered as explicit combinations with the
            ' Normal method.
            selection.Method = BetMethod.Normal
            selection.Combinations.AddRange(BracketCombinationsFromButtons(_inputProblems))
        Else
            Select Case selection.Method
                Case BetMethod.Normal
                    Dim parsed = BetSelection.ParseText(selection.BetType, _textBox.Text)
                    selection.Combinations.AddRange(parsed.Combinations)
                    ' Per-line yen amounts from the text override the unit amount for those
                    ' combinations.
                    For Each kv In parsed.Amounts
                        selection.Amounts(kv.Key) = kv.Value
                    Next
                    _inputProblems.AddRange(parsed.Errors)
                Case BetMethod.Box
                    selection.BoxCars.AddRange(Selected(RowRole.Box))
                Case BetMethod.Formation
                    selection.First.AddRange(Selected(RowRole.Group, 0))
                    selection.Second.AddRange(Selected(RowRole.Group, 1))
                    ' The third group is empty for two-car types, since Selected returns an empty
                    ' list when no such row exists.
                    selection.Third.AddRange(Selected(RowRole.Group, 2))
                Case BetMethod.Wheel
                    If BetTypeInfo.IsOrdered(selection.BetType) Then
                        selection.Multi = _multi.Checked
                        Dim axisRows = _rows.Where(Function(x) x.Role = RowRole.Axis).
                            OrderBy(Function(x) x.Position).ToList()
                        ' The axes are used only when every axis row has its car. Without Multi,
                        ' each car is paired with its finishing position in the same order.
                        If axisRows.All(Function(r) r.Selected().Count = 1) Then
                            For Each row In axisRows
                                selection.AxisCars.Add(row.Selected()(0))
                                If Not selection.Multi Then selection.AxisPositions.Add(row.Position)
                            Next
                        Else
                            '一部の軸だけ選んだときは、残りの軸も選ぶよう促す
                            If axisRows.Any(Function(r) r.Selected().Count = 1) Then _
                                _inputProblems.Add($"軸は{axisRows.Count}車とも選んでください（{String.Join("・", axisRows.Select(Function(r) If(_multi.Checked, $"軸{r.Position}", $"{r.Position}着")))}）")
                        End If
                    Else
                        selection.AxisCars.AddRange(Selected(RowRole.Axis))
                    End If
                    selection.Opponents.AddRange(Selected(RowRole.Opponents))
            End Select
        End If
        Return selection
    End Function

    ''' <summary>
    ''' Uses the first row with the given role and index; a missing row gives an empty list.
    ''' </summary>
    Private Function Selected(role As RowRole, Optional index As Integer = 0) As List(Of Integer)
        Dim row = _rows.FirstOrDefault(Function(x) x.Role = role AndAlso x.Index = index)
        Return If(row Is Nothing, New List(Of Integer)(), row.Selected())
    End Function

    Private Function BracketCombinationsFromButtons(problems As List(Of String)) As List(Of String)
        Dim bt = SelectedBetType
        Dim brackets = BracketsInRace()
        ' Whether the race roster is known at all; without it, same-bracket pairs cannot be
        ' checked and are allowed.
        Dim hasRosters = brackets.Values.Any(Function(cars) cars.Count > 0)
        ' A same-bracket pair such as 4-4 is buyable only when that bracket holds two or more
        ' cars.
        Dim doubleBracket = Function(b As Integer) Not hasRosters OrElse (brackets.ContainsKey(b) AndAlso brackets(b).Count >= 2)
        Dim pairs As New List(Of Integer())()
        If SelectedMethod = BetMethod.Box Then
            Dim box = Selected(RowRole.Box).Distinct().OrderBy(Function(c) c).ToList()
            ' A box needs at least two brackets; with fewer the method returns no combinations and
            ' only this message.
            If box.Count < 2 Then
                problems.Add("ボックスは2枠以上選んでください")
                Return New List(Of String)()
            End If
            For Each left As Integer In box
                For Each right As Integer In box
                    ' Same-bracket pairs are never produced by a box. Ordered types keep both
                    ' orders, unordered ones only left < right: brackets {1,3,5} give 6 pairs for
                    ' an exacta and 3 for a quinella.
                    If left <> right AndAlso (BetTypeInfo.IsOrdered(bt) OrElse left <= right) Then _
                        pairs.Add({left, right})
                Next
            Next
        Else
            Dim names = BetSelection.FormationLabels(bt)
            Dim firsts = Selected(RowRole.Group, 0)
            Dim seconds = Selected(RowRole.Group, 1)
            If firsts.Count = 0 Then problems.Add($"{names(0)}の枠を選んでください")
            If seconds.Count = 0 Then problems.Add($"{names(1)}の枠を選んでください")
            If firsts.Count = 0 OrElse seconds.Count = 0 Then Return New List(Of String)()
            For Each left As Integer In firsts
                For Each right As Integer In seconds
                    ' In a formation, picking 4 as first and 4 and 5 as second gives 4-4 and 4-5
                    ' when bracket 4 holds two cars, and only 4-5 otherwise.
                    If left <> right OrElse doubleBracket(left) Then pairs.Add({left, right})
                Next
            Next
            If pairs.Count = 0 Then problems.Add("組み合わせができません（1車しかいない枠どうしは買えません）")
        End If
        Dim seen As New HashSet(Of String)()
        Dim combos As New List(Of String)()
        For Each pair In pairs
            ' Normalize may return Nothing, and those pairs are dropped. The seen set merges
            ' duplicates such as 4=5 and 5=4 for unordered types.
            Dim normalized = BetSelection.Normalize(bt, pair)
            If normalized IsNot Nothing AndAlso seen.Add(normalized) Then combos.Add(normalized)
        Next
        ' The result is sorted by the shared combination order, so the preview rows come out in a
        ' stable order.
        Return combos.OrderBy(Function(c) BetTypeInfo.CombinationOrder(c)).ToList()
    End Function

    ''' <summary>1点の金額（円）。読めなければ 0。</summary>
    Private Function UnitYen() As Integer
        Dim text As String
        Try
            ' NFKC turns full-width digits and commas into ASCII, so text such as "１，０００円" becomes
            ' 1000 once commas and the yen sign are removed.
            text = _unitCombo.Text.Normalize(NormalizationForm.FormKC)
        Catch ex As ArgumentException
            text = _unitCombo.Text
        End Try
        text = text.Replace(",", "").Replace("円", "").Trim()
        Dim amount As Integer
        ' Text that cannot be read gives 0, which IsValidUnit rejects.
        Return If(Integer.TryParse(text, amount), amount, 0)
    End Function

    Private Function RaceProblems(bt As BetType, combos As IReadOnlyList(Of String)) As List(Of String)
        Dim problems As New List(Of String)()
        Dim race = _getRace.Invoke()
        ' Without race info or combinations there is nothing to check against, so no problems are
        ' reported.
        If race Is Nothing OrElse race.Racers.Count = 0 OrElse combos.Count = 0 Then Return problems
        Dim count = race.Racers.Count

        If Not BetTypeInfo.IsBracket(bt) Then
            Dim maxCar = race.Racers.Max(Function(r) r.Car)
            ' For car bets, any number above the highest car number is flagged.
            Dim over = combos.Where(Function(c) BetTypeInfo.ParseCombination(c).Any(Function(n) n > maxCar)).ToList()
            If over.Count > 0 Then _
                problems.Add($"このレースは{count}車立てです。出走しない車番が入っています: {String.Join(" ", over)}")
            Return problems
        End If
        ' Racers.Count includes absent entries. Under eight racers bracket bets are not sold at
        ' all, so per-combination checks are skipped.
        If count < 8 Then
            problems.Add($"このレースは{count}車立てなので、枠番の車券（{BetTypeInfo.DisplayName(bt)}）を発売していません")
            Return problems
        End If
        Dim carsPerBracket = race.Racers.GroupBy(Function(r) r.Bracket).ToDictionary(Function(g) g.Key, Function(g) g.Count())
        Dim absentBrackets As New List(Of String)()
        Dim singles As New List(Of String)()
        For Each combo In combos
            Dim nums = BetTypeInfo.ParseCombination(combo)
            ' A combination naming a bracket with no racers is listed separately from a
            ' same-bracket pair whose bracket holds fewer than two cars.
            If nums.Any(Function(n) Not carsPerBracket.ContainsKey(n)) Then
                absentBrackets.Add(combo)
            ElseIf nums.Length = 2 AndAlso nums(0) = nums(1) AndAlso carsPerBracket(nums(0)) < 2 Then
                singles.Add(combo)
            End If
        Next
        If absentBrackets.Count > 0 Then _
            problems.Add($"このレースにない枠が入っています: {String.Join(" ", absentBrackets)}")
        If singles.Count > 0 Then _
            problems.Add($"1車しかいない枠どうしの組番は買えません: {String.Join(" ", singles)}")
        Return problems
    End Function

    ''' <summary>
    ''' The main calculation after every input change. It builds the selection, expands it, merges
    ''' input, validation, race and unit problems without duplicates, builds the orders, fills the
    ''' preview from the latest odds snapshot, and writes the summary and payout lines before
    ''' updating the guard.
    ''' </summary>
    Private Sub Recalculate()
        If _building OrElse Not _betTypeChoice.HasSelection Then Return
        Dim bt = SelectedBetType
        Dim selection = BuildSelection()
        Dim unit = UnitYen()

        Dim combos = selection.Expand()
        Dim problems = New List(Of String)(_inputProblems)
        ' When the bracket buttons have already reported a problem, those messages stand alone and
        ' Validate is not consulted.
        If Not IsBracketButtons OrElse _inputProblems.Count <= 0 Then
            For Each problem In selection.Validate()
                If Not problems.Contains(problem) Then problems.Add(problem)
            Next
        End If
        For Each problem In RaceProblems(bt, combos)
            If Not problems.Contains(problem) Then problems.Add(problem)
        Next
        If Not BetSelection.IsValidUnit(unit) Then problems.Add("1点の金額は100円単位で入れてください")

        UpdateNote(selection.Notes())
        ' Orders are built only for a valid unit, and they are labelled as manual entry.
        _orders = If(BetSelection.IsValidUnit(unit), selection.ToOrders(_raceKey, unit, "手動"),
                     Array.Empty(Of BetOrder)())
        Dim snapshot = _history.Latest(_raceKey, bt)
        _lastSnapshot = snapshot
        ' Only positive popularity ranks are shown; other combinations display "-".
        Dim popular As Dictionary(Of String, Integer) =
            If(snapshot Is Nothing, New Dictionary(Of String, Integer)(),
               snapshot.Ranked().Where(Function(r) r.Popularity > 0).
                   ToDictionary(Function(r) r.Combination, Function(r) r.Popularity))

        ' Sums each combination's own amount, so lines with a yen override count at their own
        ' price.
        Dim totalAmount = combos.Sum(Function(c) selection.AmountOf(c, unit))
        Dim lows As New List(Of Double)()
        Dim highs As New List(Of Double)()
        Dim underCount = 0
        ' The rows are rebuilt only when the list of combinations changes. Otherwise the cells are
        ' updated in place, which keeps the scroll position and selection across timer refreshes.
        Dim sameShape = _preview.Rows.Count = combos.Count
        If sameShape Then
            For i = 0 To combos.Count - 1
                If CStr(_preview.Rows(i).Cells(0).Value) <> combos(i) Then
                    sameShape = False
                    Exit For
                End If
            Next
        End If
        If Not sameShape Then
            _preview.Rows.Clear()
            For Each combo In combos
                _preview.Rows.Add(combo, "", "", "", "")
            Next
        End If
        _preview.SuspendLayout()
        For i = 0 To combos.Count - 1
            Dim combo = combos(i)
            Dim payAmount = selection.AmountOf(combo, unit)
            Dim oddsText = "-"
            Dim popText = "-"
            Dim payText = "-"
            Dim rowColor = _preview.DefaultCellStyle.ForeColor
            Dim value As OddsValue = Nothing
            ' Only available odds fill a row. A combination without odds keeps "-" and is left out
            ' of the payout range.
            If Not snapshot Is Nothing AndAlso snapshot.Values.TryGetValue(combo, value) AndAlso value.IsAvailable Then
                oddsText = value.ToString()
                Dim lowYield = Payout(value.Low, payAmount)
                Dim highYield = Payout(value.High, payAmount)
                payText = If(value.IsRange, $"{lowYield:#,0}〜{highYield:#,0}円", $"{lowYield:#,0}円")
                lows.Add(lowYield)
                highs.Add(highYield)
                ' A row turns amber when even its lowest payout is below the total stake. With 600
                ' yen staked, odds of 4.5 on a 100-yen point pay 450, so that row is amber and
                ' counted.
                If lowYield < totalAmount Then
                    underCount += 1
                    rowColor = Theme.AmberColor
                End If
                Dim rank As Integer
                If popular.TryGetValue(combo, rank) Then popText = $"{rank}番"
            End If
            With _preview.Rows(i)
                .Cells("amount").Value = $"{payAmount:#,0}円"
                .Cells("odds").Value = oddsText
                .Cells("pop").Value = popText
                .Cells("payout").Value = payText
                .Cells("payout").Style.ForeColor = rowColor
            End With
        Next
        _preview.ResumeLayout()

        ' The breakdown form is used when there are several orders or the single order's unit
        ' differs from the chosen unit, both caused by per-line amounts; otherwise it shows the
        ' simple points × unit = total form.
        If _orders.Count > 1 OrElse (_orders.Count = 1 AndAlso _orders(0).UnitYen <> unit) Then
            _summary.Text = $"{BetTypeInfo.DisplayName(bt)}  {combos.Count}点  " &
                            $"合計 {totalAmount:#,0}円（{String.Join("、", _orders.Select(Function(o) $"{o.UnitYen:#,0}円×{o.Combinations.Count}点"))}）"
        Else
            _summary.Text = $"{BetTypeInfo.DisplayName(bt)}  {combos.Count}点 × {unit:#,0}円 = {totalAmount:#,0}円"
        End If
        If combos.Count = 0 Then
            _payoutLine.Text = ""
        ElseIf snapshot Is Nothing Then
            _payoutLine.Text = "この券種のオッズはまだ取得していません（オッズ表でこの券種を表示すると取得します）。"
            _payoutLine.ForeColor = Theme.DimColor
        Else
            Dim state = If(snapshot.State = OddsPageState.Final, "確定オッズ",
                           $"{snapshot.FetchedAt:HH:mm:ss} 取得のオッズ")
            Dim text = $"的中時の払戻（{state}）: "
            If lows.Count = 0 Then
                text &= "オッズなし"
            ElseIf lows.Min() = highs.Max() Then
                text &= $"{lows.Min():#,0}円  /  合計 {totalAmount:#,0}円"
            Else
                text &= $"{lows.Min():#,0}〜{highs.Max():#,0}円  /  合計 {totalAmount:#,0}円"
            End If
            If lows.Count < combos.Count Then text &= $"  ※ {combos.Count - lows.Count}点はオッズなし"
            If underCount > 0 Then
                text &= $"  ※ {underCount}点は当たっても合計額を下回ります（トリガミ）"
                _payoutLine.ForeColor = Theme.AmberColor
            Else
                _payoutLine.ForeColor = Theme.DimColor
            End If
            _payoutLine.Text = text
        End If

        ' The merged problems are kept on the label's Tag so UpdateGuardState, also run from the
        ' timer and queue changes, can reuse them without recalculating.
        _problems.Tag = problems
        UpdateGuardState()
    End Sub

    ''' <summary>投票で入れる、「リストに追加」した買い目＋いま入力中の買い目。</summary>
    Private Function AllOrders() As IReadOnlyList(Of BetOrder)
        ' Returns _orders itself when nothing is queued; otherwise a new list with the queued sets
        ' first.
        If _pendingOrders.Count = 0 Then Return _orders
        Dim all As New List(Of BetOrder)(_pendingOrders)
        all.AddRange(_orders)
        Return all
    End Function

    Private Sub UpdateGuardState()
        Dim problems = If(TryCast(_problems.Tag, List(Of String)), New List(Of String)())
        ' Problems are hidden while nothing is entered, so an empty form shows no errors. The
        ' input itself counts, since an invalid unit or unreadable text leaves no orders.
        Dim entered = _rows.Any(Function(r) r.Selected().Count > 0) OrElse
                      (SelectedMethod = BetMethod.Normal AndAlso _textBox.Text.Trim() <> "")
        Dim shown = If(entered, problems, New List(Of String)())
        Dim guardProblems = New List(Of String)(shown)
        Dim allOrders = Me.AllOrders()
        ' The purchase guard runs only when the current input shows no problems. With nothing
        ' entered, an empty input still lets queued sets be checked on their own.
        If shown.Count = 0 AndAlso allOrders.Count > 0 Then
            Dim guard = _purchase.CheckBatch(allOrders, _getRace.Invoke(), Nothing)
            For Each reason In guard.Reasons
                If Not guardProblems.Contains(reason) Then guardProblems.Add(reason)
            Next
        End If
        Dim problemsText = String.Join(Environment.NewLine, guardProblems.Select(Function(r) "・" & r))
        If _problems.Text <> problemsText Then _problems.Text = problemsText

        UpdateModeTexts()
        ' Placing needs no shown or guard problems and at least one order, queued or current.
        _placeButton.Enabled = Not _placing AndAlso guardProblems.Count = 0 AndAlso allOrders.Count > 0
        ' Adding to the list checks the unfiltered problems of the current input only; the
        ' purchase guard does not apply here.
        _addToListButton.Enabled = Not _placing AndAlso _orders.Count > 0 AndAlso problems.Count = 0

        ' Entries for this race from the ledger of its race date that may have been voted or were
        ' prepared.
        Dim entries = _ledger.Entries(_raceKey.RaceDate).
            Where(Function(e) e.Race = _raceKey.ToString() AndAlso
                               (e.MayBeVoted OrElse e.Status = LedgerStatus.Prepared)).ToList()
        Dim lineText As String
        If entries.Count = 0 Then
            lineText = $"このレースで投票サイトに入れた買い目: まだありません"
        Else
            lineText = $"このレースで投票サイトに入れた買い目: {entries.Count}件  " &
                       $"計 {entries.Sum(Function(e) e.TotalYen):#,0}円（" &
                       String.Join("、", entries.Select(Function(e) $"{BetTypeInfo.DisplayName(e.BetType)} {e.Combinations.Count}点×{e.UnitYen:#,0}円・{PurchaseService.StatusName(e.Status)}")) & "）"
        End If
        lineText &= $"   記録先: {_ledger.FilePath(_raceKey.RaceDate)}"
        If _ledgerLine.Text <> lineText Then _ledgerLine.Text = lineText
    End Sub

    Private Sub UpdateRaceLabel()
        Dim race = _getRace.Invoke()
        Dim label As String
        If race Is Nothing Then
            label = $"{_raceKey.DisplayName}  （レース情報がありません）"
            _raceLabel.ForeColor = Theme.DimColor
        Else
            ' The deadline is compared with the injected clock rather than the system time.
            Dim remaining = race.Deadline - _clock.Now
            label = $"{_raceKey.DisplayName}  締切 {race.Deadline:HH:mm}  {Theme.FormatRemaining(remaining)}"
            ' The special colour appears only in the last five minutes (300 seconds) before the
            ' deadline, and not once it has passed.
            _raceLabel.ForeColor = If(
                remaining > TimeSpan.Zero AndAlso remaining.TotalSeconds <= 300,
                Theme.RemainingColor(remaining), Theme.TextColor)
        End If
        If _raceLabel.Text <> label Then _raceLabel.Text = label
    End Sub

    Private Sub OnTick()
        Try
            UpdateRaceLabel()
            ' The odds are compared by object reference, so any new snapshot object for the
            ' selected type triggers a full recalculation. Otherwise only the guard and ledger
            ' line are refreshed, since the time-based checks can change.
            If _betTypeChoice.HasSelection AndAlso
               Not ReferenceEquals(_history.Latest(_raceKey, SelectedBetType), _lastSnapshot) Then
                Recalculate()
            Else
                UpdateGuardState()
            End If
        Catch ex As Exception
            _timer.Stop()
            _placeButton.Enabled = False
            _problems.Text = $"・内部エラーのため、この画面の自動更新を止めました: {ex.Message}"
        End Try
    End Sub

    Private Sub ConfirmPendingListBeforeClose(sender As Object, e As FormClosingEventArgs)
        ' Only queued sets trigger the question; unqueued input in the text box or buttons is
        ' discarded silently.
        If _pendingOrders.Count = 0 Then Return
        If MessageBox.Show(Me,
            $"リストに追加した買い目（{_pendingOrders.Count}セット）を、まだ投票サイトに入れていません。閉じるとリストは消えます。閉じてよいですか？",
            "車券を買う", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then _
            e.Cancel = True
    End Sub

    ''' <summary>
    ''' Sends the queued sets followed by the current input. In Submit mode the user must confirm
    ''' first, and the dialog's default button is Cancel.
    ''' </summary>
    Private Async Function PlaceAsync() As Task
        Dim orders = AllOrders()
        If orders.Count = 0 Then Return
        ' The dialog title depends on whether the mode only prepares the voting-site entry or also
        ' votes.
        Dim actionName = If(_purchase.Mode = VoteMode.PrepareOnly, "投票サイトに入れる", "投票サイトで投票")

        If _purchase.Mode = VoteMode.Submit Then
            ' Only the Submit mode asks for confirmation. The list is cut at 20 lines, and Cancel
            ' is the default button so Enter does not buy.
            Dim total = orders.Sum(Function(o) o.Combinations.Count)
            Dim amount = orders.Sum(Function(o) o.TotalYenLong)
            If MessageBox.Show(Me,
                $"{_raceKey.DisplayName} で、次の買い目を投票サイトで投票します（実際に購入します）。{Environment.NewLine}{Environment.NewLine}" &
                String.Join(Environment.NewLine, orders.Take(20).Select(Function(o) "・" & o.Describe())) &
                If(orders.Count > 20, $"{Environment.NewLine}…ほか{orders.Count - 20}件", "") & $"{Environment.NewLine}{Environment.NewLine}" &
                $"合計 {total}点  {amount:#,0}円{Environment.NewLine}{Environment.NewLine}投票してよいですか？",
                actionName, MessageBoxButtons.OKCancel, MessageBoxIcon.Question,
                MessageBoxDefaultButton.Button2) <> DialogResult.OK Then Return
        End If

        ' Set before the await so the place and add buttons stay disabled and AddCombinations
        ' refuses input until the Finally block resets it.
        _placing = True
        _placeButton.Enabled = False

        Try
            '結果（記録）は戻り値で届く。
            Dim entries = Await _purchase.PrepareBatchAsync(orders, _getRace.Invoke(), Threading.CancellationToken.None, Nothing)
            ' The window may have been closed while the service was working, so nothing more is
            ' shown in that case.
            If IsDisposed Then Return
            If entries.Count = 0 Then
                ' No entries were created; the guard is run again to explain why.
                Dim guard = _purchase.CheckBatch(orders, _getRace.Invoke(), Nothing)
                MessageBox.Show(Me, "入れませんでした。" & Environment.NewLine & String.Join(Environment.NewLine, guard.Reasons),
                                actionName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' The message is chosen from the first entry's status only.
            Dim entry = entries(0)
            Select Case entry.Status
                Case LedgerStatus.Failed
                    MessageBox.Show(Me, $"{_raceKey.DisplayName}" & Environment.NewLine &
                                    $"投票サイトで買えませんでした（投票はしていません）。{Environment.NewLine}{entry.Message}",
                                    actionName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ' The result is uncertain, so the queue and the input are cleared to avoid sending
                ' the same bets again.
                Case LedgerStatus.Unknown
                    _pendingOrders.Clear()
                    UpdatePendingListUi()
                    ClearInputs()
                    MessageBox.Show(Me, $"{_raceKey.DisplayName}" & Environment.NewLine &
                                    $"投票の成立を確かめられませんでした。買えているかもしれません。{Environment.NewLine}" &
                                    $"投票サイトの照会で確かめてください（同じ買い目は、もう一度は買いません）。{Environment.NewLine}{Environment.NewLine}{entry.Message}",
                                    actionName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' In dry-run mode the queue and input are kept so the same set can be sent again.
                Case LedgerStatus.DryRun
                    MessageBox.Show(Me, $"{_raceKey.DisplayName}" & Environment.NewLine & entry.Message,
                                    actionName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case Else
                    ' Confirmed / Prepared
                    _pendingOrders.Clear()
                    UpdatePendingListUi()
                    Close()
            End Select
        Finally
            _placing = False
            ' After a successful Close the form is disposed, so the guard update is skipped.
            If Not IsDisposed Then UpdateGuardState()
        End Try
    End Function

    Private Function BuildButtons() As Control
        ' The flow runs right to left, so the place button added first sits at the right edge and
        ' the later buttons line up to its left.
        Dim panel As New FlowLayoutPanel() With {.AutoSize = True, .FlowDirection = FlowDirection.RightToLeft, .Dock = DockStyle.Top}

        UpdateModeTexts()
        Theme.StyleButton(_placeButton, Theme.AccentColor)
        _placeButton.AutoSize = True
        _placeButton.MinimumSize = New Size(210, 36)
        ' Event handlers cannot return a Task, so an Async Sub awaits PlaceAsync.
        AddHandler _placeButton.Click, Async Sub(s, e) Await PlaceAsync()
        panel.Controls.Add(_placeButton)

        Dim clearButton As New Button() With {
            .Text = "選択をクリア", .AutoSize = True, .MinimumSize = New Size(120, 36), .Margin = New Padding(8, 0, 0, 0)}
        Theme.StyleButton(clearButton, Nothing)
        AddHandler clearButton.Click, Sub(s, e) ClearInputs()
        panel.Controls.Add(clearButton)

        Dim testButton As New Button() With {
            .Text = "テスト用の買い目", .AutoSize = True, .MinimumSize = New Size(140, 36), .Margin = New Padding(8, 0, 0, 0)}
        Theme.StyleButton(testButton, Nothing)
        AddHandler testButton.Click, Sub(s, e) AddTestPlan()
        panel.Controls.Add(testButton)

        Dim closeButton As New Button() With {
            .Text = "閉じる", .AutoSize = True, .MinimumSize = New Size(100, 36), .Margin = New Padding(8, 0, 0, 0)}
        Theme.StyleButton(closeButton, Nothing)
        AddHandler closeButton.Click, Sub(s, e) Close()
        panel.Controls.Add(closeButton)

        Return panel
    End Function

    ' ───── 補助 ─────

    Friend Shared Function Payout(odds As Double, amountYen As Integer) As Double
        ' Multiplies in Decimal before flooring to avoid binary rounding. In Double, 2.3 × 100
        ' gives 229.999…, which floors to 229, while Decimal gives 230.
        Return CDbl(Math.Floor(CDec(odds) * CDec(amountYen)))
    End Function

    Private Shared Function ExampleCombos(bt As BetType) As String
        Select Case bt
            Case BetType.Trifecta : Return "1-2-3 1-3-2"
            Case BetType.Trio : Return "1=2=3 1=2=4"
            Case BetType.Exacta : Return "1-2 2-1"
            Case BetType.Quinella, BetType.Wide : Return "1=2 1=3"
            Case BetType.BracketExacta : Return "1-2 4-4"
            Case BetType.BracketQuinella : Return "1=2 4=4"
            Case Else : Return "1 3"
        End Select
    End Function

    Private Shared Function FieldLabel(text As String) As Label
        Return New Label() With {
            .Text = text, .AutoSize = True, .ForeColor = Theme.DimColor, .Margin = New Padding(0, 7, 6, 0)}
    End Function

    Private Shared Function RowLabel(text As String, Optional height As Integer = 36) As Label
        Return New Label() With {
            .Text = text, .AutoSize = False, .Size = New Size(110, height), .ForeColor = Theme.DimColor,
            .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(0, 0, 6, 0)}
    End Function

    Private Shared Function NewCol(name As String, header As String, width As Integer, Optional right As Boolean = False) As DataGridViewTextBoxColumn
        ' Sorting is turned off so the row order always follows the combination list, which the
        ' shape check in Recalculate relies on.
        Dim col As New DataGridViewTextBoxColumn() With {
            .Name = name, .HeaderText = header, .Width = width, .SortMode = DataGridViewColumnSortMode.NotSortable}
        If right Then col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Return col
    End Function

    Private Shared Sub StyleCombo(c As ComboBox, width As Integer)
        ' Sets a fixed list by default; the unit box switches itself back to an editable drop-down
        ' after this call.
        c.DropDownStyle = ComboBoxStyle.DropDownList
        c.FlatStyle = FlatStyle.Flat
        c.BackColor = Theme.RaisedColor
        c.ForeColor = Theme.TextColor
        c.Font = Theme.UiFont
        c.Width = width
        c.Margin = New Padding(0, 3, 14, 3)
    End Sub

    ' ───── 入力の構成要素 ─────

    Private Enum RowRole
        ''' <summary>
        ''' One box row holding every selected car or bracket.
        ''' </summary>
        Box
        Group
        ''' <summary>
        ''' Wheel axis rows; ordered wheels have one per position, told apart by Position.
        ''' </summary>
        Axis
        ''' <summary>
        ''' The single row of opponents in a wheel.
        ''' </summary>
        Opponents
    End Enum

    Private NotInheritable Class CarRow
        ''' <summary>
        ''' Role, Index and Position together identify a row when selections are carried across
        ''' rebuilds.
        ''' </summary>
        Property Role As RowRole
        Property Index As Integer
        ''' <summary>
        ''' Finishing position of an ordered-wheel axis row; 0 for every other row.
        ''' </summary>
        Property Position As Integer

        ''' <summary>枠番の行か。</summary>
        Property IsBracket As Boolean
        ''' <summary>
        ''' Each button's Tag holds its car or bracket number as an Integer.
        ''' </summary>
        Property Buttons As New List(Of ButtonBase)()
        ''' <summary>
        ''' Nothing for rows that have no "全" button.
        ''' </summary>
        Property AllButton As Button

        Function Selected() As List(Of Integer)
            ' Returns the chosen numbers in button order, which is ascending.
            Return Buttons.Where(Function(b) IsOn(b)).Select(Function(b) CInt(b.Tag)).ToList()
        End Function

        Private Shared Function IsOn(b As ButtonBase) As Boolean
            Dim check = TryCast(b, CheckBox)
            If Not check Is Nothing Then Return check.Checked
            Return DirectCast(b, RadioButton).Checked
        End Function
    End Class

    ''' <summary>
    ''' Snapshot of a row's identity and its chosen numbers, taken before rebuilding and matched
    ''' back afterwards.
    ''' </summary>
    Private NotInheritable Class KeptRow
        Property Role As RowRole
        Property Index As Integer
        Property Position As Integer
        Property Cars As List(Of Integer)
    End Class

    ''' <summary>
    ''' Combo-box entry pairing display text with a value. ComboBox shows an item's ToString, which
    ''' is why ToString returns the text.
    ''' </summary>
    Private NotInheritable Class Item(Of T)
        Public ReadOnly Property Text As String
        Public ReadOnly Property Value As T

        Public Sub New(text As String, value As T)
            _Text = text
            _Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>ボタン型のラジオボタンを横に並べた選択肢。</summary>
    Private NotInheritable Class ChoiceButtons(Of T)
        ''' <summary>
        ''' Host panel for the buttons; the caller places it in its own layout.
        ''' </summary>
        Public ReadOnly Property Panel As New FlowLayoutPanel() With {
            .AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
        ''' <summary>
        ''' Raised only when a button becomes checked, so switching between buttons raises it once
        ''' and not again for the button being unchecked.
        ''' </summary>
        Public Property Changed As Action

        Private ReadOnly _buttons As New List(Of RadioButton)()
        Private ReadOnly _values As New List(Of T)()

        Public Sub Add(text As String, value As T)
            Dim button As New RadioButton() With {.Appearance = Appearance.Button}
            button.Text = text
            button.AutoSize = True
            button.MinimumSize = New Size(64, 34)
            button.Padding = New Padding(8, 0, 8, 0)
            button.Margin = New Padding(0, 0, 4, 0)
            button.TextAlign = ContentAlignment.MiddleCenter
            button.FlatStyle = FlatStyle.Flat
            button.Font = Theme.UiFontBold
            button.Cursor = Cursors.Hand
            button.UseVisualStyleBackColor = False
            ' Tab stops are off on these buttons.
            button.TabStop = False
            PaintChoice(button)
            AddHandler button.CheckedChanged, Sub(s, e)
                                                  PaintChoice(button)
                                                  If button.Checked Then Changed?.Invoke()
                                              End Sub
            _buttons.Add(button)
            _values.Add(value)
            Panel.Controls.Add(button)
        End Sub

        Public Sub Clear()
            ' The buttons are removed and disposed, and values are cleared with them so indices
            ' stay aligned with _buttons.
            Panel.Controls.Clear()
            For Each b In _buttons
                b.Dispose()
            Next
            _buttons.Clear()
            _values.Clear()
        End Sub

        Public ReadOnly Property SelectedIndex As Integer
            Get
                ' -1 when no button is checked, which is the state right after Clear.
                Return _buttons.FindIndex(Function(b) b.Checked)
            End Get
        End Property

        Public ReadOnly Property HasSelection As Boolean
            Get
                Return SelectedIndex >= 0
            End Get
        End Property

        Public ReadOnly Property SelectedValue As T
            Get
                Dim i = SelectedIndex
                ' Returns the type's default when nothing is selected.
                If i < 0 Then Return Nothing
                Return _values(i)
            End Get
        End Property

        Public Function IndexOf(value As T) As Integer
            Return _values.IndexOf(value)
        End Function

        Public Sub SelectIndex(index As Integer)
            ' Out-of-range indices, including -1 from IndexOf, are ignored and leave the selection
            ' unchanged.
            If index >= 0 AndAlso index < _buttons.Count Then _buttons(index).Checked = True
        End Sub

        Private Shared Sub PaintChoice(b As RadioButton)
            If b.Checked Then
                b.BackColor = Theme.AccentColor
                b.ForeColor = Theme.BgColor
                b.FlatAppearance.BorderColor = Theme.AccentColor
                b.FlatAppearance.MouseOverBackColor = Theme.AccentColor
            Else
                b.BackColor = Theme.PanelColor
                b.ForeColor = Theme.DimColor
                b.FlatAppearance.BorderColor = Theme.BorderColor
                b.FlatAppearance.MouseOverBackColor = Theme.RaisedColor
            End If
            ' As with the car buttons, the checked background is forced to the painted colour so
            ' the flat style does not override it.
            b.FlatAppearance.CheckedBackColor = b.BackColor
        End Sub
    End Class

End Class
