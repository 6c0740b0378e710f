Imports BrisaNix.Core.Forecast
Imports BrisaNix.Core.Models

''' <summary>
''' Tests of the race forecast: category and skip rules, line cleaning, probabilities per bet type
''' and class-change adjustments.
''' </summary>
Public Class ForecastTests
    ''' <summary>
    ''' Defaults make every racer equal: score 100, leg 逃, rank A1, present.
    ''' </summary>
    Private Shared Function R(car As Integer, Optional score As Double = 100, Optional leg As String = "逃",
                              Optional rank As String = "A1", Optional absent As Boolean = False) As RacerEntry
        Return New RacerEntry With {.Car = car, .Score = score, .LegType = leg, .Rank = rank, .Absent = absent}
    End Function

    ''' <summary>
    ''' Each integer array becomes one line, in the order given.
    ''' </summary>
    Private Shared Function Input(racers As IEnumerable(Of RacerEntry), ParamArray lines As Integer()()) As ForecastInput
        Return New ForecastInput With {
            .Race = New RaceKey(#2026-12-15#, 22, 1),
            .Racers = racers.ToList(),
            .Lines = lines.Select(Function(l) l.ToList()).ToList()}
    End Function

    <Fact>
    Public Sub BuildsSevenCarRaceWithLinesAndEveryBetType()
        Dim racers = {R(1, 110), R(2, 104, "追"), R(3, 98, "追"), R(4, 106), R(5, 100, "追"), R(6, 102, "両"), R(7, 96, "追")}
        Dim f = Forecaster.Build(Input(racers, {1, 2, 3}, {4, 5}, {6, 7}))

        Assert.Equal(RaceCategory.Men7, f.Category)
        Assert.False(f.Skip)
        Assert.True(f.HasLines)
        Assert.Equal(1.0, f.Win.Values.Sum(), 9)
        Assert.Equal(1.0, f.Lead.Sum(), 9)
        ' 頭の重みは脚質（6は両、1は逃）
        Assert.Equal(Forecaster.DefaultParams.LegRyo / Forecaster.DefaultParams.LegNige, f.Lead(2) / f.Lead(0), 9)
        Assert.Equal(1, f.TopScoreCar)
        ' Car 1 tops at 110, and the gap to the next best, car 4 at 106, is 4.0.
        Assert.Equal(4.0, f.ScoreGap, 9)

        ' 券種ごとの組数・書き方・確率の合計
        Dim ex = f.Exacta(), tri = f.Trifecta(), trio = f.Trio(), qn = f.Quinella(), wd = f.Wide()
        ' Seven cars give 7×6 = 42 exactas, 7×6×5 = 210 trifectas, C(7,3) = 35 trios and C(7,2) =
        ' 21 quinella and wide pairs.
        Assert.Equal(42, ex.Count)
        Assert.Equal(210, tri.Count)
        Assert.Equal(35, trio.Count)
        Assert.Equal(21, qn.Count)
        Assert.Equal(21, wd.Count)
        Assert.Equal(1.0, ex.Values.Sum(), 9)
        Assert.Equal(1.0, tri.Values.Sum(), 9)
        ' Wide sums to 3 because the three pairs among the first three finishers all count.
        Assert.Equal(3.0, wd.Values.Sum(), 9)
        Assert.Equal(ex("1-2") + ex("2-1"), qn("1=2"), 12)
        Assert.Equal(tri("1-2-3") + tri("1-3-2") + tri("2-1-3") + tri("2-3-1") + tri("3-1-2") + tri("3-2-1"), trio("1=2=3"), 12)
        Assert.Equal(tri.OrderByDescending(Function(kv) kv.Value).First().Key, RaceForecast.Top(tri, 1).Single().Key)
    End Sub

    <Fact>
    Public Sub LineMatesGetSujiWeights()
        ' 同じ形の2ラインなので、相手の違いはスジの補正だけになる
        Dim p = Forecaster.DefaultParams
        ' Six equal racers in two lines of three, so each car's mirror in the other line has the
        ' same standing and every ratio isolates one factor.
        Dim f = Forecaster.Build(Input(Enumerable.Range(1, 6).Select(Function(c) R(c)), {1, 2, 3}, {4, 5, 6}))
        Assert.Equal(f.Win(2), f.Win(5), 12)
        Dim ex = f.Exacta(), tri = f.Trifecta()
        ' Against car 5, the mirror of car 2, car 2 right behind car 1 gets SujiBehind; car 1
        ' ahead of car 2 gets SujiAhead; car 3 further back in car 1's line gets SujiSame.
        Assert.Equal(p.SujiBehind, ex("1-2") / ex("1-5"), 9)
        Assert.Equal(p.SujiAhead, ex("2-1") / ex("2-4"), 9)
        Assert.Equal(p.SujiSame, ex("1-3") / ex("1-6"), 9)
        ' For third place, car 3 behind second-placed car 2 gets ThirdBehind against car 6, and
        ' car 1 from the line of 3 and 2 gets ThirdSame against car 4.
        Assert.Equal(p.ThirdBehind, tri("1-2-3") / tri("1-2-6"), 9)
        Assert.Equal(p.ThirdSame, tri("3-2-1") / tri("3-2-4"), 9)
    End Sub

    <Fact>
    Public Sub TopSortsByProbabilityThenCombinationOrder()
        Dim probs As New Dictionary(Of String, Double) From {{"1-3", 0.2}, {"2-1", 0.5}, {"1-2", 0.2}}
        ' 1-2 and 1-3 tie at 0.2, and 1-2 comes first by combination order; asking for more than
        ' exist returns all three.
        Assert.Equal({"2-1", "1-2"}, RaceForecast.Top(probs, 2).Select(Function(kv) kv.Key))
        Assert.Equal(3, RaceForecast.Top(probs, 10).Count)
    End Sub

    <Fact>
    Public Sub SkipRulesAndCategories()
        ' 出走表なし（全員欠車も同じ）
        Dim f = Forecaster.Build(Input({R(1, absent:=True)}))
        Assert.True(f.Skip)
        Assert.Contains("出走表なし", f.Notes)

        ' 男子でラインなしは見送り、勝率は強さだけで配分
        f = Forecaster.Build(Input({R(1, 110), R(2, 100), R(3, 100), R(4, 100), R(5, 100), R(6, 100)}))
        Assert.True(f.Skip)
        Assert.Contains("並び予想なし", f.Notes)
        Assert.Equal(1.0, f.Win.Values.Sum(), 9)
        ' With no lines the share follows the score alone: 10 points over the 100-point cars gives
        ' a ratio of exp(10 × 0.22).
        Assert.Equal(Math.Exp(10 * 0.22), f.Win(1) / f.Win(2), 9)

        ' 5車立て・競り・欠車
        Dim five = {R(1), R(2), R(3), R(4), R(5), R(6, absent:=True)}
        f = Forecaster.Build(Input(five, {1, 2}, {3, 4, 5}))
        Assert.True(f.Skip)
        ' The absent car 6 is dropped from Cars, leaving five.
        Assert.Equal({1, 2, 3, 4, 5}, f.Cars)
        Assert.Contains("5車立て", f.Notes)
        Assert.Contains("欠車あり", f.Notes)
        Dim seri = Input({R(1), R(2), R(3), R(4), R(5), R(6)}, {1, 2, 3}, {4, 5, 6})
        seri.Seri = True
        f = Forecaster.Build(seri)
        Assert.True(f.Skip)
        Assert.Contains("競り", f.Notes)

        ' ガールズはラインを使わず、ラインなしでも見送らない
        f = Forecaster.Build(Input(Enumerable.Range(1, 7).Select(Function(c) R(c, 50 + c, rank:="L1")), {1, 2}, {3, 4}))
        ' L1 ranks mark the girls' category.
        Assert.Equal(RaceCategory.Girls, f.Category)
        Assert.False(f.HasLines)
        Assert.False(f.Skip)
        Assert.DoesNotContain("並び予想なし", f.Notes)

        ' 9車立て。得点なしの選手は最低点－2、得点1位・差は得点のある選手だけで決める
        Dim nine = Enumerable.Range(1, 9).Select(Function(c) R(c, If(c = 9, Double.NaN, 90 + c))).ToList()
        f = Forecaster.Build(Input(nine, {1, 2, 3}, {4, 5, 6}, {7, 8, 9}))
        Assert.Equal(RaceCategory.Men9, f.Category)
        Assert.Contains("得点なしの選手あり", f.Notes)
        Assert.Contains("9車立て", f.RoughReasons)
        ' Car 9 has no score, so the top comes from cars 1–8 scored 91–98, and car 8 leads.
        Assert.Equal(8, f.TopScoreCar)
    End Sub

    <Fact>
    Public Sub LinesAreCleanedAndRoughReasonsCounted()
        ' 欠車・重複は除き、どのラインにもいない車は単騎のラインになる
        Dim racers = {R(1, 100), R(2, 99), R(3, 98), R(4, 97), R(5, 96.5), R(6, 120), R(7, absent:=True)}
        ' Car 7 is absent and 2 repeats, so the first line becomes 1-2; cars 5 and 6, in no line,
        ' become single-car lines.
        Dim inp = Input(racers, {1, 2, 2, 7}, {3, 4})
        inp.Grade = "g1"
        Dim f = Forecaster.Build(inp)
        Assert.Equal("1-2 3-4 5 6", String.Join(" ", f.Lines.Select(Function(l) String.Join("-", l))))
        Assert.Equal(Forecaster.DefaultParams.SingleLead, f.Lead(2) / f.Lead(0), 9)
        ' Four lines, the 120-point car 6 riding alone, and "g1" read as G1 give three reasons, so
        ' Rough is 3.
        Assert.Equal({"ライン4つ", "得点1位が単騎", "グレード G1"}, f.RoughReasons)
        Assert.Equal(3, f.Rough)

        ' 番手の得点1位、1位と2位の差が小さい、最終日
        inp = Input({R(1, 100), R(2, 101), R(3, 95), R(4, 94), R(5, 93), R(6, 92)}, {1, 2}, {3, 4}, {5, 6})
        inp.Grade = "F1"
        inp.DayText = "最終日"
        f = Forecaster.Build(inp)
        Assert.Equal({"得点1位と2位の差が1.0点", "得点1位が番手以降", "最終日"}, f.RoughReasons)
    End Sub

    <Fact>
    Public Sub ClassChangeShiftsScoreAndFadesOverTerm()
        Dim p = Forecaster.DefaultParams
        ' Dropping from S2 to A3 crosses both class gaps, so the shift is their negated sum.
        Assert.Equal(-(p.ClassGapA + p.ClassGapS), Forecaster.ClassShift("S2", "A3", p))
        Assert.Equal(1.0, Forecaster.ClassFade(#2026-07-01#, p))
        ' The fade loses a quarter per 30.4-day month: 31 days in gives 1 − 31/30.4/4 ≈ 0.745, and
        ' by mid-December it has reached 0.
        Assert.Equal(1 - 31 / 30.4 / 4, Forecaster.ClassFade(#2026-08-01#, p), 9)
        Assert.Equal(0.0, Forecaster.ClassFade(#2026-12-15#, p))
        Assert.Equal(p.Pos4(3), Forecaster.PositionMult(6, 5, p))

        ' 期の初日の昇級は A 級の差の分だけ得点に足される
        Dim racers = {R(1, 100), R(2, 100, rank:="A1"), R(3, 90), R(4, 90), R(5, 90), R(6, 90)}
        racers(1).PrevRank = "A3"
        Dim inp = Input(racers, {1, 2}, {3, 4, 5, 6})
        inp.Race = New RaceKey(#2027-01-01#, 22, 1)
        Dim f = Forecaster.Build(inp)
        ' At full fade car 2, promoted from A3, gets ClassGapA added to 100 and passes car 1 by
        ' exactly that amount.
        Assert.Equal(2, f.TopScoreCar)
        Assert.Equal(p.ClassGapA, f.ScoreGap, 9)
    End Sub
End Class
