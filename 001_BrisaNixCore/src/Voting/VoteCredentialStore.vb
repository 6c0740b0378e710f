' Keeps the internet-voting ID, password and optional PIN on disk, encrypted for the current
' Windows user with DPAPI, and checks those values before saving. Save serializes a
' VoteCredentials to UTF-8 JSON, protects it with a fixed entropy and writes it through a
' temporary file. Load reverses this, and TryLoad turns decryption, I/O and JSON failures into
' Nothing. The plaintext byte buffers are zeroed after use in both directions.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports BrisaNix.Core.Infrastructure

Namespace Voting

    ''' <summary>インターネット投票の認証情報を保管する。DPAPI（CurrentUser）で暗号化した single JSON。設定フォルダ直下の別ファイル（settings.json 等は触らない）。平文は残らない。</summary>
    Public NotInheritable Class VoteCredentialStore
        ' DPAPIのエントロピー。別アプリの暗号文とは取り違えないための目印（秘匿値ではない）。
        Private Shared ReadOnly Entropy As Byte() = Encoding.UTF8.GetBytes("BrisaNix.Vote.v1")

        Public Sub New(Optional filePath As String = Nothing)
            ' Without an explicit path, the file is vote.cred directly inside the AppPaths
            ' settings folder.
            Me.FilePath = If(filePath, Path.Combine(AppPaths.SettingsDirectory, "vote.cred"))
        End Sub

        Public ReadOnly Property FilePath As String

        Public Function Exists() As Boolean
            Return File.Exists(FilePath)
        End Function

        Public Sub Save(cred As VoteCredentials)
            ' A fresh copy is serialized with the ID and PIN trimmed (a Nothing PIN becomes
            ' empty). The password is kept exactly as typed.
            Dim plain = JsonSerializer.SerializeToUtf8Bytes(
                New VoteCredentials With {.UserId = cred.UserId.Trim(), .Password = cred.Password, .Pincode = If(cred.Pincode, "").Trim()})
            Try
                ' CurrentUser scope ties the ciphertext to this Windows user. Load must pass the
                ' same Entropy to Unprotect, or decryption fails.
                Dim protectedBytes = ProtectedData.Protect(plain, Entropy, DataProtectionScope.CurrentUser)
                Dim dir = Path.GetDirectoryName(FilePath)
                If Not String.IsNullOrEmpty(dir) Then Directory.CreateDirectory(dir)
                ' The new bytes go to a .tmp file first, so a failed write leaves the previous
                ' file untouched. The old file is deleted only once the new one is on disk.
                Dim tmp = FilePath & ".tmp"
                File.WriteAllBytes(tmp, protectedBytes)
                If File.Exists(FilePath) Then File.Delete(FilePath)
                File.Move(tmp, FilePath)
            Finally
                ' The serialized plaintext is cleared even when encryption or writing throws.
                Array.Clear(plain, 0, plain.Length)
            End Try
        End Sub

        ''' <summary>保存された認証情報。未保存なら Nothing。復号失敗（別PCへコピー等）は例外。</summary>
        Public Function Load() As VoteCredentials
            If Not Exists() Then Return Nothing
            Dim protectedBytes = File.ReadAllBytes(FilePath)
            ' Unprotect throws CryptographicException for a file made by another user or machine,
            ' or with other entropy. Load lets it propagate.
            Dim plain = ProtectedData.Unprotect(protectedBytes, Entropy, DataProtectionScope.CurrentUser)
            Try
                ' A malformed payload surfaces as JsonException, and the buffer is cleared either
                ' way.
                Return JsonSerializer.Deserialize(Of VoteCredentials)(plain)
            Finally
                Array.Clear(plain, 0, plain.Length)
            End Try
        End Function

        ''' <summary>復号できない・読めないときは Nothing（別PCへコピーされた場合はこうなる）。</summary>
        Public Function TryLoad() As VoteCredentials
            ' Only the three listed exception types become Nothing; any other exception still
            ' propagates.
            Try
                Return Load()
            Catch ex As CryptographicException
                Return Nothing
            Catch ex As IOException
                Return Nothing
            Catch ex As JsonException
                Return Nothing
            End Try
        End Function

        Public Sub Delete()
            If Exists() Then File.Delete(FilePath)
        End Sub
    End Class

    ''' <summary>インターネット投票の認証情報。暗証番号は本人が普段から投票で使っているものなので、保存して任意で流し込む。</summary>
    Public NotInheritable Class VoteCredentials
        Public Property UserId As String = ""
        Public Property Password As String = ""
        ''' <summary>暗証番号。空なら未設定（保存しない・自動入力しない）。</summary>
        Public Property Pincode As String = ""

        ''' <summary>
        ''' Both Nothing and empty count as having no PIN.
        ''' </summary>
        Public ReadOnly Property HasPincode As Boolean
            Get
                Return Not String.IsNullOrEmpty(Pincode)
            End Get
        End Property

        ''' <summary>暗証番号の入力チェック。空なら保存しない意味で通す。</summary>
        Public Shared Function ValidatePincode(pincode As String) As String
            ' Returns Nothing when the input is acceptable and a Japanese message otherwise. An
            ' empty or Nothing PIN is acceptable.
            Dim s As String = If(pincode, "")
            If s.Length = 0 Then Return Nothing
            ' Exactly four ASCII digits other than 0000 pass. '0123' passes, while '123',
            ' full-width '１２３４' and '0000' fail.
            If s.Length = 4 AndAlso s.All(Function(c) c >= "0"c AndAlso c <= "9"c) AndAlso s <> "0000" Then Return Nothing
            Return "暗証番号は半角数字4桁です。"
        End Function

        ''' <summary>認証情報（暗証番号以外）が揃っているか。自動入力はこれが揃ったときだけ行う。</summary>
        Public ReadOnly Property IsComplete As Boolean
            Get
                ' No PIN is needed here; HasPincode is checked separately.
                Return UserId.Length > 0 AndAlso Password.Length > 0
            End Get
        End Property

        ''' <summary>保存前の入力チェック。問題なければ Nothing。</summary>
        Public Shared Function Validate(userId As String, password As String) As String
            ' The ID is trimmed as in Save but the password is not, so a password with a
            ' surrounding space fails the character check. 'ab12' passes as an ID, 'abc' is too
            ' short.
            Dim id As String = If(userId, "").Trim()
            Dim pw As String = If(password, "")
            If id.Length = 0 Then Return "インターネット投票認証IDを入れてください。"
            If id.Length < 4 OrElse id.Length > 16 OrElse Not id.All(AddressOf IsAsciiLetterOrDigit) Then
                Return "認証IDは半角英数字4〜16文字です。"
            End If
            If pw.Length = 0 Then Return "インターネット投票パスワードを入れてください。"
            ' The password must be 5 to 8 ASCII letters or digits; 'abcd' fails and 'abcde'
            ' passes.
            If pw.Length < 5 OrElse pw.Length > 8 OrElse Not pw.All(AddressOf IsAsciiLetterOrDigit) Then
                Return "パスワードは半角英数字5〜8文字です。"
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Unlike Char.IsLetterOrDigit, this admits only ASCII, so full-width or non-Latin
        ''' characters are rejected.
        ''' </summary>
        Private Shared Function IsAsciiLetterOrDigit(c As Char) As Boolean
            Return (c >= "0"c AndAlso c <= "9"c) OrElse
                   (c >= "a"c AndAlso c <= "z"c) OrElse
                   (c >= "A"c AndAlso c <= "Z"c)
        End Function
    End Class

End Namespace
