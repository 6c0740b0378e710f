Imports System.IO
Imports System.Text.Json
Imports BrisaNix.Core.Infrastructure

Namespace Settings

    ''' <summary>設定ファイル（settings.json）の読み書き。</summary>
    Public Module SettingsStore

        Public Const FileName As String = "settings.json"

        ''' <summary>
        ''' Shared by reading and writing; indenting only affects how the written file looks.
        ''' </summary>
        Private ReadOnly Options As New JsonSerializerOptions With {.WriteIndented = True}

        Private Function PathOf(path As String) As String
            ' A Nothing or empty path means settings.json in the settings folder.
            Return If(String.IsNullOrEmpty(path), IO.Path.Combine(AppPaths.SettingsDirectory, FileName), path)
        End Function

        ''' <summary>設定を読む。ファイルがない・読めないときは既定値。</summary>
        Public Function Load(path As String) As AppSettings
            Dim file = PathOf(path)
            Try
                ' A missing file gives defaults without creating the file.
                If Not IO.File.Exists(file) Then Return New AppSettings()
                Dim loaded = JsonSerializer.Deserialize(Of AppSettings)(IO.File.ReadAllText(file), Options)
                ' A file holding JSON null deserializes to Nothing.
                If loaded Is Nothing Then Return New AppSettings()
                ' A section written as null in the file falls back to its defaults.
                If loaded.Monitor Is Nothing Then loaded.Monitor = New MonitorSettings()
                If loaded.Ui Is Nothing Then loaded.Ui = New UiSettings()
                If loaded.Movers Is Nothing Then loaded.Movers = New MoverSettings()
                If loaded.Purchase Is Nothing Then loaded.Purchase = New PurchaseSettings()
                If loaded.License Is Nothing Then loaded.License = New LicenseSettings()
                ' A null venue set would otherwise make the venue filter see Nothing.
                If loaded.Monitor.EnabledVenues Is Nothing Then loaded.Monitor.EnabledVenues = New HashSet(Of Integer)()
                ' A blank log folder is replaced by the default one rather than left empty.
                If String.IsNullOrWhiteSpace(loaded.LogDirectory) Then loaded.LogDirectory = New AppSettings().LogDirectory
                If loaded.Ui.WindowBounds Is Nothing Then loaded.Ui.WindowBounds = ""
                If loaded.License.Key Is Nothing Then loaded.License.Key = ""
                Return loaded
            Catch ex As JsonException
                Return New AppSettings()
            Catch ex As IOException
                Return New AppSettings()
            Catch ex As UnauthorizedAccessException
                Return New AppSettings()
            End Try
        End Function

        ''' <summary>設定を書く（一時ファイルに書いてから置き換える）。失敗は IOException / UnauthorizedAccessException。</summary>
        Public Sub Save(settings As AppSettings, path As String)
            Dim file = PathOf(path)
            Dim dir = IO.Path.GetDirectoryName(file)
            ' An empty directory name means a bare file name, written relative to the current
            ' directory.
            If Not String.IsNullOrEmpty(dir) Then Directory.CreateDirectory(dir)
            Dim tmp = file & ".tmp"
            ' The full content goes to the .tmp file first, so a failed write leaves the existing
            ' settings file as it was.
            IO.File.WriteAllText(tmp, JsonSerializer.Serialize(settings, Options))
            ' File.Move with two arguments does not overwrite, so the old file is removed first;
            ' until the move ends only the .tmp copy exists.
            If IO.File.Exists(file) Then IO.File.Delete(file)
            IO.File.Move(tmp, file)
        End Sub

    End Module

End Namespace
