Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports BrisaNix.Core.Settings

Namespace Licensing
    ''' <summary>ライセンスサーバーへの問い合わせと、その答え（または前回の答え）による判定。</summary>
    Public Module LicenseClient

        ''' <summary>
        ''' ハードウェアID・キー・バージョンを POST し、答えを返す。
        ''' 通信失敗は HttpRequestException、時間切れは TaskCanceledException、答えが JSON でなければ JsonException。
        ''' </summary>
        Public Async Function CheckAsync(http As HttpClient, hardwareId As String, licenseKey As String, appVersion As String,
                                         ct As Threading.CancellationToken, url As String) As Task(Of LicenseResponse)
            ' The request body is a flat JSON object with exactly the keys hardwareId, key and
            ' version; a Nothing argument is written as JSON null rather than left out.
            Dim body = JsonSerializer.Serialize(New Dictionary(Of String, String) From {
                {"hardwareId", hardwareId}, {"key", licenseKey}, {"version", appVersion}})
            Dim json As String
            ' Both the content and the response are disposed at End Using, so the body is read
            ' into json inside the block and parsed only after the response is released.
            Using content As New StringContent(body, Encoding.UTF8, "application/json"),
                  response = Await http.PostAsync(url, content, ct).ConfigureAwait(False)
                ' Any non-2xx status becomes an HttpRequestException here, so the body of an error
                ' reply never reaches Parse.
                response.EnsureSuccessStatusCode()
                json = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
            End Using
            Return LicenseResponse.Parse(json)
        End Function

        ''' <summary>
        ''' 使用できるかを決める。サーバーの答えがあればそれを settings に記録し、
        ''' なければ（オフライン）前回記録した答えで判定する。ほかに許可するものはない。
        ''' 有効期限の翌日からは使用できない。
        ''' </summary>
        Public Function Decide(response As LicenseResponse, settings As LicenseSettings, nowJst As Date) As LicenseDecision
            Dim message As String
            ' A Nothing response is the offline case; then only a grant recorded by an earlier
            ' online answer can allow use.
            If response IsNot Nothing Then
                ' Every server answer replaces the stored one, so a refusal also withdraws an
                ' earlier grant for later offline starts.
                settings.Granted = response.Allowed
                ' Trial is stored only together with a grant, so a refusal also clears the stored
                ' trial flag.
                settings.GrantedTrial = response.Allowed AndAlso response.Trial
                ' The time part is dropped so the expiry compares as a whole day; a refusal or an
                ' answer without expires stores Nothing, which the check below treats as no limit.
                settings.GrantedExpires = If(response.Allowed, response.Expires?.Date, Nothing)
                If Not response.Allowed Then
                    Return New LicenseDecision(False, If(response.Message = "", "ライセンスが確認できませんでした。", response.Message), False, Nothing)
                End If
                ' An allowed answer still goes through the expiry check below, which reads the
                ' values just stored.
                message = response.Message
            ElseIf settings.Granted Then
                message = "ライセンスサーバーに接続できないため、前回の確認結果を使っています。"
            Else
                Return New LicenseDecision(False, "ライセンスサーバーに接続できません。インターネット接続を確かめてください。", False, Nothing)
            End If

            Dim expires = settings.GrantedExpires
            ' Expiry is inclusive: with expiry day D, use is allowed all through D and refused
            ' from D+1, whether the values came from the server now or from settings.
            If expires.HasValue AndAlso expires.Value < nowJst.Date Then
                Return New LicenseDecision(False,
                    If(settings.GrantedTrial, "お試し期間が終わりました。", "ライセンスの有効期限が切れています。"),
                    settings.GrantedTrial, expires)
            End If
            Return New LicenseDecision(True, message, settings.GrantedTrial, expires)
        End Function

    End Module
End Namespace
