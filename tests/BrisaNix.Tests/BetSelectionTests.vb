Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Purchase

''' <summary>
''' Tests of BetSelection: reading typed combinations, normalizing them, expanding each method into
''' points, and the notes and validation messages for a selection.
''' </summary>
Public Class BetSelectionTests
    Private Shared ReadOnly Race As New RaceKey(New Date(2025, 3, 1), 22, 5)

    ''' <summary>
    ''' Sets only the bet type and method; each test fills the combination, amount and car lists
    ''' itself.
    ''' </summary>
    Private Shared Function Sel(bt As BetType, method As BetMethod) As BetSelection
        Return New BetSelection With {.BetType = bt, .Method = method}
    End Function

    <Fact>
    Public Sub TypedTextBecomesOneOrderPerAmount()
        ' The second line is typed in full width, as an IME gives it.
        Dim parsed = BetSelection.ParseText(BetType.Trifecta, "1-2-3 132" & Environment.NewLine & "２－１－３　５００円")
        ' The full-width line reads like ASCII, and the bare digit run "132" is read as 1-3-2.
        Assert.Empty(parsed.Errors)
        Dim s = Sel(BetType.Trifecta, BetMethod.Normal)
        s.Combinations.AddRange(parsed.Combinations)
        ' Only the second line carries an amount, so Amounts holds just 2-1-3 at 500.
        For Each kv In parsed.Amounts
            s.Amounts(kv.Key) = kv.Value
        Next
        ' Combinations without an amount take the 200 passed here, so 1-2-3 and 1-3-2 form one
        ' order at 200 yen and 2-1-3 forms another at 500.
        Dim orders = s.ToOrders(Race, 200, "手動")
        Assert.Equal(2, orders.Count)
        Assert.Equal({"1-2-3", "1-3-2"}, orders(0).Combinations)
        Assert.Equal(200, orders(0).UnitYen)
        Assert.Equal({"2-1-3"}, orders(1).Combinations)
        Assert.Equal(500, orders(1).UnitYen)
        Assert.All(orders, Sub(o) Assert.True(o.Race = Race AndAlso o.Source = "手動" AndAlso o.BetType = BetType.Trifecta))
    End Sub

    <Fact>
    Public Sub TextRulesFollowTheBetType()
        ' Unordered types take any order and either separator; repeats merge into one point.
        Dim trio = BetSelection.ParseText(BetType.Trio, "3=1=2 2-3-1 123")
        Assert.Empty(trio.Errors)
        Dim s = Sel(BetType.Trio, BetMethod.Normal)
        s.Combinations.AddRange(trio.Combinations)
        Assert.Equal({"1=2=3"}, s.Expand())
        Assert.Single(s.Notes())
        ' Ordered types refuse "=", and repeated cars or out-of-range numbers are unreadable.
        Dim exacta = BetSelection.ParseText(BetType.Exacta, "1=2 1-1 2-x 1-2")
        ' "1-1" and "2-x" share one error that quotes both, while "1=2" gets its own error naming
        ' the dash to use.
        Assert.Equal({"1-2"}, exacta.Combinations)
        Assert.Contains(exacta.Errors, Function(e) e.Contains("1-1 2-x"))
        Assert.Contains(exacta.Errors, Function(e) e.Contains("「-」") AndAlso e.Contains("1=2"))
        ' Same-bracket pairs exist only for bracket types.
        Assert.Equal({"4=4"}, BetSelection.ParseText(BetType.BracketQuinella, "44").Combinations)
        Assert.Empty(BetSelection.ParseText(BetType.Quinella, "44").Combinations)
        ' Line amounts: off the 100-yen grid, two on a line, or two amounts for one combination.
        Assert.Single(BetSelection.ParseText(BetType.Exacta, "1-2 50円").Errors)
        Assert.Single(BetSelection.ParseText(BetType.Exacta, "1-2 300円 500円").Errors)
        ' The second 1-2 has no amount, which counts as differing from 300; the first amount is
        ' the one kept.
        Dim clash = BetSelection.ParseText(BetType.Exacta, "1-2 300円" & Environment.NewLine & "2-1 1-2")
        Assert.Equal({"同じ組番に違う金額が書かれています: 1-2"}, clash.Errors)
        Assert.Equal(300, clash.Amounts("1-2"))
        ' Normalize sorts unordered cars and refuses what is no combination.
        Assert.Equal("1=2", BetSelection.Normalize(BetType.Quinella, {2, 1}))
        Assert.Equal("2-1", BetSelection.Normalize(BetType.BracketExacta, {2, 1}))
        Assert.Equal("4=4", BetSelection.Normalize(BetType.BracketQuinella, {4, 4}))
        Assert.Null(BetSelection.Normalize(BetType.Quinella, {4, 4}))
        Assert.Null(BetSelection.Normalize(BetType.Trifecta, {1, 2}))
        Assert.Equal({"1着", "2着", "3着"}, BetSelection.FormationLabels(BetType.Trifecta))
        Assert.Equal({"1組目", "2組目"}, BetSelection.FormationLabels(BetType.Wide))
    End Sub

    <Fact>
    Public Sub NotesTellWhatTheExpansionLeftOut()
        ' The hint's example 1-全-全: 81 picks, 56 points.
        Dim f = Sel(BetType.Trifecta, BetMethod.Formation)
        f.First.Add(1)
        f.Second.AddRange(Enumerable.Range(1, 9))
        f.Third.AddRange(Enumerable.Range(1, 9))
        Assert.Equal({"同じ車が2つの着に入る並び（25通り）は除きました"}, f.Notes())
        ' As a trio the picks collapse to car 1 with two of cars 2–9, C(8,2) = 28, so 81 − 28 = 53
        ' are removed.
        f.BetType = BetType.Trio
        Assert.Equal({"同じ車が2度入るもの・重なる組み合わせ（53通り）を除いて28点です"}, f.Notes())
        ' Now first and second hold only car 1, so every pick repeats it, and Notes says nothing.
        f.Third.Remove(1)
        f.Second.Clear()
        f.Second.Add(1)
        Assert.Empty(f.Notes())
        Dim w = Sel(BetType.Trio, BetMethod.Wheel)
        w.AxisCars.Add(1)
        w.Opponents.AddRange({1, 2, 3, 4})
        Assert.Equal({"軸の車は相手に入れません（1）"}, w.Notes())
    End Sub

    <Fact>
    Public Sub ValidateNamesWhatIsMissing()
        Assert.Equal({"組番を入力してください"}, Sel(BetType.Trio, BetMethod.Normal).Validate())
        Dim bad = Sel(BetType.Trio, BetMethod.Normal)
        bad.Combinations.Add("3=1=2")
        Assert.Single(bad.Validate())
        Dim box = Sel(BetType.Trifecta, BetMethod.Box)
        ' The repeated 2 counts once, leaving two distinct cars.
        box.BoxCars.AddRange({1, 2, 2})
        Assert.Equal({"ボックスは3車以上選んでください"}, box.Validate())
        Dim f = Sel(BetType.Exacta, BetMethod.Formation)
        f.First.Add(1)
        Assert.Equal({"2着の車を選んでください"}, f.Validate())
        f.Second.Add(1)
        ' Car 1 alone in both places repeats a car in every pick; adding car 2 yields 1-2.
        Assert.Equal({"組み合わせができません（同じ車は1つの買い目に2度入りません）"}, f.Validate())
        f.Second.Add(2)
        Assert.Empty(f.Validate())

        Dim w = Sel(BetType.Trio, BetMethod.Wheel)
        Assert.Equal({"軸を選んでください"}, w.Validate())
        w.AxisCars.AddRange({1, 2, 3})
        Assert.Equal({"軸は2車までです"}, w.Validate())
        w.AxisCars.Remove(3)
        Assert.Equal({"相手を選んでください"}, w.Validate())
        Dim ordered = Sel(BetType.Trifecta, BetMethod.Wheel)
        ordered.AxisCars.Add(1)
        ordered.Opponents.AddRange({1, 2})
        ' Car 1 is the axis, so only car 2 counts as an opponent; an ordered wheel also needs the
        ' axis place, and both messages come back in this order.
        Assert.Equal({"相手は2車以上選んでください", "軸の着を選んでください"}, ordered.Validate())
    End Sub
End Class
