Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring

''' <summary>
''' Tests the server clock offset estimate and the choice of races to follow live.
''' </summary>
Public Class ClockAndFollowTests
    <Fact>
    Public Sub ServerClockKeepsLowestLatencyOffset()
        Dim clock As New ServerClock()
        Dim sent = New Date(2026, 12, 15, 1, 0, 0, DateTimeKind.Utc)
        Dim server = New DateTimeOffset(2026, 12, 15, 10, 0, 5, TimeSpan.FromHours(9))

        ' 日付なし・負の遅延・30秒を超える遅延は捨てる
        clock.Observe(Nothing, sent, sent.AddMilliseconds(10))
        clock.Observe(server, sent, sent.AddMilliseconds(-1))
        clock.Observe(server, sent, sent.AddSeconds(31))
        ' A negative round trip and one over 30 seconds are rejected like the missing date, so the
        ' clock stays unsynced at zero.
        Assert.False(clock.IsSynced)
        Assert.Equal(TimeSpan.Zero, clock.Offset)

        ' オフセット = サーバー時刻 + 0.5秒 − 受信時刻
        clock.Observe(server, sent, sent.AddMilliseconds(100))
        ' Server 10:00:05+09:00 is 01:00:05 UTC; adding 0.5 s and subtracting the reply at
        ' 01:00:00.100 gives 5.4 s.
        Assert.True(clock.IsSynced)
        Assert.Equal(TimeSpan.FromMilliseconds(5400), clock.Offset)
        ' A 300 ms round trip is slower than the 100 ms one held, so nothing changes; the 40 ms
        ' sample then wins with 01:00:07.5 − 01:00:00.040 = 7.46 s.
        clock.Observe(server.AddSeconds(1), sent, sent.AddMilliseconds(300))
        Assert.Equal(TimeSpan.FromMilliseconds(5400), clock.Offset)
        clock.Observe(server.AddSeconds(2), sent, sent.AddMilliseconds(40))
        Assert.Equal(TimeSpan.FromMilliseconds(7460), clock.Offset)

        ' 最近20件から外れた最良の値は使われなくなる
        For i = 1 To 20
            clock.Observe(server, sent, sent.AddMilliseconds(200))
        Next
        ' Twenty 200 ms samples push the 40 ms one out of the window, and the best left gives
        ' 01:00:05.5 − 01:00:00.200 = 5.3 s.
        Assert.Equal(TimeSpan.FromMilliseconds(5300), clock.Offset)

        ' 今の時刻は UTC + オフセット + 9時間（種類は Unspecified）
        Dim expected = Date.UtcNow.AddMilliseconds(5300).AddHours(9)
        Dim now = clock.Now
        Assert.Equal(DateTimeKind.Unspecified, now.Kind)
        ' The one-second tolerance covers the gap between the two readings of the current time.
        Assert.InRange((now - DateTime.SpecifyKind(expected, DateTimeKind.Unspecified)).TotalSeconds, -1.0, 1.0)
    End Sub

    ''' <summary>
    ''' Builds a race on the fixed day whose deadline is the given clock time, on sale unless
    ''' cancelled.
    ''' </summary>
    Private Shared Function Race(place As Integer, no As Integer, deadline As String, Optional cancelled As Boolean = False) As RaceInfo
        Return New RaceInfo With {
            .Key = New RaceKey(#2026-12-15#, place, no),
            .Deadline = Date.Parse("2026-12-15 " & deadline),
            .Status = If(cancelled, RaceSaleStatus.Cancelled, RaceSaleStatus.OnSale)}
    End Function

    <Fact>
    Public Sub LiveFollowPicksLatestArrivedRaceAndAnotherVenue()
        Dim races = {Race(22, 1, "10:00"), Race(22, 2, "10:30"), Race(22, 3, "11:00"),
                     Race(31, 5, "10:20"), Race(31, 6, "10:40"), Race(83, 1, "10:30")}
        Dim at = #2026-12-15 10:35#

        ' 締切が同じなら場コードの大きい方。次は別の場の最新
        Dim plan = LiveFollow.Plan(races, at)
        ' At 10:35 the races past their deadline are 22-1, 22-2, 31-5 and 83-1; 22-2 and 83-1 tie
        ' at 10:30, so 83-1 is current and 22-2 is next.
        Assert.Equal(New RaceKey(#2026-12-15#, 83, 1), plan.Current.Key)
        Assert.Equal(New RaceKey(#2026-12-15#, 22, 2), plan.NextRace.Key)
        ' 中止のレースは除く。締切ちょうどは締切済み
        races(5).Status = RaceSaleStatus.Cancelled
        ' With 83-1 cancelled, 31-6 closing at exactly 10:40 is current, and the next comes from
        ' another venue, 22-2.
        plan = LiveFollow.Plan(races, #2026-12-15 10:40#)
        Assert.Equal(6, plan.Current.Key.RaceNo)
        Assert.Equal(2, plan.NextRace.Key.RaceNo)
        ' With only venue 22 there is no other venue to offer.
        plan = LiveFollow.Plan(races.Take(3), at)
        Assert.Equal(2, plan.Current.Key.RaceNo)
        Assert.Null(plan.NextRace)
        ' At 9:00 no deadline has passed, so neither is set.
        plan = LiveFollow.Plan(races, #2026-12-15 09:00#)
        Assert.Null(plan.Current)
        Assert.Null(plan.NextRace)

        ' その場の今のレース。最初の締切前はその日の1R、中止だけの場は Nothing
        Assert.Equal(2, LiveFollow.CurrentRace(races, 22, at).Key.RaceNo)
        Assert.Equal(1, LiveFollow.CurrentRace(races, 22, #2026-12-15 09:00#).Key.RaceNo)
        Assert.Equal(5, LiveFollow.CurrentRace(races, 31, at).Key.RaceNo)
        races(1).Status = RaceSaleStatus.Cancelled
        ' With 22-2 cancelled, venue 22 falls back to 22-1; venue 83 has only its cancelled race.
        Assert.Equal(1, LiveFollow.CurrentRace(races, 22, at).Key.RaceNo)
        Assert.Null(LiveFollow.CurrentRace(races, 83, at))
    End Sub
End Class
