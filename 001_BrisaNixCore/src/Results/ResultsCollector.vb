Imports System.Threading
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Models

Namespace Results

    ''' <summary>
    ''' その日の終わったレースを定期的に尋ね、まだ払戻がない・着順が未取得の結果を取りに行き、
    ''' <see cref="ResultsService"/> に入れる。
    ''' </summary>
    Public NotInheritable Class ResultsCollector
        ''' <summary>当日の見直しの間隔。</summary>
        Private Shared ReadOnly Interval As TimeSpan = TimeSpan.FromMinutes(5)

        Private ReadOnly _results As ResultsService
        Private ReadOnly _clock As IClock
        ''' <summary>
        ''' Count is at most 1, so any number of RequestRefresh calls made before the loop waits add
        ''' up to a single extra pass.
        ''' </summary>
        Private ReadOnly _wake As New SemaphoreSlim(0, 1)
        Private _cts As CancellationTokenSource
        ''' <summary>
        ''' Starts as a completed task so StopAsync before any Start returns at once.
        ''' </summary>
        Private _loop As Task = Task.CompletedTask

        Public Sub New(results As ResultsService, clock As IClock)
            _results = results
            _clock = clock
        End Sub

        ''' <summary>その日の取得を始める（動いていれば、それを止めて始め直す）。</summary>
        Public Sub Start(day As Date)
            ' The previous loop is only cancelled, not awaited; StopAsync later waits only for the
            ' loop started here.
            _cts?.Cancel()
            _cts = New CancellationTokenSource()
            Dim ct = _cts.Token
            ' Only the date part of the day is used, both for the results lookup and for the
            ' past-day check.
            _loop = Task.Run(Function() RunAsync(day.Date, ct))
        End Sub

        ''' <summary>取得を止め、終わるのを待つ。</summary>
        Public Async Function StopAsync() As Task
            _cts?.Cancel()
            Try
                ' Cancellation ends the loop with OperationCanceledException, which is swallowed;
                ' any other exception from the loop reaches the caller.
                Await _loop
            Catch ex As OperationCanceledException
            End Try
        End Function

        ''' <summary>待たずにすぐ見直す（何度呼んでも1回にまとまる）。</summary>
        Public Sub RequestRefresh()
            Try
                ' Release throws SemaphoreFullException when a wake is already pending; it is
                ' ignored because that pending wake already covers this call.
                _wake.Release()
            Catch ex As SemaphoreFullException
            End Try
        End Sub

        Private Async Function RunAsync(day As Date, ct As CancellationToken) As Task
            While Not ct.IsCancellationRequested
                Dim settled = Await PassAsync(day, ct)
                ' A past day whose results are all in no longer changes, so it is looked at again only on request.
                Dim wait = If(settled AndAlso day < _clock.Now.Date, Timeout.InfiniteTimeSpan, Interval)
                ' With an infinite wait only RequestRefresh or cancellation resumes the loop;
                ' today's date never counts as past, so today is re-checked every five minutes
                ' even when settled.
                Await _wake.WaitAsync(wait, ct)
            End While
        End Function

        ''' <summary>1回の見直し。終わったレースの結果がすべて揃っていれば True。</summary>
        Private Async Function PassAsync(day As Date, ct As CancellationToken) As Task(Of Boolean)
            Dim finished As IReadOnlyList(Of RaceResult)
            Try
                ' The filter lets an exception during cancellation pass on, which ends the loop
                ' instead of reporting a failure.
                finished = Await _results.Source.GetFinishedRacesAsync(day, ct)
            Catch ex As Exception When Not ct.IsCancellationRequested
                _results.ReportFailure($"終わったレースの一覧: {ex.Message}")
                Return False
            End Try
            Dim settled = True
            ' Distinct means a race listed more than once is fetched once per pass.
            For Each race In finished.Select(Function(r) r.Race).Distinct()
                ' The first lookup of the day loads that day's saved file, so races fetched in an
                ' earlier run are skipped here.
                Dim stored = _results.GetResults(day).FirstOrDefault(Function(r) r.Race = race)
                ' A race is skipped only when it already has payouts and detailed placings;
                ' anything less is fetched again.
                If stored IsNot Nothing AndAlso stored.Payouts.Count > 0 AndAlso stored.IsDetailed Then Continue For
                Try
                    Dim result = Await _results.Source.GetRaceResultAsync(race, ct)
                    ' Nothing means not final yet; it is asked again on the next pass.
                    If result IsNot Nothing Then _results.Store(result)
                    ' A single race still missing payouts or placings keeps the pass unsettled;
                    ' races skipped above leave it unchanged.
                    settled = settled AndAlso result IsNot Nothing AndAlso result.Payouts.Count > 0 AndAlso result.IsDetailed
                Catch ex As Exception When Not ct.IsCancellationRequested
                    _results.ReportFailure($"{race.DisplayName}: {ex.Message}")
                    settled = False
                End Try
            Next
            Return settled
        End Function
    End Class

End Namespace
