Imports System.Net
Imports System.Net.Http
Imports System.Text.Json
Imports System.Threading
Imports BrisaNix.Core.Licensing
Imports BrisaNix.Core.Settings

Public Class LicenseClientTests
    ''' <summary>
    ''' A fixed "now" is handed to every Decide call, so the expiry and day-count checks never
    ''' depend on the real clock.
    ''' </summary>
    Private Shared ReadOnly JstNow As New Date(2025, 6, 10, 9, 30, 0)

    <Fact>
    Public Sub FreshInstallIsRefusedWhenTheServerRefusesOrCannotBeReached()
        ' Decide takes the server's answer, the stored license settings and the current time. With
        ' nothing stored, a refusal is passed through with the server's own message.
        Dim refused = LicenseClient.Decide(New LicenseResponse With {.Message = "このライセンスキーは登録されていません。"}, New LicenseSettings(), JstNow)
        Assert.False(refused.Allowed)
        Assert.Equal("このライセンスキーは登録されていません。", refused.Message)
        ' Nothing stands for a server that could not be reached. With no stored grant the result
        ' is a refusal, and it still carries some message for the user.
        Dim offline = LicenseClient.Decide(Nothing, New LicenseSettings(), JstNow)
        Assert.False(offline.Allowed)
        Assert.NotEmpty(offline.Message)
    End Sub

    <Fact>
    Public Sub GrantIsStoredInTheSettingsFileAndUsedOfflineUntilARefusal()
        Dim file = IO.Path.GetTempFileName()
        Try
            Dim settings As New AppSettings()
            ' Decide records the grant in settings.License, so saving the settings and loading
            ' them back shows the grant in the file.
            Assert.True(LicenseClient.Decide(New LicenseResponse With {.Allowed = True, .Expires = New Date(2025, 12, 31)}, settings.License, JstNow).Allowed)
            SettingsStore.Save(settings, file)

            Dim stored = SettingsStore.Load(file).License
            ' Offline, the grant read back from the file is used: allowed, not a trial, with the
            ' server's expiry date.
            Dim offline = LicenseClient.Decide(Nothing, stored, JstNow)
            Assert.True(offline.Allowed)
            Assert.False(offline.IsTrial)
            Assert.Equal(New Date(2025, 12, 31), offline.Expires.Value)
            ' A refusal withdraws the stored grant.
            Assert.False(LicenseClient.Decide(New LicenseResponse(), stored, JstNow).Allowed)
            ' The refusal just above cleared the grant in stored, so going offline afterwards no
            ' longer falls back on it.
            Assert.False(LicenseClient.Decide(Nothing, stored, JstNow).Allowed)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub ExpiryRefusesFromTheNextDayAndTrialCountsItsDays()
        Dim settings As New LicenseSettings()
        ' An expiry of yesterday is refused at once. RemainingDays counts whole days from JstNow's
        ' date to the expiry, here -1.
        Dim expired = LicenseClient.Decide(New LicenseResponse With {.Allowed = True, .Expires = JstNow.Date.AddDays(-1)}, settings, JstNow)
        Assert.False(expired.Allowed)
        Assert.Equal(-1, expired.RemainingDays(JstNow))

        ' The same settings object is reused, so this five-day trial is what the offline checks
        ' below find stored; RemainingDays gives 5 for an expiry of JstNow plus five days.
        Dim trial = LicenseClient.Decide(New LicenseResponse With {.Allowed = True, .Trial = True, .Expires = JstNow.Date.AddDays(5)}, settings, JstNow)
        Assert.True(trial.Allowed)
        Assert.True(trial.IsTrial)
        Assert.Equal(5, trial.RemainingDays(JstNow))
        ' Offline, the stored trial holds through its last day only.
        Dim lastDay = LicenseClient.Decide(Nothing, settings, JstNow.AddDays(5))
        Assert.True(lastDay.Allowed)
        Assert.Equal(0, lastDay.RemainingDays(JstNow.AddDays(5)))
        ' Six days on is one day past the expiry: refused, but the stored trial flag is still
        ' reported.
        Dim afterwards = LicenseClient.Decide(Nothing, settings, JstNow.AddDays(6))
        Assert.False(afterwards.Allowed)
        Assert.True(afterwards.IsTrial)
    End Sub

    <Fact>
    Public Async Function CheckAsyncPostsTheIdKeyAndVersionAndReadsTheAnswer() As Task
        ' Loopback address that is never contacted; the canned handler answers every request.
        Const Url = "http://127.0.0.1/keirin/api/license.php"
        Dim sent As HttpRequestMessage = Nothing
        Dim body = ""
        ' status and reply are captured by the handler and read on each request, so changing them
        ' between calls changes the next answer.
        Dim status = HttpStatusCode.OK
        Dim reply = "{""allowed"": true, ""message"": ""ok"", ""trial"": true, ""expires"": ""2025-07-01""}"
        Using http As New HttpClient(New CannedHttpHandler(
            Function(request)
                sent = request
                ' Keeps the posted JSON so its hardwareId, key and version fields can be checked
                ' after the call.
                body = request.Content.ReadAsStringAsync().Result
                Return New HttpResponseMessage(status) With {.Content = New StringContent(reply)}
            End Function))
            ' A lambda, so that each Await sends a fresh request and gets the current reply.
            Dim check = Function() LicenseClient.CheckAsync(http, "abc123", "KEY-1", "1.2.3", CancellationToken.None, Url)

            Dim answer = Await check()
            Assert.Equal(HttpMethod.Post, sent.Method)
            Assert.Equal(Url, sent.RequestUri.ToString())
            Using json = JsonDocument.Parse(body)
                Assert.Equal("abc123", json.RootElement.GetProperty("hardwareId").GetString())
                Assert.Equal("KEY-1", json.RootElement.GetProperty("key").GetString())
                Assert.Equal("1.2.3", json.RootElement.GetProperty("version").GetString())
            End Using
            Assert.True(answer.Allowed)
            Assert.True(answer.Trial)
            Assert.Equal("ok", answer.Message)
            Assert.Equal(New Date(2025, 7, 1), answer.Expires.Value)

            ' JSON nulls come back as an empty Message and an Expires of Nothing.
            reply = "{""allowed"": false, ""message"": null, ""trial"": false, ""expires"": null}"
            answer = Await check()
            Assert.False(answer.Allowed)
            Assert.Equal("", answer.Message)
            Assert.Null(answer.Expires)

            reply = "null"
            ' A body of "null" and a body that is not JSON both end in a JsonException or a
            ' subclass of it.
            Await Assert.ThrowsAnyAsync(Of JsonException)(check)
            reply = "<html>"
            Await Assert.ThrowsAnyAsync(Of JsonException)(check)
            status = HttpStatusCode.InternalServerError
            ' A 500 status raises HttpRequestException before the body is read, even though the
            ' reply is still the non-JSON text.
            Await Assert.ThrowsAsync(Of HttpRequestException)(check)
        End Using
    End Function
End Class

''' <summary>A handler that answers each request through the test's own function.</summary>
Friend NotInheritable Class CannedHttpHandler
    Inherits HttpMessageHandler

    ''' <summary>
    ''' Supplied by the test; it builds the response for each request and can record what was sent.
    ''' </summary>
    Private ReadOnly _answer As Func(Of HttpRequestMessage, HttpResponseMessage)

    Public Sub New(answer As Func(Of HttpRequestMessage, HttpResponseMessage))
        _answer = answer
    End Sub

    Protected Overrides Function SendAsync(request As HttpRequestMessage, ct As CancellationToken) As Task(Of HttpResponseMessage)
        ' Wraps the synchronous answer in a completed task; the cancellation token is not looked
        ' at.
        Return Task.FromResult(_answer(request))
    End Function
End Class
