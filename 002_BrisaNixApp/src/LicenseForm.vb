Imports System.IO
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Settings

''' <summary>ライセンスの状態と、この PC の識別コードを表示し、ライセンスキーをサーバーで確認します。確認で使用が認められたときだけ OK を返します。</summary>
Friend NotInheritable Class LicenseForm
    Inherits Form

    ''' <summary>
    ''' This is the caller's settings object. CheckAsync changes its license key in place and saves
    ''' it.
    ''' </summary>
    Private ReadOnly _settings As AppSettings
    ''' <summary>
    ''' This decides whether a successful check closes the dialog at once.
    ''' </summary>
    Private ReadOnly _required As Boolean

    Private ReadOnly _status As New Label()
    ''' <summary>
    ''' A read-only text box is used instead of a label, so the code can be selected and copied.
    ''' </summary>
    Private ReadOnly _hardwareId As New TextBox()
    Private ReadOnly _keyBox As New TextBox()
    ''' <summary>
    ''' This shows the progress of a check, then its answer and any save error.
    ''' </summary>
    Private ReadOnly _message As New Label()
    Private ReadOnly _checkButton As New Button()
    Private ReadOnly _closeButton As New Button()
    ''' <summary>
    ''' Cancelled when the window closes, so a check still running is abandoned.
    ''' </summary>
    Private ReadOnly _cts As New Threading.CancellationTokenSource()

    ''' <param name="required">True のときは、ライセンスがないと使えない状態（起動時・期限切れ）で開いています。OK 以外で閉じるとアプリは終わります。</param>
    Public Sub New(settings As AppSettings, required As Boolean)
        _settings = settings
        _required = required

        Text = "ライセンス"
        Theme.StyleForm(Me)
        Size = New Size(640, 440)
        MinimumSize = New Size(560, 400)
        StartPosition = FormStartPosition.CenterParent

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 1, .Padding = New Padding(16, 12, 16, 12)}
        ' Both the heading text and its colour depend on required. Amber marks the state where the
        ' app cannot be used.
        Dim heading As New Label() With {
            .Text = If(required, "ライセンスを確認できないため、このままでは使えません。ライセンスキーを入れて「確認する」を押してください。",
                       "ライセンスキーを変えたときは、入れて「確認する」を押してください。"),
            .AutoSize = True, .MaximumSize = New Size(590, 0), .Font = Theme.UiFontBold,
            .ForeColor = If(required, Theme.AmberColor, Theme.TextColor), .Margin = New Padding(0, 0, 0, 10)}
        layout.Controls.Add(heading)

        _status.AutoSize = True
        _status.Font = Theme.HeadingFont
        _status.ForeColor = Theme.TextColor
        _status.Margin = New Padding(0, 0, 0, 10)
        layout.Controls.Add(_status)

        layout.Controls.Add(Caption("この PC の識別コード（選んでコピーできます）"))
        Theme.StyleTextBox(_hardwareId)
        _hardwareId.ReadOnly = True
        _hardwareId.Font = Theme.MonoFont
        _hardwareId.Width = 590
        _hardwareId.Text = LicenseManager.HardwareId
        layout.Controls.Add(_hardwareId)

        layout.Controls.Add(Caption("ライセンスキー"))
        Theme.StyleTextBox(_keyBox)
        _keyBox.Font = Theme.MonoFont
        _keyBox.Width = 590
        ' The stored key is shown first, so the user can re-check it unchanged or edit it.
        _keyBox.Text = settings.License.Key
        layout.Controls.Add(_keyBox)

        _message.AutoSize = True
        _message.MaximumSize = New Size(590, 0)
        _message.ForeColor = Theme.DimColor
        _message.Margin = New Padding(0, 10, 0, 10)
        layout.Controls.Add(_message)

        ' Because the flow is right to left, the first button added, "確認する", sits at the right
        ' edge and the close button sits to its left.
        Dim buttons As New FlowLayoutPanel() With {.AutoSize = True, .FlowDirection = FlowDirection.RightToLeft, .Dock = DockStyle.Top}
        _checkButton.Text = "確認する"
        _checkButton.MinimumSize = New Size(120, 34)
        _checkButton.AutoSize = True
        Theme.StyleButton(_checkButton, Theme.AccentColor)
        ' Because CheckAsync disables the button while it waits, a second click cannot start an
        ' overlapping check.
        AddHandler _checkButton.Click, Async Sub(s, e) Await CheckAsync()
        ' On a required dialog, closing ends the program (Program and MainForm do that).
        _closeButton.Text = If(required, "終了する", "閉じる")
        _closeButton.MinimumSize = New Size(100, 34)
        _closeButton.AutoSize = True
        _closeButton.Margin = New Padding(8, 3, 0, 3)
        ' The dialog closes with Cancel until a successful check changes this to OK.
        _closeButton.DialogResult = DialogResult.Cancel
        Theme.StyleButton(_closeButton)
        buttons.Controls.Add(_checkButton)
        buttons.Controls.Add(_closeButton)
        layout.Controls.Add(buttons)

        Controls.Add(layout)
        ' Enter in the key box runs the check.
        AcceptButton = _checkButton
        CancelButton = _closeButton
        ActiveControl = _keyBox
        ' On close, any pending check is cancelled before the token source is disposed.
        AddHandler FormClosed, Sub(s, e)
                                   _cts.Cancel()
                                   _cts.Dispose()
                               End Sub
        ' The status is shown before any check, based on the current license state.
        ShowStatus()
    End Sub

    Private Shared Function Caption(text As String) As Label
        Return New Label() With {
            .Text = text, .AutoSize = True, .ForeColor = Theme.DimColor, .Font = Theme.SmallFont, .Margin = New Padding(0, 6, 0, 2)}
    End Function

    Private Sub ShowStatus()
        _status.Text = LicenseManager.StatusText(New ServerClock().Now)
        ' Amber is used unless a current license exists and is allowed. No license at all counts
        ' as not allowed.
        _status.ForeColor = If(LicenseManager.Current IsNot Nothing AndAlso LicenseManager.Current.Allowed,
                               Theme.TextColor, Theme.AmberColor)
    End Sub

    ''' <summary>入れたキーをライセンスサーバーで確かめ、設定を保存します。</summary>
    Private Async Function CheckAsync() As Task
        ' The trimmed key is written into the settings before the check, so the check uses it and
        ' it is saved even when it is refused.
        _settings.License.Key = _keyBox.Text.Trim()
        _checkButton.Enabled = False
        _message.ForeColor = Theme.DimColor
        _message.Text = "確認しています…"
        ' The form stays responsive while the server is asked, and _cts lets a close abandon the
        ' wait.
        Dim decision = Await LicenseManager.CheckAsync(_settings, _cts.Token)
        ' The window may have been closed while the server answered.
        If IsDisposed Then Return
        _checkButton.Enabled = True
        ShowStatus()
        _message.ForeColor = If(decision.Allowed, Theme.AccentColor, Theme.RedColor)
        ' When the decision has no message, the status text is shown instead, so the result line
        ' is never blank.
        _message.Text = If(String.IsNullOrEmpty(decision.Message), _status.Text, decision.Message)
        Try
            ' The settings are saved whatever the decision. Only I/O and access errors are caught
            ' here, and any other exception propagates.
            SettingsStore.Save(_settings, Nothing)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            ' The save error is appended, so the license answer stays visible above it.
            _message.Text &= Environment.NewLine & "設定を保存できませんでした: " & ex.Message
            _message.ForeColor = Theme.RedColor
        End Try
        ' On refusal the close button keeps its Cancel result and its text of "終了する" or "閉じる".
        If Not decision.Allowed Then Return
        ' From the menu the window stays open to show the answer, and closing it returns OK.
        ' A required dialog closes at once so that the program can go on.
        _closeButton.Text = "OK"
        _closeButton.DialogResult = DialogResult.OK
        ' Setting DialogResult on a modal form closes it, so ShowDialog returns OK to the caller.
        If _required Then DialogResult = DialogResult.OK
    End Function

End Class
