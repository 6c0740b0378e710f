Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Purchase
Imports BrisaNix.Core.Voting

Public Class PurchaseTests
    ''' <summary>
    ''' Every order in these tests uses this race key.
    ''' </summary>
    Private Shared ReadOnly Race As New RaceKey(#2026-12-15#, 22, 5)

    Private Shared Function L(ParamArray cars As Integer()) As List(Of Integer)
        Return cars.ToList()
    End Function

    Private Shared Function Expand(sel As BetSelection) As String()
        Return sel.Expand().ToArray()
    End Function

    <Fact>
    Public Sub ExpandsEachMethod()
        ' 通常: 書いた順のまま、重複は1点
        Assert.Equal({"1-2-3", "2-1-3"}, Expand(New BetSelection With {.BetType = BetType.Trifecta, .Combinations = New List(Of String) From {"1-2-3", "2-1-3", "1-2-3"}}))
        ' ボックス: 着順ありは全ての並び、なしは組み合わせ
        Assert.Equal({"1-2", "1-3", "2-1", "2-3", "3-1", "3-2"}, Expand(New BetSelection With {.BetType = BetType.Exacta, .Method = BetMethod.Box, .BoxCars = L(3, 1, 2, 1)}))
        ' Four cars taken three at a time give 4 sets, each written ascending whatever the input
        ' order.
        Assert.Equal({"1=2=3", "1=2=4", "1=3=4", "2=3=4"}, Expand(New BetSelection With {.BetType = BetType.Trio, .Method = BetMethod.Box, .BoxCars = L(4, 3, 2, 1)}))
        ' Two cars can't fill a three-car Trio, so the box yields nothing.
        Assert.Empty(Expand(New BetSelection With {.BetType = BetType.Trio, .Method = BetMethod.Box, .BoxCars = L(1, 2)}))
        ' フォーメーション: 同じ車は2度使わず、着順なしは並べ替えて1点に
        Assert.Equal({"1-2-3", "1-2-4", "1-3-2", "1-3-4"}, Expand(New BetSelection With {.BetType = BetType.Trifecta, .Method = BetMethod.Formation, .First = L(1), .Second = L(2, 3), .Third = L(2, 3, 4)}))
        ' Pairs from {1,2} × {1,2,3} with the same car dropped and each sorted; 2=1 merges into
        ' 1=2, leaving 1=2, 1=3, 2=3.
        Assert.Equal({"1=2", "1=3", "2=3"}, Expand(New BetSelection With {.BetType = BetType.Quinella, .Method = BetMethod.Formation, .First = L(1, 2), .Second = L(1, 2, 3)}))
        ' Car 1 first, then 8 choices for second and 7 for third: 1 × 8 × 7 = 56.
        Assert.Equal(56, New BetSelection With {.BetType = BetType.Trifecta, .Method = BetMethod.Formation, .First = L(1), .Second = Enumerable.Range(1, 9).ToList(), .Third = Enumerable.Range(1, 9).ToList()}.Expand().Count)
    End Sub

    <Fact>
    Public Sub ExpandsWheelByAxisPositionsOrMulti()
        ' 軸を決めた着に置く
        Assert.Equal({"1-2", "3-2"}, Expand(New BetSelection With {.BetType = BetType.Exacta, .Method = BetMethod.Wheel, .AxisCars = L(2), .AxisPositions = L(2), .Opponents = L(3, 1, 2)}))
        ' Car 1 is fixed first and car 2 third, so only the middle place varies over opponents 3
        ' and 4.
        Assert.Equal({"1-3-2", "1-4-2"}, Expand(New BetSelection With {.BetType = BetType.Trifecta, .Method = BetMethod.Wheel, .AxisCars = L(1, 2), .AxisPositions = L(1, 3), .Opponents = L(3, 4)}))
        ' マルチ: 軸を含む全ての並び
        Assert.Equal({"1-2", "1-3", "2-1", "3-1"}, Expand(New BetSelection With {.BetType = BetType.Exacta, .Method = BetMethod.Wheel, .AxisCars = L(1), .Multi = True, .Opponents = L(2, 3)}))
        ' Both axes plus one of two opponents give 2 sets, each arranged in 3 × 2 × 1 = 6 orders:
        ' 12.
        Assert.Equal(12, New BetSelection With {.BetType = BetType.Trifecta, .Method = BetMethod.Wheel, .AxisCars = L(1, 2), .Multi = True, .Opponents = L(3, 4)}.Expand().Count)
        ' 着順なし: 軸を含む組み合わせ。軸が券種の車数以上・軸なしは空
        Assert.Equal({"1=2=5", "1=3=5", "2=3=5"}, Expand(New BetSelection With {.BetType = BetType.Trio, .Method = BetMethod.Wheel, .AxisCars = L(5), .Opponents = L(3, 2, 1)}))
        ' Two axes already fill a two-car Quinella, so nothing is produced.
        Assert.Empty(Expand(New BetSelection With {.BetType = BetType.Quinella, .Method = BetMethod.Wheel, .AxisCars = L(1, 2), .Opponents = L(3)}))
    End Sub

    <Fact>
    Public Sub ToOrdersGroupsByAmount()
        Dim sel As New BetSelection With {.BetType = BetType.Quinella, .Combinations = New List(Of String) From {"1=2", "1=3", "2=3"}}
        ' Amounts overrides the unit for one combination, which splits it into an order of its
        ' own.
        sel.Amounts("1=3") = 500
        Dim orders = sel.ToOrders(Race, 200, "手動")
        Assert.Equal(2, orders.Count)
        Assert.Equal(200, orders(0).UnitYen)
        Assert.Equal({"1=2", "2=3"}, orders(0).Combinations)
        ' 200 yen × 2 combinations = 400, as a Long.
        Assert.Equal(400L, orders(0).TotalYenLong)
        Assert.Equal(500, orders(1).UnitYen)
        Assert.Equal({"1=3"}, orders(1).Combinations)
        ' Every order keeps the race, type and source passed to ToOrders.
        Assert.All(orders, Sub(o) Assert.Equal((Race, BetType.Quinella, "手動"), (o.Race, o.BetType, o.Source)))
        ' A box that expands to nothing gives no orders.
        Assert.Empty(New BetSelection With {.BetType = BetType.Trio, .Method = BetMethod.Box, .BoxCars = L(1)}.ToOrders(Race, 100, "手動"))
    End Sub

    <Fact>
    Public Sub TestPlanCoversEveryBetTypeAndMethod()
        ' 入力順 a=3, b=1, c=4, d=2
        Dim orders = TestBetPlan.Build(Race, {3, 1, 4, 2}, New Dictionary(Of Integer, Integer) From {{3, 2}, {1, 1}}, 300)
        Dim got = orders.Select(Function(o) $"{BetTypeInfo.DisplayName(o.BetType)} {String.Join(" ", o.Combinations)}").ToArray()
        ' Single tickets use the first cars in input order (3, 1, 4), and the bracket tickets use
        ' brackets 2 and 1, from cars 3 and 1.
        Assert.Equal({"3連単 3-1-4", "3連複 1=3=4", "2車単 3-1", "2車複 1=3", "ワイド 1=3", "2枠単 2-1", "2枠複 1=2",
                      "2車複 1=2 1=4 2=4", "3連単 1-3-4 1-4-3", "2車単 1-2 1-4", "3連複 1=2=3 1=2=4 2=3=4"}, got)
        Assert.All(orders, Sub(o) Assert.Equal(300, o.UnitYen))
        ' The tenth order is the Exacta wheel, labelled with its type and method.
        Assert.Equal("テスト: 2車単 ながし", orders(9).Source)
        ' どの買い目も投票カートに入れられる形
        Assert.Equal(orders.Sum(Function(o) o.Combinations.Count), VoteCartScript.ItemsFrom(orders, Nothing).Count)

        ' 枠番が片方でも分からなければ枠番券種は除く
        Assert.Equal(9, TestBetPlan.Build(Race, {3, 1, 4, 2}, New Dictionary(Of Integer, Integer) From {{3, 2}}).Count)
        ' Three cars, a repeated car, car 10 and Nothing are each rejected.
        For Each bad In {New Integer() {1, 2, 3}, New Integer() {1, 2, 3, 3}, New Integer() {1, 2, 3, 10}, Nothing}
            Assert.Throws(Of ArgumentException)(Function() TestBetPlan.Build(Race, bad, Nothing))
        Next
    End Sub

    <Fact>
    Public Sub PicksFourCarsByQuinellaOddsThenMark()
        ' Car 2 appears twice in the list.
        Dim racers = {1, 2, 2, 3, 4, 5, 6}.Select(Function(c) New RacerEntry With {.Car = c}).ToList()
        racers(5).Absent = True   ' 5
        racers(4).Mark = "◎"      ' 4
        racers(6).Mark = "▲"      ' 6
        Dim odds As New Dictionary(Of String, OddsValue) From {
            {"1=2", New OddsValue(3.0, 3.0)}, {"3=4", New OddsValue(2.0, 2.0)}, {"1=5", New OddsValue(1.1, 1.1)}, {"2=6", OddsValue.Unavailable}}
        ' A live Quinella snapshot over these odds.
        Dim snap As New OddsSnapshot(Race, BetType.Quinella, #2026-12-15 10:00#, OddsPageState.Live, Nothing, odds)
        ' 車を含む組の最も低いオッズの順（欠車との組も数える）。同じなら印の順、オッズのない車は最後
        Assert.Equal({1, 4, 3, 2}, TestBetPlan.PickCars(racers, snap))
        ' Without odds, the ◎ and ▲ cars come first in mark order, then cars 1 and 2.
        Assert.Equal({4, 6, 1, 2}, TestBetPlan.PickCars(racers, Nothing))
        ' The first four entries hold only cars 1, 2, 2 and 3, and no pick comes back.
        Assert.Null(TestBetPlan.PickCars(racers.Take(4), snap))

        ' Car 2 is listed twice, with brackets 2 and 9; car 3 gets 0.
        racers(0).Bracket = 1 : racers(1).Bracket = 2 : racers(2).Bracket = 9 : racers(3).Bracket = 0
        Dim both = {BetType.Trifecta, BetType.BracketExacta, BetType.BracketQuinella}
        Dim brackets = TestBetPlan.BracketsOf(racers, both)
        ' Car 1 maps to 1 and car 2 to 2; car 3's 0 is not counted.
        Assert.Equal(2, brackets.Count)
        Assert.Equal(2, brackets(2))
        Assert.Null(TestBetPlan.BracketsOf(racers, {BetType.BracketExacta}))
        ' From car 3 on, no entry has a usable bracket, so no map is returned.
        Assert.Null(TestBetPlan.BracketsOf(racers.Skip(3), both))
    End Sub
End Class
