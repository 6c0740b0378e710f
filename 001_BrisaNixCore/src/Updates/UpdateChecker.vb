' Fetches a JSON update manifest over HTTP and turns it into a result that compares the manifest's
' version with the running one. CheckAsync resolves the address through ManifestUrl, adds a
' timestamp parameter, downloads the body with the caller's HttpClient, passes it to
' UpdateManifest.Parse and wraps the parsed manifest in UpdateCheckResult. The result normalizes
' both versions through AppVersion so omitted build and revision parts compare as zero. IsNewer
' and CanAutoUpdate are recomputed from that stored state on every read.
Imports System.Net.Http

Namespace Updates
    ''' <summary>
    ''' 更新マニフェストの URL と取得方法を集約する。
    ''' HttpClient は呼び出し側から明示的に渡す。
    ''' </summary>
    Public NotInheritable Class UpdateChecker
        ''' <summary>
        ''' マニフェスト配置先のデフォルト値。
        ''' 検証時は [ManifestUrlVariable] で上書き可。
        ''' </summary>
        Public Const DefaultManifestUrl As String = "https://updates.example/manifest/config.json"

        ''' <summary>
        ''' この環境変数が設定されていればそちらを優先する。
        ''' </summary>
        Public Const ManifestUrlVariable As String = "BRISANIX_UPDATE_MANIFEST"

        Private Sub New()
        End Sub

        ''' <summary>参照マニフェスト URL。優先度: 環境変数 → 既定値。</summary>
        Public Shared ReadOnly Property ManifestUrl As String
            Get
                Dim env = Environment.GetEnvironmentVariable(ManifestUrlVariable)
                ' A blank or whitespace-only variable falls back to the default, and whitespace
                ' around an override is trimmed.
                If Not String.IsNullOrWhiteSpace(env) Then Return env.Trim()
                Return DefaultManifestUrl
            End Get
        End Property

        ''' <summary>
        ''' マニフェストを取得し、現在の実行バージョンとの比較結果を返す。
        ''' 失敗時は例外を投げる（上位で握る）。
        ''' </summary>
        Public Shared Async Function CheckAsync(http As HttpClient, currentVersion As Version, ct As Threading.CancellationToken) As Task(Of UpdateCheckResult)
            Dim url = ManifestUrl
            ' The current UTC tick count is added as a "t" parameter so each request URL is
            ' distinct and caches cannot serve a stale manifest; "&" is used when a query already
            ' exists, so "...json?x=1" becomes "...json?x=1&t=<ticks>".
            Dim busted = url & If(url.Contains("?"c), "&", "?") & "t=" & DateTime.UtcNow.Ticks.ToString()
            Dim json As String
            Using response = Await http.GetAsync(busted, ct).ConfigureAwait(False)
                ' A non-2xx status throws here, so only a success body is read and parsed;
                ' cancellation through ct also surfaces as an exception to the caller.
                response.EnsureSuccessStatusCode()
                json = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
            End Using
            Dim manifest = UpdateManifest.Parse(json)
            Return New UpdateCheckResult(manifest, currentVersion)
        End Function
    End Class

    ''' <summary>
    ''' マニフェスト取得結果。<see cref="CanAutoUpdate"/> かどうかは呼び出し側の
    ''' シンプルな分岐で判断できる。
    ''' </summary>
    Public NotInheritable Class UpdateCheckResult
        Public ReadOnly Property Manifest As UpdateManifest
        Public ReadOnly Property CurrentVersion As Version
        Public ReadOnly Property LatestVersion As Version

        Public Sub New(manifest As UpdateManifest, currentVersion As Version)
            Me.Manifest = manifest
            Me.CurrentVersion = AppVersion.Normalize(currentVersion)
            ' AppVersion.Parse yields Nothing for a blank or malformed manifest version, which
            ' IsNewer then treats as not newer.
            Me.LatestVersion = AppVersion.Parse(manifest.Version)
        End Sub

        ''' <summary>対象 version が存在し、現在より新しいかどうか。</summary>
        Public ReadOnly Property IsNewer As Boolean
            Get
                Return LatestVersion IsNot Nothing AndAlso LatestVersion > CurrentVersion
            End Get
        End Property

        ''' <summary>
        ''' 新しく、自動適用に必要な情報（url / sha）が揃っており、
        ''' minVersion の指定があれば現在がそれ以上かどうか。
        ''' </summary>
        Public ReadOnly Property CanAutoUpdate As Boolean
            Get
                If Not IsNewer Then Return False
                ' The zip URL must be an absolute http or https address and the hash must pass the
                ' installer's SHA-256 hex check; otherwise a newer release is reported but not
                ' auto-applied.
                If Not IsWebUrl(Manifest.UpdateZipUrl) OrElse Not UpdateInstaller.IsSha256Hex(Manifest.UpdateZipSha256) Then Return False
                Dim min = AppVersion.Parse(Manifest.MinVersion)
                Return min Is Nothing OrElse CurrentVersion >= min
            End Get
        End Property

        ''' <summary>
        ''' Relative addresses and other schemes such as file or ftp are rejected.
        ''' </summary>
        Private Shared Function IsWebUrl(url As String) As Boolean
            Dim u As Uri = Nothing
            Return Uri.TryCreate(url, UriKind.Absolute, u) AndAlso
                   (u.Scheme = Uri.UriSchemeHttps OrElse u.Scheme = Uri.UriSchemeHttp)
        End Function
    End Class
End Namespace
