Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports System.Threading
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Updates

''' <summary>新しいバージョンの確認と更新、更新後の再起動。</summary>
Friend Module AppUpdate

    ''' <summary>このアプリ（実行ファイル）のバージョン。</summary>
    Friend ReadOnly Property CurrentVersion As Version = GetType(AppUpdate).Assembly.GetName().Version

    ''' <summary>アプリを置いたフォルダ（更新で上書きする先）。</summary>
    Friend ReadOnly Property AppDirectory As String
        Get
            ' This is the folder of the assembly that holds this module, and OnShown passes it to
            ' InstallAsync as the target to overwrite.
            Return Path.GetDirectoryName(GetType(AppUpdate).Assembly.Location)
        End Get
    End Property

    ''' <summary>更新 zip を落とすフォルダ。</summary>
    Friend ReadOnly Property DownloadDirectory As String
        Get
            ' The Updates subfolder of the settings folder is passed through EnsureDir on every
            ' read, and that result is returned.
            Return AppPaths.EnsureDir(Path.Combine(AppPaths.SettingsDirectory, "Updates"))
        End Get
    End Property

    ''' <summary>画面下に出す、バージョンとライセンスの状態。</summary>
    Friend Function VersionText(now As Date) As String
        Return $"バージョン {AppVersion.ToDisplay(CurrentVersion)}　{LicenseManager.StatusText(now)}"
    End Function

    ''' <summary>更新マニフェストを取りに行き、今のバージョンと比べる。失敗は例外で返す。</summary>
    Friend Async Function CheckAsync(ct As CancellationToken) As Task(Of UpdateCheckResult)
        ' A new client is created for each check. When the 15-second timeout runs out, HttpClient
        ' throws TaskCanceledException, which derives from OperationCanceledException, so
        ' IsCheckFailure counts it as a failed check.
        Using http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(15)}
            ' The await is inside Using, so the client is disposed only after the check has
            ' finished or thrown.
            Return Await UpdateChecker.CheckAsync(http, CurrentVersion, ct)
        End Using
    End Function

    ''' <summary>確認の失敗として扱う例外か（通信・時間切れ・マニフェストの形式）。それ以外は不具合として上に出す。</summary>
    Friend Function IsCheckFailure(ex As Exception) As Boolean
        ' Only these five exception types count as check failures. Callers use this in a When
        ' filter, so any other exception propagates. UpdateManifest.Parse reports a null document
        ' as a JsonException, which lands here.
        Return TypeOf ex Is HttpRequestException OrElse TypeOf ex Is OperationCanceledException OrElse
               TypeOf ex Is IOException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is FormatException
    End Function

    ''' <summary>
    ''' 新しいバージョンを案内する。自動で更新できるなら、了解を得てダウンロード・確認・適用し、
    ''' 適用できたら True（再起動する）。自動で更新できなければ入手先を伝えて False。
    ''' </summary>
    Friend Function OfferAndInstall(owner As IWin32Window, result As UpdateCheckResult) As Boolean
        ' When there is no result or no newer version, nothing is shown and False is returned.
        If result Is Nothing OrElse Not result.IsNewer Then Return False
        Dim latest = AppVersion.ToDisplay(result.LatestVersion)
        Dim current = AppVersion.ToDisplay(result.CurrentVersion)
        ' When the update cannot be applied automatically, only an information box with the home
        ' page is shown. Nothing is downloaded.
        If Not result.CanAutoUpdate Then
            MessageBox.Show(owner, $"新しいバージョン {latest} が公開されています（今のバージョン: {current}）。" & Environment.NewLine &
                "このバージョンからは自動で更新できません。次のページから入手してください。" & Environment.NewLine & ProductInfo.HomePageUrl,
                ProductInfo.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        ' Any answer but Yes, including closing the box, returns False before anything is
        ' downloaded.
        If MessageBox.Show(owner, $"新しいバージョン {latest} に更新しますか？（今のバージョン: {current}）" & Environment.NewLine &
                "更新が終わると、アプリを再起動します。",
                ProductInfo.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return False
        ' ShowDialog blocks until the form closes itself after InstallAsync ends. Failure then
        ' tells success from failure.
        Using progress As New InstallProgressForm(result.Manifest)
            progress.ShowDialog(owner)
            ' On success this only returns True; launching the new copy is the separate
            ' StartUpdatedApp step.
            If progress.Failure Is Nothing Then Return True
            MessageBox.Show(owner, "更新できませんでした。" & Environment.NewLine & progress.Failure.Message,
                ProductInfo.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Using
    End Function

    ''' <summary>更新したアプリを起動する。新しいアプリは、このプロセスが終わるのを待ってから始まる。</summary>
    Friend Sub StartUpdatedApp()
        ' The arguments are RestartArgument followed by this process's id. UseShellExecute False
        ' starts the assembly file directly, with AppDirectory as its working folder.
        Process.Start(New ProcessStartInfo(GetType(AppUpdate).Assembly.Location,
            $"{UpdateInstaller.RestartArgument} {Process.GetCurrentProcess().Id}") With {
            .UseShellExecute = False, .WorkingDirectory = AppDirectory})
    End Sub

    ''' <summary>更新の進み具合を出す小さな画面。表示されると更新を始め、終われば閉じる。</summary>
    Private NotInheritable Class InstallProgressForm : Inherits Form

        Private ReadOnly _manifest As UpdateManifest
        Private ReadOnly _stage As New Label()
        ''' <summary>
        ''' This is True only between the start and the end of the install. OnFormClosing reads it
        ''' to refuse closing.
        ''' </summary>
        Private _running As Boolean

        ''' <summary>更新できなかったときの例外。できたら Nothing。</summary>
        Public Property Failure As Exception

        Public Sub New(manifest As UpdateManifest)
            _manifest = manifest
            Text = ProductInfo.ProductName
            Theme.StyleForm(Me)
            FormBorderStyle = FormBorderStyle.FixedDialog
            ' With no control box the window has no close button. Alt+F4 still goes through
            ' OnFormClosing, which refuses while the install runs.
            ControlBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(380, 90)
            _stage.SetBounds(16, 14, 348, 24)
            _stage.Text = "更新を始めています…"
            Controls.Add(_stage)
            ' A marquee bar is used because only stages are reported, not a percentage.
            Controls.Add(New ProgressBar() With {.Style = ProgressBarStyle.Marquee, .Bounds = New Rectangle(16, 48, 348, 18)})
        End Sub

        ''' <summary>
        ''' The override is an Async Sub, so every exception from the install is caught inside it
        ''' rather than escaping a method that has no task to observe.
        ''' </summary>
        Protected Overrides Async Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            _running = True
            ' Progress(Of T) created on the UI thread posts each report back to that thread, so
            ' the callback can set the label text directly.
            Dim report As New Progress(Of UpdateStage)(Sub(stage) _stage.Text = StageText(stage))
            Try
                Using http As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(10)}
                    ' CancellationToken.None means the install cannot be cancelled. The 10-minute
                    ' timeout bounds each request made through this client.
                    Await UpdateInstaller.InstallAsync(http, _manifest, AppDirectory, DownloadDirectory, report, CancellationToken.None)
                End Using
            Catch ex As Exception
                ' Whatever stopped the update is shown to the user, and the app keeps running.
                Failure = ex
            End Try
            ' This must be cleared before Close. Otherwise OnFormClosing cancels the close and
            ' ShowDialog in OfferAndInstall never returns.
            _running = False
            Close()
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Closing mid-install would restart the app over half-written files.
            If _running Then e.Cancel = True
            MyBase.OnFormClosing(e)
        End Sub

        ''' <summary>
        ''' Any stage other than Downloading or Verifying, including values added later, shows the
        ''' "applying" text.
        ''' </summary>
        Private Shared Function StageText(stage As UpdateStage) As String
            Select Case stage
                Case UpdateStage.Downloading : Return "新しいバージョンをダウンロードしています…"
                Case UpdateStage.Verifying : Return "ダウンロードしたファイルを確かめています…"
                Case Else : Return "更新を適用しています…"
            End Select
        End Function
    End Class

End Module
