' Builds a fixed test plan that runs each bet type and method once through BetSelection.ToOrders.
' PickCars chooses four cars by lowest quinella odds, and BracketsOf gives a car-to-bracket map
' only when both bracket bet types are sold. Build takes both results, so those two run first, and
' a Nothing from PickCars makes Build throw.
Option Strict On
Option Explicit On

Imports BrisaNix.Core.Models

Namespace Purchase

    ''' <summary>全券種を1回ずつ通すための4車のテスト用の買い目セット。</summary>
    Public Module TestBetPlan

        ''' <summary>出走する4車で各券種・各方式の買い目を作る。枠番が分かれば枠番券種も含める。</summary>
        Public Function Build(race As RaceKey, cars As IReadOnlyList(Of Integer),
                              brackets As IReadOnlyDictionary(Of Integer, Integer),
                              Optional unitYen As Integer = 100) As IReadOnlyList(Of BetOrder)
            ' Exactly four distinct cars, each numbered 1 to 9, are required; anything else raises
            ' ArgumentException.
            If cars Is Nothing OrElse cars.Count <> 4 OrElse cars.Distinct().Count() <> 4 _
               OrElse cars.Any(Function(x) x < 1 OrElse x > 9) Then
                Throw New ArgumentException("テスト用の買い目には、出走する4車が要ります。", NameOf(cars))
            End If

            Dim a = cars(0), b = cars(1), c = cars(2), d = cars(3)
            Dim plan As New List(Of (Name As String, Sel As BetSelection))
            plan.Add(("3連単 通常", Normal(BetType.Trifecta, a, b, c)))
            plan.Add(("3連複 通常", Normal(BetType.Trio, a, b, c)))
            plan.Add(("2車単 通常", Normal(BetType.Exacta, a, b)))
            plan.Add(("2車複 通常", Normal(BetType.Quinella, a, b)))
            plan.Add(("ワイド 通常", Normal(BetType.Wide, a, b)))
            Dim bx As Integer = 0, by As Integer = 0
            ' Bracket bets are added only when both a and b map to a positive bracket.
            If brackets IsNot Nothing AndAlso brackets.TryGetValue(a, bx) AndAlso brackets.TryGetValue(b, by) _
               AndAlso bx > 0 AndAlso by > 0 Then
                plan.Add(("2枠単 通常", Normal(BetType.BracketExacta, bx, by)))
                plan.Add(("2枠複 通常", Normal(BetType.BracketQuinella, bx, by)))
            End If
            ' The formation puts b first with a and c after it, the exacta wheel fixes b at
            ' position 1 against c and d, and the trio wheel uses d as its axis against a, b and
            ' c.
            plan.AddRange({
                ("2車複 ボックス", New BetSelection With {.BetType = BetType.Quinella, .Method = BetMethod.Box, .BoxCars = New List(Of Integer) From {b, c, d}}),
                ("3連単 フォーメーション", New BetSelection With {.BetType = BetType.Trifecta, .Method = BetMethod.Formation, .First = {b}.ToList, .Second = {a, c}.ToList, .Third = {a, c}.ToList}),
                ("2車単 ながし", New BetSelection With {.BetType = BetType.Exacta, .Method = BetMethod.Wheel, .AxisCars = {b}.ToList, .AxisPositions = New List(Of Integer) From {1}, .Opponents = {c, d}.ToList}),
                ("3連複 ながし", New BetSelection With {.BetType = BetType.Trio, .Method = BetMethod.Wheel, .AxisCars = {d}.ToList, .Opponents = {a, b, c}.ToList})
            })

            Dim list As New List(Of BetOrder)()
            For Each e In plan
                Dim orders = e.Sel.ToOrders(race, unitYen, "テスト: " & e.Name)
                ' Every entry must yield at least one order, so any bet that ToOrders cannot
                ' expand aborts the whole plan.
                If orders.Count = 0 Then Throw New InvalidOperationException($"テスト用の買い目を作れませんでした: {e.Name}")
                list.AddRange(orders)
            Next
            Return list
        End Function

        Private Function Normal(bt As BetType, ParamArray cars() As Integer) As BetSelection
            Dim sel As New BetSelection With {.BetType = bt, .Method = BetMethod.Normal}
            Dim c As IEnumerable(Of Integer) = cars
            ' Unordered types are sorted first, e.g. a Trio of 5, 2, 7 is formatted from 2, 5, 7,
            ' while ordered types keep the given order.
            If Not BetTypeInfo.IsOrdered(bt) Then c = c.OrderBy(Function(x) x)
            sel.Combinations.Add(BetTypeInfo.FormatCombination(bt, c))
            Return sel
        End Function

        ''' <summary>出走車から2車複オッズの低い順（同じなら印の順、車番順）に4車を選ぶ。4車に満たなければ Nothing。</summary>
        Public Function PickCars(racers As IEnumerable(Of RacerEntry),
                                 quinella As OddsSnapshot) As IReadOnlyList(Of Integer)
            ' Keeps non-absent cars numbered 1 to 9, and only the first entry for each car number.
            Dim ready = racers.Where(Function(r) Not r.Absent AndAlso r.Car >= 1 AndAlso r.Car <= 9).GroupBy(Function(r) r.Car).Select(Function(g) g.First()).ToList()
            If ready.Count < 4 Then Return Nothing

            Dim od As New Dictionary(Of Integer, Double)()
            If quinella IsNot Nothing Then
                ' Each car takes its lowest available odds over all the pairs it appears in: pairs
                ' 1-2 at 3.5 and 1-3 at 2.1 give cars 1, 2 and 3 the odds 2.1, 3.5 and 2.1.
                For Each kv In quinella.Values
                    If Not kv.Value.IsAvailable Then Continue For
                    For Each ab In BetTypeInfo.ParseCombination(kv.Key)
                        Dim cur As Double
                        If Not od.TryGetValue(ab, cur) OrElse kv.Value.Value < cur Then od(ab) = kv.Value.Value
                    Next
                Next
            End If
            Const marks = "◎○▲△×注"

            ' Cars without odds sort last; ties go by the mark's position in marks, 99 when
            ' unmarked, and then by car number.
            Dim sorted = ready.OrderBy(Function(r) If(od.ContainsKey(r.Car), od(r.Car), Double.MaxValue)).ThenBy(Function(r) If(r.Mark <> "" AndAlso marks.Contains(r.Mark), marks.IndexOf(r.Mark, StringComparison.Ordinal), 99)).ThenBy(Function(r) r.Car)
            Return sorted.Select(Function(r) r.Car).Take(4).ToList()
        End Function

        ''' <summary>発売券種に2枠単と2枠複があれば車番→枠（テストの枠番券種用）。なければ Nothing。</summary>
        Public Function BracketsOf(racers As IEnumerable(Of RacerEntry), soldBetTypes As IEnumerable(Of BetType)) _
            As IReadOnlyDictionary(Of Integer, Integer)
            If soldBetTypes Is Nothing OrElse Not soldBetTypes.Contains(BetType.BracketExacta) OrElse
               Not soldBetTypes.Contains(BetType.BracketQuinella) Then Return Nothing
            ' Absent racers stay in this map; the first bracket seen for each car wins, and an
            ' empty map becomes Nothing.
            Dim m = racers.Where(Function(r) r.Car >= 1 AndAlso r.Bracket >= 1).GroupBy(Function(r) r.Car).ToDictionary(Function(g) g.Key, Function(g) g.First().Bracket)
            Return If(m.Count = 0, Nothing, m)
        End Function
    End Module

End Namespace
