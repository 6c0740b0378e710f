Imports System.Text
Imports System.Text.RegularExpressions
Imports BrisaNix.Core.Models

Namespace Purchase

    ''' <summary>
    ''' 車券の画面で選んだ買い方（券種・方式と、方式ごとの車の選び方）。<see cref="Expand"/> で組番に展開する。
    ''' </summary>
    Public NotInheritable Class BetSelection
        ''' <summary>
        ''' The bet type fixes the car count and whether order matters for Expand, Validate and
        ''' Notes.
        ''' </summary>
        Public Property BetType As BetType
        ''' <summary>
        ''' The method selects which of the lists below Expand, Validate and Notes read.
        ''' </summary>
        Public Property Method As BetMethod
        ''' <summary>通常（組番を1点ずつ）の組番。</summary>
        Public Property Combinations As New List(Of String)
        ''' <summary>行ごとの金額（「500円」と書いた行の組番 → 1点の円）。</summary>
        Public Property Amounts As New Dictionary(Of String, Integer)
        ''' <summary>
        ''' Cars for Box. Duplicates are ignored by Expand and Validate.
        ''' </summary>
        Public Property BoxCars As New List(Of Integer)
        ''' <summary>
        ''' First, Second and Third are the per-position choices for Formation. Only the first
        ''' CarCount lists are used, so Third is ignored for two-car bet types.
        ''' </summary>
        Public Property First As New List(Of Integer)
        Public Property Second As New List(Of Integer)
        Public Property Third As New List(Of Integer)
        ''' <summary>ながしの軸の車。</summary>
        Public Property AxisCars As New List(Of Integer)
        ''' <summary>着順ありのながしで、軸の車を置く着（1始まり、AxisCars と同じ順）。マルチでは空。</summary>
        Public Property AxisPositions As New List(Of Integer)
        ''' <summary>
        ''' Partner cars for Wheel. Any axis car listed here is dropped by Expand and reported by
        ''' Notes.
        ''' </summary>
        Public Property Opponents As New List(Of Integer)
        ''' <summary>ながしのマルチ（軸と相手の着順を問わない）。</summary>
        Public Property Multi As Boolean

        ''' <summary>1点の金額として使えるか（100円単位で 100〜99,900円）。</summary>
        Public Shared Function IsValidUnit(unitYen As Integer) As Boolean
            ' For example, 1,500 passes as 15 units, 150 fails the Mod test, and 0 or a negative
            ' amount fails the first test. The upper limit is VoteCartScript.MaxUnits hundreds.
            Return unitYen >= 100 AndAlso unitYen Mod 100 = 0 AndAlso unitYen \ 100 <= Voting.VoteCartScript.MaxUnits
        End Function

        ''' <summary>フォーメーションの各行の呼び名（着順ありは「1着」、なしは「1組目」）。</summary>
        Public Shared Function FormationLabels(bt As BetType) As String()
            Dim word = If(BetTypeInfo.IsOrdered(bt), "着", "組目")
            ' For a three-car ordered type this gives 1着, 2着, 3着. The number of labels follows
            ' CarCount.
            Return Enumerable.Range(1, BetTypeInfo.CarCount(bt)).Select(Function(i) $"{i}{word}").ToArray()
        End Function

        ''' <summary>車（枠）の並びを券種どおりの組番にする（着順なしは小さい順）。組番にならなければ Nothing。</summary>
        Public Shared Function Normalize(bt As BetType, cars As Integer()) As String
            ' Unordered input is sorted before formatting, so (3,1,2) and (1,2,3) give the same
            ' text. PurchaseGuard then rejects repeated or out-of-range numbers.
            If cars Is Nothing OrElse cars.Length <> BetTypeInfo.CarCount(bt) Then Return Nothing
            Dim text = BetTypeInfo.FormatCombination(bt, If(BetTypeInfo.IsOrdered(bt), cars, cars.OrderBy(Function(c) c).ToArray()))
            Return If(PurchaseGuard.IsValidCombination(bt, text), text, Nothing)
        End Function

        ''' <summary>
        ''' Captures a digit run, commas allowed, before 円 with optional spaces between. For
        ''' example, 「1,500 円」 captures 1,500.
        ''' </summary>
        Private Shared ReadOnly AmountPattern As New Regex("([0-9][0-9,]*)\s*円")

        ''' <summary>
        ''' 入力欄の文字を組番に読む。空白・改行で区切り、「1-2-3」「1=2=3」「123」を受け付ける。
        ''' 行の中の「500円」は、その行の組番の1点の金額。
        ''' </summary>
        Public Shared Function ParseText(bt As BetType, text As String) As ParsedBetText
            Dim parsed As New ParsedBetText()
            ' Blank input gives an empty result with no errors.
            If String.IsNullOrWhiteSpace(text) Then Return parsed
            ' String.Normalize throws ArgumentException on invalid Unicode such as a lone
            ' surrogate. In that case the text is read as written.
            Try
                ' Full-width digits, hyphens, equals signs and spaces become ASCII.
                text = text.Normalize(NormalizationForm.FormKC)
            Catch ex As ArgumentException
            End Try
            Dim unreadable As New List(Of String), wrongSeparator As New List(Of String), conflicts As New List(Of String)
            ' The amount each combination was first written with (0 = the unit field's amount).
            Dim firstAmount As New Dictionary(Of String, Integer)
            ' CR and LF both split lines and empty lines are skipped. An amount therefore applies
            ' only to the combinations on its own line.
            For Each line In text.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim matches = AmountPattern.Matches(line)
                Dim yen = 0
                ' When a line holds several amounts, its combinations are still read, at the unit
                ' field's amount (yen stays 0).
                If matches.Count > 1 Then
                    parsed.Errors.Add($"1行に書ける金額は1つです: {line.Trim()}")
                ElseIf matches.Count = 1 AndAlso Not (Integer.TryParse(matches(0).Groups(1).Value.Replace(",", ""), yen) AndAlso IsValidUnit(yen)) Then
                    ' The line is still read at the unit field's amount, so that the message is shown.
                    parsed.Errors.Add($"1点の金額は100円単位で、{Voting.VoteCartScript.MaxUnits * 100:#,0}円までです（{matches(0).Value}）")
                    yen = 0
                End If
                ' The amount text is blanked out before the split. A Nothing separator array
                ' splits on whitespace, so 「1-2-3 500円」 yields the single token 1-2-3.
                For Each token In AmountPattern.Replace(line, " ").Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
                    ' Ordered bet types reject "=", because it would hide the finishing order.
                    If BetTypeInfo.IsOrdered(bt) AndAlso token.Contains("=") Then
                        wrongSeparator.Add(token)
                        Continue For
                    End If
                    ' A token containing - or = is split on either character. Otherwise each
                    ' character is one car, so 123 becomes 1, 2, 3. Every part must then be a
                    ' single ASCII digit before Normalize is tried.
                    Dim parts = If(token.IndexOfAny({"-"c, "="c}) >= 0, token.Split("-"c, "="c), token.Select(Function(ch) ch.ToString()).ToArray())
                    Dim combo = If(parts.All(Function(x) x.Length = 1 AndAlso x(0) >= "0"c AndAlso x(0) <= "9"c),
                                   Normalize(bt, parts.Select(Function(x) AscW(x(0)) - AscW("0"c)).ToArray()), Nothing)
                    If combo Is Nothing Then
                        unreadable.Add(token)
                        Continue For
                    End If
                    Dim before As Integer
                    ' For example, 「1-2-3 500円」 followed by 「1-2-3」 on another line records 500
                    ' first and then 0, so 1-2-3 is reported once as a conflict. Amounts keeps the
                    ' first value. Writing 500 on both lines is not a conflict.
                    If firstAmount.TryGetValue(combo, before) Then
                        If before <> yen AndAlso Not conflicts.Contains(combo) Then conflicts.Add(combo)
                    Else
                        firstAmount(combo) = yen
                        If yen > 0 Then parsed.Amounts(combo) = yen
                    End If
                    ' Repeats are kept in the order written.
                    parsed.Combinations.Add(combo)
                Next
            Next
            Dim name = BetTypeInfo.DisplayName(bt)
            ' Per-line amount errors were added inside the loop, so they come before these summary
            ' messages. Each summary lists every offending token once.
            If unreadable.Count > 0 Then parsed.Errors.Add($"{name}の組番として読めません: {String.Join(" ", unreadable.Distinct())}")
            If wrongSeparator.Count > 0 Then parsed.Errors.Add($"{name}は着順どおりに「-」で区切って書きます: {String.Join(" ", wrongSeparator.Distinct())}")
            If conflicts.Count > 0 Then parsed.Errors.Add($"同じ組番に違う金額が書かれています: {String.Join(" ", conflicts)}")
            Return parsed
        End Function

        ''' <summary>この組番の1点の金額。行ごとの金額があればそれ、なければ unitYen。</summary>
        Public Function AmountOf(combination As String, unitYen As Integer) As Integer
            Dim yen As Integer
            ' A combination with no entry in Amounts falls back to unitYen, which is how ToOrders
            ' groups by price.
            Return If(Amounts.TryGetValue(combination, yen), yen, unitYen)
        End Function

        ''' <summary>選び方を組番（券種どおりの書き方）に展開する。重複は1点にまとめる。</summary>
        Public Function Expand() As IReadOnlyList(Of String)
            Dim count = BetTypeInfo.CarCount(BetType)
            Dim ordered = BetTypeInfo.IsOrdered(BetType)
            Dim picks As New List(Of Integer())
            Select Case Method
                Case BetMethod.Normal
                    ' Normal returns the stored text with only duplicates removed. It is not
                    ' reformatted or sorted, so invalid entries pass through for Validate to
                    ' report.
                    Return Combinations.Distinct().ToList()
                Case BetMethod.Box
                    ' Arrangements yields every ordered pick. Unordered types keep only ascending
                    ' picks, so cars {1,2,3} for a two-car type give three picks when unordered
                    ' and six when ordered.
                    Dim cars = BoxCars.Distinct().OrderBy(Function(c) c).ToList()
                    picks.AddRange(Arrangements(cars, count).Where(Function(p) ordered OrElse IsAscending(p)))
                Case BetMethod.Formation
                    ' Picks are built position by position, skipping any car already used in the
                    ' same pick. For example, first {1,2} and second {1,3} drop (1,1) and leave
                    ' (1,3), (2,1) and (2,3).
                    Dim groups = {First, Second, Third}.Take(count).ToList()
                    Dim acc As New List(Of Integer()) From {Array.Empty(Of Integer)()}
                    For Each g In groups
                        acc = (From a In acc From c In g.Distinct() Where Not a.Contains(c) Select a.Concat({c}).ToArray()).ToList()
                    Next
                    picks.AddRange(acc)
                Case BetMethod.Wheel
                    Dim axis = AxisCars.Distinct().ToList()
                    Dim others = Opponents.Distinct().Where(Function(c) Not axis.Contains(c)).OrderBy(Function(c) c).ToList()
                    ' With no axis, or an axis that fills every position, no combinations are
                    ' produced. Validate reports both cases.
                    If axis.Count = 0 OrElse axis.Count >= count Then Return New List(Of String)()
                    ' Positions are enforced only for an ordered, non-Multi wheel with one
                    ' position per axis car. Otherwise an ordered wheel keeps every arrangement
                    ' that contains all axis cars.
                    Dim fixedPositions = ordered AndAlso Not Multi AndAlso AxisPositions.Count = axis.Count
                    For Each p In Arrangements(axis.Concat(others).Distinct().ToList(), count)
                        ' Every pick must contain all the axis cars. Only the opponents fill the
                        ' remaining positions.
                        If Not axis.All(Function(a) p.Contains(a)) Then Continue For
                        If fixedPositions Then
                            Dim fits = True
                            For i = 0 To axis.Count - 1
                                ' For example, in a three-car ordered wheel with axis 1 at
                                ' position 2 and opponents {2,3}, only 2-1-3 and 3-1-2 survive.
                                If AxisPositions(i) < 1 OrElse AxisPositions(i) > count OrElse p(AxisPositions(i) - 1) <> axis(i) Then fits = False
                            Next
                            If Not fits Then Continue For
                        ElseIf Not ordered AndAlso Not IsAscending(p) Then
                            Continue For
                        End If
                        picks.Add(p)
                    Next
            End Select
            ' Unordered picks are sorted before formatting. The texts are then deduplicated and
            ' ordered by BetTypeInfo.CombinationOrder.
            Return picks.Select(Function(p) BetTypeInfo.FormatCombination(BetType, If(ordered, p, p.OrderBy(Function(c) c).ToArray()))).
                Distinct().OrderBy(Function(c) BetTypeInfo.CombinationOrder(c)).ToList()
        End Function

        ''' <summary>展開した組番を、1点の金額ごとに1つの注文にまとめる。組番がなければ空。</summary>
        Public Function ToOrders(race As RaceKey, unitYen As Integer, source As String) As IReadOnlyList(Of BetOrder)
            ' For example, Amounts {1-2-3: 500} with unitYen 100 and the expansion 1-2-3, 1-2-4
            ' gives two orders: 500 yen for 1-2-3 and 100 yen for 1-2-4. A key in Amounts only
            ' applies when its text matches exactly.
            Return Expand().GroupBy(Function(c) AmountOf(c, unitYen)).
                Select(Function(g) New BetOrder With {
                    .Race = race, .BetType = BetType, .UnitYen = g.Key, .Source = source,
                    .Combinations = g.ToList()}).ToList()
        End Function

        ''' <summary>選び方の足りないところ・買えないところ（画面に赤字で出す文）。なければ空。</summary>
        Public Function Validate() As IEnumerable(Of String)
            Dim problems As New List(Of String)
            Dim count = BetTypeInfo.CarCount(BetType)
            Dim unit = If(BetTypeInfo.IsBracket(BetType), "枠", "車")
            Select Case Method
                Case BetMethod.Normal
                    ' An empty list and invalid entries are checked separately, so both can be
                    ' reported together.
                    If Combinations.Count = 0 Then problems.Add("組番を入力してください")
                    Dim wrong = Combinations.Where(Function(c) Not PurchaseGuard.IsValidCombination(BetType, c)).Distinct().ToList()
                    If wrong.Count > 0 Then problems.Add($"{BetTypeInfo.DisplayName(BetType)}の組番として正しくありません: {String.Join(" ", wrong)}")
                Case BetMethod.Box
                    ' At least CarCount distinct cars are needed, for example three for a
                    ' three-car type.
                    If BoxCars.Distinct().Count() < count Then problems.Add($"ボックスは{count}{unit}以上選んでください")
                Case BetMethod.Formation
                    Dim labels = FormationLabels(BetType)
                    Dim groups = {First, Second, Third}
                    For i = 0 To count - 1
                        If groups(i).Count = 0 Then problems.Add($"{labels(i)}の{unit}を選んでください")
                    Next
                    ' Expand runs only when every group has cars. It catches groups that cannot
                    ' form any pick together, such as first {1} and second {1}.
                    If problems.Count = 0 AndAlso Expand().Count = 0 Then problems.Add("組み合わせができません（同じ車は1つの買い目に2度入りません）")
                Case BetMethod.Wheel
                    Dim axis = AxisCars.Distinct().ToList()
                    ' Opponents that are also axis cars do not count toward the needed number.
                    Dim others = Opponents.Distinct().Count(Function(c) Not axis.Contains(c))
                    If axis.Count = 0 Then
                        problems.Add("軸を選んでください")
                    ElseIf axis.Count >= count Then
                        problems.Add($"軸は{count - 1}車までです")
                    ElseIf others < count - axis.Count Then
                        problems.Add(If(others = 0, "相手を選んでください", $"相手は{count - axis.Count}車以上選んでください"))
                    End If
                    ' Without Multi an ordered wheel needs one distinct finishing position per axis car.
                    If axis.Count > 0 AndAlso BetTypeInfo.IsOrdered(BetType) AndAlso Not Multi AndAlso
                       (AxisPositions.Count <> axis.Count OrElse AxisPositions.Distinct().Count() <> axis.Count OrElse
                        AxisPositions.Any(Function(p) p < 1 OrElse p > count)) Then problems.Add("軸の着を選んでください")
            End Select
            Return problems
        End Function

        ''' <summary>展開で除いた・まとめた買い目の知らせ（画面に注意書きとして出す文）。なければ空。</summary>
        Public Function Notes() As IReadOnlyList(Of String)
            Dim found As New List(Of String)
            Select Case Method
                Case BetMethod.Normal
                    ' Lists each combination that was entered more than once, matching the
                    ' Distinct in Expand.
                    Dim twice = Combinations.GroupBy(Function(c) c).Where(Function(g) g.Count() > 1).Select(Function(g) g.Key).ToList()
                    If twice.Count > 0 Then found.Add($"同じ組番が2度以上あるので1点にまとめました: {String.Join(" ", twice)}")
                Case BetMethod.Formation
                    ' raw is the product of the distinct counts in the used groups, kept in Long,
                    ' and left is what Expand kept. For example, first {1,2} and second {1,3} give
                    ' raw 4, left 3, and one pick removed.
                    Dim raw = {First, Second, Third}.Take(BetTypeInfo.CarCount(BetType)).Aggregate(1L, Function(n, g) n * g.Distinct().Count())
                    Dim left = Expand().Count
                    ' No note is added when nothing is left, because Validate reports that case.
                    If left > 0 AndAlso raw > left Then
                        found.Add(If(BetTypeInfo.IsOrdered(BetType),
                                     $"同じ車が2つの着に入る並び（{raw - left}通り）は除きました",
                                     $"同じ車が2度入るもの・重なる組み合わせ（{raw - left}通り）を除いて{left}点です"))
                    End If
                Case BetMethod.Wheel
                    ' Uses the raw AxisCars list, so duplicates there do not matter for this
                    ' check.
                    Dim both = Opponents.Distinct().Where(Function(c) AxisCars.Contains(c)).ToList()
                    If both.Count > 0 Then found.Add($"軸の車は相手に入れません（{String.Join("・", both)}）")
            End Select
            Return found
        End Function

        ''' <summary>cars から count 車を取り出す全ての並び。</summary>
        Private Shared Function Arrangements(cars As IList(Of Integer), count As Integer) As IEnumerable(Of Integer())
            ' Starts from one empty pick and extends each pick by every unused car, once per
            ' position. The result has n!/(n-count)! picks, so 4 cars taken 3 at a time give 24. A
            ' count of 0 gives one empty pick.
            Dim acc As IEnumerable(Of Integer()) = {Array.Empty(Of Integer)()}
            For i = 1 To count
                acc = (From a In acc From c In cars Where Not a.Contains(c) Select a.Concat({c}).ToArray()).ToList()
            Next
            Return acc
        End Function

        Private Shared Function IsAscending(p As Integer()) As Boolean
            ' Equal neighbours count as ascending.
            For i = 1 To p.Length - 1
                If p(i) < p(i - 1) Then Return False
            Next
            Return True
        End Function
    End Class

End Namespace
