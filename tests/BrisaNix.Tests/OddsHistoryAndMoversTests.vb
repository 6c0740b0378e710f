Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Settings

Public Class OddsHistoryAndMoversTests

    ''' <summary>
    ''' Every snapshot in these tests belongs to this race. Times are counted from T0.
    ''' </summary>
    Private Shared ReadOnly Race As New RaceKey(New Date(2026, 12, 15), 22, 1)
    Private Shared ReadOnly T0 As New Date(2026, 12, 15, 10, 0, 0)

    ''' <summary>
    ''' Builds a quinella snapshot. Each tuple is a combination and its odds, and that one number
    ''' fills both OddsValue arguments.
    ''' </summary>
    Private Shared Function Snap(at As Date, state As OddsPageState, ParamArray odds As (String, Double)()) As OddsSnapshot
        Return New OddsSnapshot(Race, BetType.Quinella, at, state, Nothing,
                                odds.ToDictionary(Function(o) o.Item1, Function(o) New OddsValue(o.Item2, o.Item2)))
    End Function

    <Fact>
    Public Sub HistoryKeepsTheSameSnapshotUntilValuesChange()
        Dim store As New OddsHistoryStore
        ' An empty store gives Nothing, an empty series and Date.MinValue rather than throwing.
        Assert.Null(store.Latest(Race, BetType.Quinella))
        Assert.Empty(store.Series(Race, BetType.Quinella))
        Assert.Equal(Date.MinValue, store.LastCheckedAt(Race, BetType.Quinella))

        Dim first = Snap(T0, OddsPageState.Live, ("1=2", 3.0))
        Assert.True(store.Add(first))
        ' The same values a minute later are not stored: Add returns False and Latest keeps the
        ' first object. LastCheckedAt still moves to the newer time.
        Assert.False(store.Add(Snap(T0.AddMinutes(1), OddsPageState.Live, ("1=2", 3.0))))
        Assert.Same(first, store.Latest(Race, BetType.Quinella))
        Assert.Equal(T0.AddMinutes(1), store.LastCheckedAt(Race, BetType.Quinella))

        Dim changed = Snap(T0.AddMinutes(2), OddsPageState.Live, ("1=2", 2.5))
        ' Differs from changed only in its page state, and Add still stores it, so a change of
        ' state counts as a change.
        Dim final = Snap(T0.AddMinutes(3), OddsPageState.Final, ("1=2", 2.5))
        Assert.True(store.Add(changed))
        Dim seen = store.Series(Race, BetType.Quinella)
        Assert.True(store.Add(final))
        Assert.Equal({first, changed, final}, store.Series(Race, BetType.Quinella))
        ' seen was taken before final was added and still holds two items, so later Adds do not
        ' grow a series already handed out.
        Assert.Equal(2, seen.Count)
        Assert.Same(final, store.Latest(Race, BetType.Quinella))
        Assert.Null(store.Latest(Race, BetType.Wide))
    End Sub

    <Fact>
    Public Sub TopMoversRankTheBiggestDropsWithinTheLimits()
        Dim series = {
            Snap(T0, OddsPageState.Live, ("1=2", 10), ("1=3", 20), ("2=3", 5), ("1=4", 200)),
            Snap(T0.AddMinutes(3), OddsPageState.Live, ("1=2", 9), ("1=3", 20), ("2=3", 5), ("1=4", 150)),
            Snap(T0.AddMinutes(6), OddsPageState.Live, ("1=2", 8), ("1=3", 16), ("2=3", 5), ("1=4", 100))}
        ' One top place, judged over five minutes, with odds above 50 left out and drops under 10
        ' % ignored.
        Dim limits As New MoverSettings With {.TopCount = 1, .TopBasis = TopMoverBasis.FiveMinutes, .MaxOdds = 50, .TopMinDropPct = 10}

        ' Index 2 picks the third snapshot, at T0 plus six minutes.
        Dim rows = TopMovers.BuildRows(series, 2, limits)
        ' Rows are ordered by popularity, that is by rising odds at that snapshot: 5, 8, 16, 100.
        Assert.Equal({"2=3", "1=2", "1=3", "1=4"}, rows.Select(Function(r) r.Combination))
        Assert.Equal({1, 2, 3, 4}, rows.Select(Function(r) r.Popularity))
        Dim r12 = rows(1)
        ' For 1=2: from the previous 9 to 8 is -11.11 %. No snapshot exists at T0 plus one minute,
        ' and the five-minute figure comes out against the 10 at T0, -20 %, the same as from the
        ' start.
        Assert.Equal(-11.11, r12.PrevPct.Value, 2)
        Assert.Equal(-20.0, r12.FiveMinPct.Value, 6)
        Assert.Equal(-20.0, r12.StartPct.Value, 6)
        Assert.Equal(r12.FiveMinPct, r12.TopPct)
        ' 1=2 and 1=3 both fell 20 %: the more popular wins the single place; 1=4 fell most but is over MaxOdds.
        Assert.Equal({0, 1, 0, 0}, rows.Select(Function(r) r.TopRank))

        ' On the previous-snapshot basis with a 15 % minimum, 1=2 (-11.11 %) falls short. 1=3 (20
        ' to 16, -20 %) ranks, and 1=4 (150 to 100) is still over MaxOdds.
        limits.TopBasis = TopMoverBasis.Previous
        limits.TopCount = 5
        limits.TopMinDropPct = 15
        rows = TopMovers.BuildRows(series, 2, limits)
        Assert.Equal({0, 0, 1, 0}, rows.Select(Function(r) r.TopRank))

        ' Three minutes in there is nothing five minutes old; the first snapshot has nothing to compare.
        rows = TopMovers.BuildRows(series, 1, limits)
        Assert.All(rows, Sub(r) Assert.Null(r.FiveMinPct))
        ' Index 0 has no earlier snapshot, so there is no change and no rank.
        Assert.All(TopMovers.BuildRows(series, 0, limits), Sub(r) Assert.True(Not r.PrevPct.HasValue AndAlso Not r.StartPct.HasValue AndAlso r.TopRank = 0))
    End Sub

End Class
