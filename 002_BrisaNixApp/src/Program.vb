' Starts the application. It allows only one running instance through a named mutex, cleans update
' leftovers, and configures WinForms along with crash handlers. It then runs MainForm only if the
' licence check passes. After the mutex is released and disposed, it can launch the updated app.
' Crash handlers write the exception text to a timestamped file under the settings crash folder,
' and two of them also show a dialog with that file's path.
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Updates

Friend Module Program

    ''' <summary>終了後に更新済みのアプリを起動する場合に True にします。</summary>
    Friend Property RestartAfterUpdate As Boolean

    <STAThread>
    Friend Sub Main(args As String())
        ' This runs before the mutex is tried, so whatever it waits for happens before the
        ' single-instance check can reject this launch.
        UpdateInstaller.WaitForPreviousInstance(args)
        ' ミューテックス名はインストール先に関係なく一意なので、他のインストール先のインスタンスとの二重起動も防ぐ。
        Using mutex As New System.Threading.Mutex(False, "Local\BrisaNix_SingleInstance_v1")
            ' WaitOne(0) returns at once, and False means another process holds the mutex.
            If Not mutex.WaitOne(0) Then
                MessageBox.Show($"{ProductInfo.ProductName} はすでに起動しています。", ProductInfo.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' Cleanup runs only after this process owns the mutex, so it never runs while another
            ' instance is active.
            UpdateInstaller.CleanupLeftovers(AppUpdate.AppDirectory, AppUpdate.DownloadDirectory)
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            ' UI スレッドの例外は ThreadException で受け取る。
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
            ' イベントハンドラ中の例外が、アプリ全体を落とさないようにする。
            AddHandler Application.ThreadException, Sub(s, e) ReportCrash(e.Exception, True)
            ' The exception object may not be an Exception, so TryCast can give Nothing;
            ' ReportCrash tolerates that through ex?.Message.
            AddHandler AppDomain.CurrentDomain.UnhandledException, Sub(s, e) ReportCrash(TryCast(e.ExceptionObject, Exception), False)
            ' 観測されない Task 例外が既定で終了プロセスを引き起こさないようにする。
            AddHandler TaskScheduler.UnobservedTaskException, Sub(s, e)
                                                                  ' Unobserved task exceptions are only logged, with
                                                                  ' no dialog.
                                                                  WriteCrashLog(e.Exception)
                                                                  e.SetObserved()
                                                              End Sub
            ' ライセンスが必須状態なら、起動時に検証済みでなければ認証ウィンドウを出す。未認証ならアプリは起動しない。
            If LicenseManager.EnsureAtStartup() Then Application.Run(New MainForm())
            ' The mutex is released before StartUpdatedApp, so the launched process can acquire
            ' it.
            mutex.ReleaseMutex()
        End Using
        If RestartAfterUpdate Then AppUpdate.StartUpdatedApp()
    End Sub

    ''' <summary>
    ''' The log is written first so its path can appear in the message.
    ''' </summary>
    Private Sub ReportCrash(ex As Exception, canContinue As Boolean)
        Dim path = WriteCrashLog(ex)
        MessageBox.Show(
            "予期しないエラーが発生しました。" & Environment.NewLine & ex?.Message & Environment.NewLine & Environment.NewLine &
            "詳細: " & path &
            If(canContinue, "", Environment.NewLine & "アプリを終了します。"),
            ProductInfo.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Function WriteCrashLog(ex As Exception) As String
        Try
            Dim dir = AppPaths.EnsureDir(IO.Path.Combine(AppPaths.SettingsDirectory, "crash"))
            ' The name has one-second resolution, so two crashes in the same second overwrite one
            ' file.
            Dim path = IO.Path.Combine(dir, $"crash_{DateTime.Now:yyyyMMdd_HHmmss}.txt")
            IO.File.WriteAllText(path, ex?.ToString())
            Return path
        Catch ex2 As Exception When TypeOf ex2 Is IO.IOException OrElse TypeOf ex2 Is UnauthorizedAccessException
            Return "(書き込めませんでした)"
        End Try
    End Function

End Module
