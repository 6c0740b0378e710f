Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports BrisaNix.Core.Models

Namespace Results

    ''' <summary>
    ''' 取得したレース結果。日ごとにメモリに持ち、フォルダに日ごとの JSON として保存する。
    ''' 取得は <see cref="ResultsCollector"/> が行う。
    ''' </summary>
    Public NotInheritable Class ResultsService
        Private ReadOnly _directory As String
        Private ReadOnly _gate As New Object()
        ''' <summary>
        ''' Lists stored here are never modified afterwards; Store puts a new list in their place.
        ''' </summary>
        Private ReadOnly _days As New Dictionary(Of Date, IReadOnlyList(Of RaceResult))

        ''' <summary>読み込み・取得・保存に失敗したときの知らせ（UI スレッド以外から届くことがある）。</summary>
        Public Event LoadFailed As EventHandler(Of String)

        Public Sub New(source As IResultsSource, directory As String)
            Me.Source = source
            _directory = directory
        End Sub

        ''' <summary>
        ''' Used by ResultsCollector to reach the results site; this class itself only keeps and
        ''' saves what it is given.
        ''' </summary>
        Friend ReadOnly Property Source As IResultsSource

        ''' <summary>その日の結果（場・レース番号の順）。払戻のない結果は「未確定」。</summary>
        Public Function GetResults(raceDate As Date) As IReadOnlyList(Of RaceResult)
            Dim failure As String = Nothing
            Dim list As IReadOnlyList(Of RaceResult) = Nothing
            SyncLock _gate
                ' Keyed by date part only, so any time on the same day finds the same entry; the
                ' file is read once per day per run.
                If Not _days.TryGetValue(raceDate.Date, list) Then
                    list = New List(Of RaceResult)()
                    Dim file = FilePath(raceDate)
                    Try
                        ' A missing file leaves the empty list; a file holding JSON null
                        ' deserializes to Nothing, handled below.
                        If IO.File.Exists(file) Then list = JsonSerializer.Deserialize(Of List(Of RaceResult))(IO.File.ReadAllText(file))
                    Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is UnauthorizedAccessException
                        failure = $"保存した結果を読めませんでした（{file}）: {ex.Message}"
                    End Try
                    ' A file that could not be read is cached as an empty list too, so it is not
                    ' read again during this run.
                    _days(raceDate.Date) = If(list, New List(Of RaceResult)())
                    list = _days(raceDate.Date)
                End If
            End SyncLock
            ' Raised outside the lock so a handler can call back into this class.
            If failure IsNot Nothing Then ReportFailure(failure)
            Return list
        End Function

        ''' <summary>結果を1件入れ替え（なければ足し）、その日のファイルに保存する。</summary>
        Friend Sub Store(result As RaceResult)
            Dim failure As String = Nothing
            Dim day = result.RaceDate.Date
            ' Called before taking the lock so the day's saved file is loaded first if this run
            ' has not seen it yet.
            Dim current = GetResults(day)
            SyncLock _gate
                ' A new list, so that a list already handed out never changes under its reader.
                Dim list = current.Where(Function(r) r.Race <> result.Race).Concat({result}).
                    OrderBy(Function(r) r.PlaceCode).ThenBy(Function(r) r.RaceNo).ToList()
                ' Each Store replaces the whole day's list in memory and rewrites the whole day's
                ' file.
                _days(day) = list
                Try
                    Directory.CreateDirectory(_directory)
                    ' Written inside the lock so two stores never write the same day's file at
                    ' once.
                    IO.File.WriteAllText(FilePath(day), JsonSerializer.Serialize(list))
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    failure = $"結果を保存できませんでした（{FilePath(day)}）: {ex.Message}"
                End Try
            End SyncLock
            If failure IsNot Nothing Then ReportFailure(failure)
        End Sub

        Friend Sub ReportFailure(message As String)
            RaiseEvent LoadFailed(Me, message)
        End Sub

        Private Function FilePath(day As Date) As String
            ' The invariant culture keeps the file name in Western digits and the Gregorian
            ' calendar whatever the user's locale.
            Return Path.Combine(_directory, $"results-{day.ToString("yyyyMMdd", CultureInfo.InvariantCulture)}.json")
        End Function
    End Class

End Namespace
