Imports System.Threading
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Settings

Public Class OddsMonitorPastRaceTests

    <Fact>
    Public Async Function ARaceChosenLongAfterItsDeadlineGetsItsFinalOddsOnce() As Task
        Dim day As New Date(2026, 12, 15)
        Dim clock As New ManualClock(day.AddHours(12))
        Dim site As New FakeKeirinSource(clock) With {.OddsState = OddsPageState.Final}
        site.Venues(day) = New List(Of Integer) From {22}
        site.Progress(22) = New VenueProgress With {.PlaceCode = 22, .RaceCount = 1}
        ' The deadline passed an hour and a half ago, longer than the monitor waits for final odds.
        site.AddRace(day, 22, 1, day.AddHours(10.5))
        Dim race As New RaceKey(day, 22, 1)
        Dim monitor As New OddsMonitor(site, clock, New MonitorSettings())
        monitor.Start(day)
        OddsMonitorTests.WaitFor(Function() monitor.IsInitialLoadComplete, "initial load")

        ' Chosen on the screen (e.g. from the results window), it is read although long closed, and only once.
        monitor.FocusRace = race
        OddsMonitorTests.WaitFor(Function() monitor.History.Latest(race, BetType.Trifecta) IsNot Nothing, "final odds")
        clock.Advance(TimeSpan.FromMinutes(1))
        Thread.Sleep(500)
        Assert.Equal(1, site.Count($"odds:{race}:Trifecta"))
        Await monitor.StopAsync()
    End Function

End Class
