Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Security.Cryptography

Namespace Updates
    ''' <summary>更新 zip の検証と適用。</summary>
    Public NotInheritable Class UpdateInstaller
        ''' <summary>更新後のアプリを起動するときの引数（続けて旧プロセスの pid）。</summary>
        Public Const RestartArgument As String = "--after-update"

        ''' <summary>ダウンロードした zip のファイル名。</summary>
        Private Const ZipFileName As String = "update.zip"

        ''' <summary>
        ''' Private so the class serves only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>64桁の16進（SHA-256 の表記）か。</summary>
        Public Shared Function IsSha256Hex(text As String) As Boolean
            ' Exactly 64 characters, each a digit or a letter a–f in either case.
            Return text IsNot Nothing AndAlso text.Length = 64 AndAlso
                   text.All(Function(c) (c >= "0"c AndAlso c <= "9"c) OrElse (c >= "a"c AndAlso c <= "f"c) OrElse (c >= "A"c AndAlso c <= "F"c))
        End Function

        ''' <summary>
        ''' 更新 zip をダウンロードし、SHA-256 を確かめてから appDirectory に上書きする。
        ''' 置き換えるファイルは先に "*.old" へ名前を変える（実行中の exe も名前は変えられる）。
        ''' ハッシュが合わなければ InvalidDataException で、何も適用しない。
        ''' </summary>
        Public Shared Async Function InstallAsync(http As HttpClient, manifest As UpdateManifest, appDirectory As String,
                                                  downloadDirectory As String, progress As IProgress(Of UpdateStage),
                                                  ct As Threading.CancellationToken) As Task
            ' Progress may be Nothing, in which case no stages are reported.
            progress?.Report(UpdateStage.Downloading)
            Directory.CreateDirectory(downloadDirectory)
            ' The same name each time; File.Create below overwrites any earlier download.
            Dim zipPath = Path.Combine(downloadDirectory, ZipFileName)
            ' The body is streamed to disk as it arrives instead of being buffered whole in
            ' memory.
            Using response = Await http.GetAsync(manifest.UpdateZipUrl, HttpCompletionOption.ResponseHeadersRead, ct).ConfigureAwait(False)
                ' A non-success status throws here, before the zip file is created.
                response.EnsureSuccessStatusCode()
                Using source = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False),
                      target = File.Create(zipPath)
                    ' Cancellation can stop the copy midway and leave a partial zip, which
                    ' CleanupLeftovers deletes later.
                    Await source.CopyToAsync(target, 81920, ct).ConfigureAwait(False)
                End Using
            End Using

            progress?.Report(UpdateStage.Verifying)
            Dim hash As String
            Using sha = SHA256.Create(), stream = File.OpenRead(zipPath)
                ' BitConverter writes upper-case pairs joined by dashes; the dashes are removed
                ' and the comparison below ignores case, so a lower-case manifest hash also
                ' matches.
                hash = BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", "")
            End Using
            ' The check comes before anything in appDirectory is touched; a manifest hash that is
            ' Nothing never matches.
            If Not String.Equals(hash, manifest.UpdateZipSha256, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("更新ファイルの SHA-256 が更新マニフェストと一致しません。")
            End If

            progress?.Report(UpdateStage.Applying)
            ' An exception partway through the loop stops it with the entries before it already
            ' replaced.
            Using zip = ZipFile.OpenRead(zipPath)
                For Each entry In zip.Entries
                    ' Folder entries have an empty Name; their folders are made with the files.
                    If entry.Name = "" Then Continue For
                    ' Entry paths are taken relative to the app folder, so the zip's folder layout
                    ' is reproduced there.
                    Dim target = Path.Combine(appDirectory, entry.FullName)
                    If File.Exists(target) Then
                        ' A ".old" the last cleanup could not delete yet is replaced.
                        If File.Exists(target & ".old") Then File.Delete(target & ".old")
                        File.Move(target, target & ".old")
                    End If
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    ' ExtractToFile does not overwrite, which is why an existing target was
                    ' renamed out of the way above.
                    entry.ExtractToFile(target)
                Next
            End Using
        End Function

        ''' <summary>
        ''' 更新後に起動されたとき（args に RestartArgument と pid）、旧プロセスの終了を最大30秒待つ。
        ''' それ以外はすぐ戻る。
        ''' </summary>
        Public Shared Sub WaitForPreviousInstance(args As String())
            ' Only an exact match of the argument counts, and the pid must be the very next
            ' argument.
            Dim i = Array.IndexOf(args, RestartArgument)
            Dim pid As Integer
            ' For arguments "--after-update 1234" i is 0 and pid is 1234; a missing or non-numeric
            ' pid returns at once.
            If i < 0 OrElse i + 1 >= args.Length OrElse Not Integer.TryParse(args(i + 1), pid) Then Return
            Try
                ' GetProcessById throws ArgumentException when no process has that id.
                Using previous = Diagnostics.Process.GetProcessById(pid)
                    ' Returns after 30 seconds even if the old process is still running.
                    previous.WaitForExit(30000)
                End Using
            Catch ex As ArgumentException
                ' The old process has already ended.
            End Try
        End Sub

        ''' <summary>
        ''' 前回の更新の残り（appDirectory 以下の "*.old" と、ダウンロードした zip）を消す。
        ''' まだ消せないファイルは次回に残す。
        ''' </summary>
        Public Shared Sub CleanupLeftovers(appDirectory As String, downloadDirectory As String)
            Dim leftovers As New List(Of String)
            ' ".old" files are searched in every subfolder, while zips only at the top of the
            ' download folder.
            If Directory.Exists(appDirectory) Then leftovers.AddRange(Directory.GetFiles(appDirectory, "*.old", SearchOption.AllDirectories))
            If Directory.Exists(downloadDirectory) Then leftovers.AddRange(Directory.GetFiles(downloadDirectory, "*.zip"))
            For Each leftover In leftovers
                Try
                    ' A file still locked, for example a renamed exe still running, throws and is
                    ' left for the next cleanup.
                    File.Delete(leftover)
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
            Next
        End Sub
    End Class
End Namespace
