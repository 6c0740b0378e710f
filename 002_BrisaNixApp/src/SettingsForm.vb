Imports System.Globalization
Imports System.IO
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Purchase
Imports BrisaNix.Core.Settings

''' <summary>設定の画面。OK で渡された設定を書き換えます（保存はメイン画面が行います）。キャンセルでは何も変えません。</summary>
Friend NotInheritable Class SettingsForm
    Inherits Form

    ''' <summary>
    ''' The settings passed in are written only in Apply, and only after every field passes its
    ''' check.
    ''' </summary>
    Private ReadOnly _settings As AppSettings

    Private ReadOnly _interval As New TextBox()
    Private ReadOnly _concurrent As New TextBox()
    Private ReadOnly _saveRaw As New CheckBox()
    Private ReadOnly _logDir As New TextBox()
    Private ReadOnly _topCount As New TextBox()
    Private ReadOnly _topBasis As New ComboBox()
    Private ReadOnly _maxOdds As New TextBox()
    Private ReadOnly _minDrop As New TextBox()
    ''' <summary>
    ''' These buttons are in ModeTexts order, and each Tag holds its VoteMode for Apply.
    ''' </summary>
    Private ReadOnly _modes As New List(Of RadioButton)()
    Private ReadOnly _autoOpenVote As New CheckBox()
    Private ReadOnly _error As New Label()

    ''' <summary>投票サイトでの購入の選択肢（VoteMode の順）。文言は車券の画面の案内に合わせる。</summary>
    Private Shared ReadOnly ModeTexts As String() = {
        "投票サイトに入れる（投票の確認画面まで進めます。「投票」と「OK」はご自身で押します）",
        "投票する（暗証番号・「投票」・確認の「OK」まで自動で行い、実際に購入します）",
        "動作確認（「投票」まで押して金額を確かめてから「キャンセル」します。お金は使いません）"}

    Public Sub New(settings As AppSettings)
        _settings = settings

        Text = "設定"
        Theme.StyleForm(Me)
        Size = New Size(760, 640)
        MinimumSize = New Size(640, 600)
        StartPosition = FormStartPosition.CenterParent

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True, .Padding = New Padding(16, 12, 16, 12)}

        AddHeading(layout, "通信")
        ' InvariantCulture keeps the shown numbers in the same form that Apply parses back.
        AddField(layout, "通信の間隔（ミリ秒）", _interval, settings.Monitor.MinRequestIntervalMs.ToString(CultureInfo.InvariantCulture))
        AddField(layout, "同時に行う通信の数（次の起動から）", _concurrent, settings.Monitor.MaxConcurrentRequests.ToString(CultureInfo.InvariantCulture))
        AddCheck(layout, _saveRaw, "取得した応答の見本を保存する（保存先の Raw フォルダ）", settings.Monitor.SaveRawSamples)
        AddField(layout, "保存先（ログ・結果。次の起動から）", _logDir, settings.LogDirectory)
        ' This widens the path box after AddField has set the default width of 120.
        _logDir.Width = 380

        AddHeading(layout, "オッズ表の下落TOP")
        AddField(layout, "件数", _topCount, settings.Movers.TopCount.ToString(CultureInfo.InvariantCulture))
        _topBasis.DropDownStyle = ComboBoxStyle.DropDownList
        _topBasis.FlatStyle = FlatStyle.Flat
        _topBasis.BackColor = Theme.RaisedColor
        _topBasis.ForeColor = Theme.TextColor
        _topBasis.Width = 160
        ' Names are added in enum value order, so a combo index maps back to an enum value through
        ' the same GetValues array in Apply.
        For Each basis As TopMoverBasis In [Enum].GetValues(GetType(TopMoverBasis))
            _topBasis.Items.Add(MainForm.TopBasisName(basis))
        Next
        ' IndexOf gives -1 for a stored value that is not a defined member. Math.Max then selects
        ' the first entry.
        _topBasis.SelectedIndex = Math.Max(0, Array.IndexOf([Enum].GetValues(GetType(TopMoverBasis)), settings.Movers.TopBasis))
        AddRow(layout, "比べる相手", _topBasis)
        AddField(layout, "対象にするオッズの上限（倍）", _maxOdds, settings.Movers.MaxOdds.ToString(CultureInfo.InvariantCulture))
        AddField(layout, "対象にする下落の下限（%）", _minDrop, settings.Movers.TopMinDropPct.ToString(CultureInfo.InvariantCulture))

        AddHeading(layout, "投票サイトでの購入")
        Dim current = settings.Purchase.CurrentMode()
        ' This order must match ModeTexts: the text is picked by _modes.Count before each Add,
        ' which gives 0, 1 and 2.
        For Each mode As VoteMode In {VoteMode.PrepareOnly, VoteMode.Submit, VoteMode.DryRun}
            Dim radio As New RadioButton() With {
                .Text = ModeTexts(_modes.Count), .Tag = mode, .Checked = (mode = current), .AutoSize = True,
                .MaximumSize = New Size(640, 0), .ForeColor = If(mode = VoteMode.Submit, Theme.AmberColor, Theme.TextColor),
                .Margin = New Padding(0, 3, 0, 3)}
            _modes.Add(radio)
            layout.Controls.Add(radio)
            layout.SetColumnSpan(radio, 2)
        Next
        AddCheck(layout, _autoOpenVote, "起動したら投票サイトを最小化で開き、購入可能額を読む（ログイン情報を保存しているとき）", settings.Ui.AutoOpenVoteSite)

        ' Apply is the OK action. The cancel button's DialogResult closes the form without
        ' touching the settings.
        AddFooter(Me, layout, _error, "OK", AddressOf Apply)
    End Sub

    ''' <summary>
    ''' 入力の画面の下側（入力の問題を出す赤い行と、右下の確定・キャンセルのボタン）を組み立て、表と一緒に画面に置きます。
    ''' ログイン情報の画面と共通です。ボタンの帯を返します。
    ''' </summary>
    Friend Shared Function AddFooter(form As Form, layout As TableLayoutPanel, errorLabel As Label, okText As String, onOk As Action) As FlowLayoutPanel
        errorLabel.AutoSize = True
        ' The width comes from the client size at build time, less 60 px, so long messages wrap.
        errorLabel.MaximumSize = New Size(form.ClientSize.Width - 60, 0)
        errorLabel.ForeColor = Theme.RedColor
        errorLabel.Margin = New Padding(0, 10, 0, 6)
        layout.Controls.Add(errorLabel)
        layout.SetColumnSpan(errorLabel, 2)

        ' With RightToLeft flow, OK, which is added first, sits at the far right and cancel sits
        ' to its left.
        Dim buttons As New FlowLayoutPanel() With {.AutoSize = True, .FlowDirection = FlowDirection.RightToLeft, .Dock = DockStyle.Bottom, .Padding = New Padding(16, 0, 16, 12)}
        Dim okButton As New Button() With {.Text = okText, .MinimumSize = New Size(100, 34), .AutoSize = True}
        Theme.StyleButton(okButton, Theme.AccentColor)
        ' The OK button sets no DialogResult itself, so onOk decides whether the form closes and
        ' invalid input keeps it open.
        AddHandler okButton.Click, Sub(s, e) onOk()
        Dim cancelButton As New Button() With {
            .Text = "キャンセル", .MinimumSize = New Size(100, 34), .AutoSize = True, .Margin = New Padding(8, 3, 0, 3),
            .DialogResult = DialogResult.Cancel}
        Theme.StyleButton(cancelButton)
        buttons.Controls.Add(okButton)
        buttons.Controls.Add(cancelButton)

        ' The layout is added before the bottom button band so the docked buttons are laid out
        ' first and the table gets the rest.
        form.Controls.Add(layout)
        form.Controls.Add(buttons)
        ' Enter triggers OK and Escape triggers cancel.
        form.AcceptButton = okButton
        form.CancelButton = cancelButton
        Return buttons
    End Function

    Private Shared Sub AddHeading(layout As TableLayoutPanel, text As String)
        Dim label As New Label() With {
            .Text = text, .AutoSize = True, .Font = Theme.UiFontBold, .ForeColor = Theme.TextColor, .Margin = New Padding(0, 12, 0, 4)}
        layout.Controls.Add(label)
        layout.SetColumnSpan(label, 2)
    End Sub

    Private Shared Sub AddRow(layout As TableLayoutPanel, caption As String, input As Control)
        ' In the two-column table, the caption fills the first cell and the input the second cell
        ' of the same row.
        layout.Controls.Add(New Label() With {
            .Text = caption, .AutoSize = True, .ForeColor = Theme.DimColor, .Margin = New Padding(0, 7, 12, 0)})
        input.Margin = New Padding(0, 3, 0, 3)
        layout.Controls.Add(input)
    End Sub

    Friend Shared Sub AddField(layout As TableLayoutPanel, caption As String, box As TextBox, value As String)
        Theme.StyleTextBox(box)
        box.Width = 120
        box.Text = value
        AddRow(layout, caption, box)
    End Sub

    Private Shared Sub AddCheck(layout As TableLayoutPanel, box As CheckBox, text As String, value As Boolean)
        box.Text = text
        box.Checked = value
        box.AutoSize = True
        box.ForeColor = Theme.TextColor
        box.Margin = New Padding(0, 4, 0, 4)
        layout.Controls.Add(box)
        layout.SetColumnSpan(box, 2)
    End Sub

    ''' <summary>入力を確かめ、問題がなければ設定に書いて OK で閉じます。問題があれば理由を出して閉じません。</summary>
    Private Sub Apply()
        Dim interval, concurrent, topCount As Integer
        Dim maxOdds, minDrop As Double
        Dim problem As String = Nothing
        ' The checks run in order and stop at the first problem, so only one message is shown. For
        ' example, an interval of 50 fails here before the other fields are read.
        If Not Integer.TryParse(_interval.Text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, interval) OrElse interval < 100 OrElse interval > 60000 Then
            problem = "通信の間隔は 100〜60000 ミリ秒の整数で入れてください。"
        ElseIf Not Integer.TryParse(_concurrent.Text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, concurrent) OrElse concurrent < 1 OrElse concurrent > 8 Then
            problem = "同時に行う通信の数は 1〜8 の整数で入れてください。"
        ElseIf String.IsNullOrWhiteSpace(_logDir.Text) OrElse Not Path.IsPathRooted(_logDir.Text.Trim()) Then
            problem = "保存先はフォルダの場所を、ドライブから（例: C:\BrisaNix\Logs）入れてください。"
        ElseIf Not Integer.TryParse(_topCount.Text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, topCount) OrElse topCount < 1 OrElse topCount > 50 Then
            problem = "下落TOPの件数は 1〜50 の整数で入れてください。"
        ElseIf Not Double.TryParse(_maxOdds.Text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, maxOdds) OrElse maxOdds < 1 Then
            problem = "オッズの上限は 1 以上の数で入れてください。"
        ElseIf Not Double.TryParse(_minDrop.Text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, minDrop) OrElse minDrop < 0 OrElse minDrop >= 100 Then
            problem = "下落の下限は 0 以上 100 未満の数（%）で入れてください。"
        End If
        ' Returning before any assignment leaves the settings unchanged when the input is
        ' rejected.
        If problem IsNot Nothing Then
            _error.Text = problem
            Return
        End If

        _settings.Monitor.MinRequestIntervalMs = interval
        _settings.Monitor.MaxConcurrentRequests = concurrent
        _settings.Monitor.SaveRawSamples = _saveRaw.Checked
        _settings.LogDirectory = _logDir.Text.Trim()
        _settings.Movers.TopCount = topCount
        ' The selected index maps back to the enum through the same GetValues order used to fill
        ' the combo.
        _settings.Movers.TopBasis = CType([Enum].GetValues(GetType(TopMoverBasis)).GetValue(_topBasis.SelectedIndex), TopMoverBasis)
        _settings.Movers.MaxOdds = maxOdds
        _settings.Movers.TopMinDropPct = minDrop
        _settings.Purchase.Mode = CType(_modes.First(Function(r) r.Checked).Tag, VoteMode)
        _settings.Ui.AutoOpenVoteSite = _autoOpenVote.Checked
        ' Setting DialogResult closes the modal dialog with OK.
        DialogResult = DialogResult.OK
    End Sub

End Class
