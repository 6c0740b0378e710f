Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Purchase
Imports BrisaNix.Core.Results

Public Class ResultsTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "brisanix-results-" & Guid.NewGuid().ToString("N"))
    Private Shared ReadOnly Day As New Date(2025, 3, 1)
    ''' <summary>
    ''' Three races on Day, each answered differently by FakeSource.
    ''' </summary>
    Private Shared ReadOnly Settled As New RaceKey(Day, 22, 5)
    Private Shared ReadOnly NotFinal As New RaceKey(Day, 22, 6)
    Private Shared ReadOnly Rough As New RaceKey(Day, 22, 7)

    ''' <summary>Settled has a full result, NotFinal none yet, Rough payouts without finishers.</summary>
    Private NotInheritable Class FakeSource
        Implements IResultsSource
        ''' <summary>
        ''' Detail calls per race.
        ''' </summary>
        Public ReadOnly Calls As New ConcurrentDictionary(Of RaceKey, Integer)
        Public FailList As Boolean

        Public Function GetFinishedRacesAsync(raceDate As Date, ct As CancellationToken) As Task(Of IReadOnlyList(Of RaceResult)) Implements IResultsSource.GetFinishedRacesAsync
            If FailList Then Throw New IOException("一覧を取れません")
            ' The list gives keys only; payouts come from GetRaceResultAsync.
            Return Task.FromResult(Of IReadOnlyList(Of RaceResult))(
                {Settled, NotFinal, Rough}.Select(Function(k) New RaceResult With {.RaceDate = k.RaceDate, .PlaceCode = k.PlaceCode, .RaceNo = k.RaceNo}).ToList())
        End Function

        Public Function GetRaceResultAsync(race As RaceKey, ct As CancellationToken) As Task(Of RaceResult) Implements IResultsSource.GetRaceResultAsync
            Calls.AddOrUpdate(race, 1, Function(k, n) n + 1)
            ' Nothing stands for a race with no result yet.
            If race = NotFinal Then Return Task.FromResult(Of RaceResult)(Nothing)
            ' Only Settled is detailed; Rough gets the same payouts but no finisher.
            Dim r As New RaceResult With {.RaceDate = race.RaceDate, .PlaceCode = race.PlaceCode, .RaceNo = race.RaceNo, .IsDetailed = race = Settled}
            r.Payouts.Add(New PayoutEntry With {.BetType = BetType.Trifecta, .Combination = "1-2-3", .PayoutYen = 12340})
            r.Payouts.Add(New PayoutEntry With {.BetType = BetType.Wide, .Combination = "1=2", .PayoutYen = 250})
            r.Payouts.Add(New PayoutEntry With {.BetType = BetType.Wide, .Combination = "1=3", .PayoutYen = 400})
            If race = Settled Then r.Finishers.Add(New FinisherEntry With {.Position = "1", .Car = 1})
            Return Task.FromResult(r)
        End Function
    End Class

    Private Shared Async Function WaitFor(condition As Func(Of Boolean)) As Task
        ' Up to 500 checks 20 ms apart, about 10 seconds, then a last check that fails the test.
        For i = 1 To 500
            If condition() Then Return
            Await Task.Delay(20)
        Next
        Assert.True(condition(), "timed out")
    End Function

    Private Shared Function Entry(bt As BetType, unitYen As Integer, status As LedgerStatus, ParamArray combos As String()) As LedgerEntry
        ' Entries are always for Settled, keyed by its text form.
        Return New LedgerEntry With {.Race = Settled.ToString(), .BetType = bt, .UnitYen = unitYen, .Status = status, .Combinations = combos.ToList()}
    End Function

    <Fact>
    Public Async Function CollectedResultIsKeptAndJudgesLedgerEntries() As Task
        Dim source As New FakeSource()
        Dim results As New ResultsService(source, _dir)
        Dim collector As New ResultsCollector(results, New ManualClock(Day.AddHours(12)))
        collector.Start(Day)
        ' Only the two races with results are kept; NotFinal is not.
        Await WaitFor(Function() results.GetResults(Day).Count = 2)
        Await collector.StopAsync()

        ' A new service on the same folder reads the saved file.
        Dim back = New ResultsService(source, _dir).GetResults(Day)
        Assert.Equal({Settled, Rough}, back.Select(Function(r) r.Race))
        Dim result = back(0)
        Assert.True(result.IsDetailed)
        ' The payout is 12,340 per 100 yen; a 500-yen unit is 5 units: 12,340 × 5 = 61,700; 1-3-2
        ' misses.
        Assert.Equal({"3連単 1-2-3 61,700円"}, Judger.JudgeEntry(Entry(BetType.Trifecta, 500, LedgerStatus.Prepared, "1-3-2", "1-2-3"), result))
        ' At 100 yen the payouts are as stored; 2=3 has no payout.
        Assert.Equal({"ワイド 1=2 250円", "ワイド 1=3 400円"}, Judger.JudgeEntry(Entry(BetType.Wide, 100, LedgerStatus.Confirmed, "1=2", "1=3", "2=3"), result))
        ' No Trio payout exists, so nothing hits.
        Assert.Empty(Judger.JudgeEntry(Entry(BetType.Trio, 100, LedgerStatus.Confirmed, "1=2=3"), result))
        ' What was never bought wins nothing.
        Assert.Empty(Judger.JudgeEntry(Entry(BetType.Trifecta, 100, LedgerStatus.Failed, "1-2-3"), result))
        ' DryRun entries also win nothing.
        Assert.Empty(Judger.JudgeEntry(Entry(BetType.Trifecta, 100, LedgerStatus.DryRun, "1-2-3"), result))
    End Function

    <Fact>
    Public Async Function CollectorFetchesOnlyWhatIsNotSettled() As Task
        Dim source As New FakeSource()
        Dim results As New ResultsService(source, _dir)
        Dim failures As New ConcurrentQueue(Of String)
        AddHandler results.LoadFailed, Sub(s, m) failures.Enqueue(m)
        Dim collector As New ResultsCollector(results, New ManualClock(Day.AddHours(12)))
        collector.Start(Day)
        Await WaitFor(Function() source.Calls.ContainsKey(Rough))
        ' Two refresh requests; the wait below only needs a second call for Rough.
        collector.RequestRefresh()
        collector.RequestRefresh()
        Await WaitFor(Function() source.Calls(Rough) >= 2)
        ' Stored with payouts and finishers: not asked again. Not final, or not detailed: asked again.
        Assert.Equal(1, source.Calls(Settled))
        ' NotFinal returned nothing, so each pass asks again.
        Assert.True(source.Calls(NotFinal) >= 2)
        source.FailList = True
        ' The next pass fails on the list; the error is reported through LoadFailed rather than
        ' thrown.
        collector.RequestRefresh()
        Await WaitFor(Function() failures.Count > 0)
        Await collector.StopAsync()
        Assert.Contains("一覧を取れません", failures.First())
    End Function

    <Fact>
    Public Sub UnreadableResultFileIsReported()
        Directory.CreateDirectory(_dir)
        ' Malformed text in the file the service reads for this day's results.
        File.WriteAllText(Path.Combine(_dir, "results-20250301.json"), "{broken")
        Dim results As New ResultsService(New FakeSource(), _dir)
        Dim failures As New List(Of String)
        AddHandler results.LoadFailed, Sub(s, m) failures.Add(m)
        ' An unreadable file gives an empty list and one LoadFailed report.
        Assert.Empty(results.GetResults(Day))
        Assert.Single(failures)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub
End Class
