Imports System.IO
Imports System.Security.Cryptography
Imports BrisaNix.Core.Voting

''' <summary>投票サイトのログイン情報（認証ID・パスワード・暗証番号）を保存・削除する画面。保存か削除をしたときだけ OK を返します。</summary>
Friend NotInheritable Class VoteCredentialForm
    Inherits Form

    ''' <summary>
    ''' The store does all loading, saving, deleting and existence checks. This form keeps nothing
    ''' beyond what is typed into the text boxes.
    ''' </summary>
    Private ReadOnly _store As VoteCredentialStore

    Private ReadOnly _userId As New TextBox()
    Private ReadOnly _password As New TextBox()
    Private ReadOnly _pincode As New TextBox()
    Private ReadOnly _error As New Label()

    Public Sub New(store As VoteCredentialStore)
        _store = store

        Text = "投票サイトのログイン情報"
        Theme.StyleForm(Me)
        Size = New Size(600, 460)
        MinimumSize = New Size(520, 440)
        StartPosition = FormStartPosition.CenterParent

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(16, 12, 16, 12)}
        Dim note As New Label() With {
            .Text = "KEIRIN.JP のインターネット投票の認証ID・パスワードを、この PC のこのユーザーだけが読める形（暗号化）で保存します。" &
                    "保存すると、投票サイトを開いたときに自動でログインします。暗証番号は空のままなら保存しません（投票の確認画面でご自身で入れます）。",
            .AutoSize = True, .MaximumSize = New Size(550, 0), .ForeColor = Theme.DimColor, .Margin = New Padding(0, 0, 0, 12)}
        layout.Controls.Add(note)
        layout.SetColumnSpan(note, 2)

        ' TryLoad gives Nothing both when nothing is saved and when a saved file cannot be read.
        ' In either case the fields start blank.
        Dim saved As VoteCredentials = store.TryLoad()
        AddField(layout, "認証ID", _userId, If(saved?.UserId, ""), False)
        AddField(layout, "パスワード", _password, If(saved?.Password, ""), True)
        AddField(layout, "暗証番号（任意）", _pincode, If(saved?.Pincode, ""), True)
        ' This limits how much can be typed. The content is still checked by ValidatePincode when
        ' saving.
        _pincode.MaxLength = 4
        ' Exists is checked only after loading gave Nothing, so the message appears only when
        ' saved data is present but unreadable.
        If saved Is Nothing AndAlso store.Exists() Then
            _error.Text = "保存したログイン情報を読めませんでした（別の PC やユーザーで保存したもの）。入れ直して保存してください。"
        End If

        ' AddFooter receives the save caption and handler, and returns the container that the
        ' delete button is added to.
        Dim buttons = SettingsForm.AddFooter(Me, layout, _error, "保存する", AddressOf SaveCredentials)
        Dim deleteButton As New Button() With {
            .Text = "保存した情報を消す", .MinimumSize = New Size(150, 34), .AutoSize = True, .Margin = New Padding(8, 3, 0, 3),
            .Enabled = store.Exists()}
        Theme.StyleButton(deleteButton)
        AddHandler deleteButton.Click, Sub(s, e) DeleteCredentials()
        buttons.Controls.Add(deleteButton)
    End Sub

    Private Shared Sub AddField(layout As TableLayoutPanel, caption As String, box As TextBox, value As String, secret As Boolean)
        SettingsForm.AddField(layout, caption, box, value)
        box.Width = 240
        ' Masked input is used for the password and the PIN, but not for the ID.
        box.UseSystemPasswordChar = secret
    End Sub

    ''' <summary>入力を確かめて保存し、OK で閉じます。問題があれば理由を出して閉じません。</summary>
    Private Sub SaveCredentials()
        ' If() keeps the first non-Nothing message. ID and password problems are therefore shown
        ' first, and a PIN problem appears only once those pass.
        Dim problem = If(VoteCredentials.Validate(_userId.Text, _password.Text), VoteCredentials.ValidatePincode(_pincode.Text.Trim()))
        If problem IsNot Nothing Then
            _error.Text = problem
            Return
        End If
        Try
            _store.Save(New VoteCredentials With {.UserId = _userId.Text, .Password = _password.Text, .Pincode = _pincode.Text})
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is CryptographicException
            _error.Text = "保存できませんでした: " & ex.Message
            Return
        End Try
        ' Setting DialogResult on a modal form closes it and hands OK back to the caller.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub DeleteCredentials()
        Try
            _store.Delete()
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            _error.Text = "消せませんでした: " & ex.Message
            Return
        End Try
        ' OK is returned after deleting too, so the caller handles a save and a delete the same
        ' way.
        DialogResult = DialogResult.OK
    End Sub

End Class
