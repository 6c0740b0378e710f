' Decides whether the app may run by sending a per-PC hash, the stored license key and the app
' version to a license server, then turning the reply into a LicenseDecision. CheckAsync stores
' each decision in Current, which StatusText, IsNearExpiry and PassedExpiry read afterwards.
' Before the first check, those three report unconfirmed, False and False. EnsureAtStartup runs
' the check synchronously, saves settings, and falls back to the modal LicenseForm when use is not
' allowed.
Option Strict On
Option Explicit On

Imports System.Security.Cryptography
Imports System.Text
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Licensing
Imports BrisaNix.Core.Settings
Imports BrisaNix.Core.Updates

''' <summary>ライセンス判定の状態を一箇所に集約する(WinForms層)。</summary>
Friend Module LicenseManager

    ''' <summary>
    ''' Nothing until CheckAsync completes; it is replaced on every check, including checks where
    ''' the server could not be reached.
    ''' </summary>
    Friend Property Current As LicenseDecision

    ''' <summary>この環境変数が設定されていれば、ライセンス確認の URL としてそちらを使う。</summary>
    Friend Const LicenseUrlVariable As String = "BRISANIX_LICENSE_URL"

    ''' <summary>ライセンス確認の URL。優先度: 環境変数 → 既定値。</summary>
    Friend ReadOnly Property LicenseUrl As String
        Get
            ' A blank or whitespace-only variable is ignored, so the built-in default is used
            ' instead.
            Dim env = Environment.GetEnvironmentVariable(LicenseUrlVariable)
            If Not String.IsNullOrWhiteSpace(env) Then Return env.Trim()
            Return "https://licensing.example/keirin/api/license.php"
        End Get
    End Property

    ''' <summary>この PC を表す安定コード。</summary>
    Friend ReadOnly Property HardwareId As String
        Get
            ' Computed once per process on first read, then reused.
            Static id As String
            If id Is Nothing Then
                Dim machineGuid = ""
                Try
                    ' If the key or its ProductId value is missing, or reading is denied, this
                    ' part stays empty and the hash rests on the machine name alone.
                    Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(
                        "SOFTWARE\Microsoft\Windows NT\CurrentVersion")
                        machineGuid = TryCast(key?.GetValue("ProductId"), String)
                        If machineGuid Is Nothing Then machineGuid = ""
                    End Using
                Catch ex As System.Security.SecurityException
                Catch ex As System.UnauthorizedAccessException
                End Try
                ' SHA-256 of "value|machine name|BrisaNix" gives 32 bytes, stored as 64
                ' lowercase hex characters.
                Dim digest As Byte()
                Using sha = SHA256.Create()
                    digest = sha.ComputeHash(
                        Encoding.UTF8.GetBytes($"{machineGuid}|{Environment.MachineName}|BrisaNix"))
                End Using
                id = BitConverter.ToString(digest).Replace("-", "").ToLowerInvariant()
            End If
            Return id
        End Get
    End Property

    ''' <summary>起動ゲート。試用中/ライセンス有効なら True。</summary>
    Friend Function EnsureAtStartup() As Boolean
        Dim settings = SettingsStore.Load(Nothing)
        ' Task.Run runs the async check away from the UI synchronization context, so blocking on
        ' GetResult cannot deadlock waiting for a continuation on this thread.
        Dim result = Task.Run(
            Function() CheckAsync(settings, Threading.CancellationToken.None)).GetAwaiter().GetResult()
        ' Settings are saved before the outcome is examined, so they are written whether or not
        ' use is allowed.
        SettingsStore.Save(settings, Nothing)
        If result.Allowed Then Return True

        ' The dialog gets the same settings object, and startup proceeds only when it closes with
        ' OK.
        Using form As New LicenseForm(settings, True)
            Return form.ShowDialog() = DialogResult.OK
        End Using
    End Function

    Friend Function StatusText(nowJst As Date) As String
        Dim decision = Current
        If decision Is Nothing Then Return "ライセンス 未確認"
        If Not decision.Allowed Then Return "ライセンス 使用できません"

        Dim remaining = decision.RemainingDays(nowJst)
        If decision.IsTrial Then
            ' A negative count is clamped, so -3 days shows as あと0日.
            Return If(remaining.HasValue,
                      $"お試し あと{Math.Max(0, remaining.Value)}日",
                      "お試し中")
        End If
        Return If(decision.Expires.HasValue,
                  $"ライセンス {decision.Expires.Value:yyyy/MM/dd} まで",
                  "ライセンス 有効")
    End Function

    Friend Function IsNearExpiry(nowJst As Date) As Boolean
        If Current Is Nothing Then Return False
        Dim remaining = Current.RemainingDays(nowJst)
        ' Negative counts also qualify, so a license already past its end stays near expiry; 14
        ' gives True and 15 gives False.
        Return remaining.HasValue AndAlso remaining.Value <= 14
    End Function

    ''' <summary>有効期限の「当日」を過ぎた状態か(有効期限の翌日から True)。</summary>
    Friend Function PassedExpiry(nowJst As Date) As Boolean
        ' Allowed is ignored here; only nowJst loses its time of day, so Expires is compared
        ' exactly as stored.
        If Current Is Nothing OrElse Not Current.Expires.HasValue Then Return False
        Return nowJst.Date > Current.Expires.Value
    End Function

    ''' <summary>サーバ確認つき判定。結果を Current に保存する。</summary>
    Friend Async Function CheckAsync(
        settings As AppSettings, ct As Threading.CancellationToken) As Task(Of LicenseDecision)

        Dim response As LicenseResponse = Nothing
        Try
            ' A new client is made per call with a 10-second limit; a timeout surfaces as
            ' TaskCanceledException and is caught below.
            Using http As New Net.Http.HttpClient With {.Timeout = TimeSpan.FromSeconds(10)}
                response = Await LicenseClient.CheckAsync(
                    http, HardwareId, settings.License.Key,
                    AppVersion.ToDisplay(AppUpdate.CurrentVersion),
                    ct, LicenseUrl).ConfigureAwait(False)
            End Using
        Catch ex As Net.Http.HttpRequestException
        Catch ex As Threading.Tasks.TaskCanceledException
        Catch ex As Text.Json.JsonException
        End Try

        ' After a network, timeout or JSON failure, response is still Nothing and Decide receives
        ' it; other exception types propagate and leave Current unchanged.
        Dim decision = LicenseClient.Decide(response, settings.License, New ServerClock().Now)
        Current = decision
        Return decision
    End Function

End Module
