Imports BrisaNix.Core.Models

Namespace Purchase

    ''' <summary>
    ''' 車券の画面で選んだ買い方（券種・方式と、方式ごとの車の選び方）。<see cref="Expand"/> で組番に展開する。
    ''' </summary>
    Public NotInheritable Class BetSelection
        Public Property BetType As BetType
        Public Property Method As BetMethod
        ''' <summary>通常（組番を1点ずつ）の組番。</summary>
        Public Property Combinations As New List(Of String)
        ''' <summary>行ごとの金額（「500円」と書いた行の組番 → 1点の円）。</summary>
        Public Property Amounts As New Dictionary(Of String, Integer)
        Public Property BoxCars As New List(Of Integer)
        Public Property First As New List(Of Integer)
        Public Property Second As New List(Of Integer)
        Public Property Third As New List(Of Integer)
        ''' <summary>ながしの軸の車。</summary>
        Public Property AxisCars As New List(Of Integer)
        ''' <summary>着順ありのながしで、軸の車を置く着（1始まり、AxisCars と同じ順）。マルチでは空。</summary>
        Public Property AxisPositions As New List(Of Integer)
        Public Property Opponents As New List(Of Integer)
        ''' <summary>ながしのマルチ（軸と相手の着順を問わない）。</summary>
        Public Property Multi As Boolean

        ''' <summary>1点の金額として使えるか（100円単位で 100〜99,900円）。</summary>
        Public Shared Function IsValidUnit(unitYen As Integer) As Boolean
            Return unitYen >= 100 AndAlso unitYen Mod 100 = 0 AndAlso unitYen \ 100 <= Voting.VoteCartScript.MaxUnits
        End Function

        ''' <summary>この組番の1点の金額。行ごとの金額があればそれ、なければ unitYen。</summary>
        Public Function AmountOf(combination As String, unitYen As Integer) As Integer
            Dim yen As Integer
            Return If(Amounts.TryGetValue(combination, yen), yen, unitYen)
        End Function

        ''' <summary>選び方を組番（券種どおりの書き方）に展開する。重複は1点にまとめる。</summary>
        Public Function Expand() As IReadOnlyList(Of String)
            Dim count = BetTypeInfo.CarCount(BetType)
            Dim ordered = BetTypeInfo.IsOrdered(BetType)
            Dim picks As New List(Of Integer())
            Select Case Method
                Case BetMethod.Normal
                    Return Combinations.Distinct().ToList()
                Case BetMethod.Box
                    Dim cars = BoxCars.Distinct().OrderBy(Function(c) c).ToList()
                    picks.AddRange(Arrangements(cars, count).Where(Function(p) ordered OrElse IsAscending(p)))
                Case BetMethod.Formation
                    Dim groups = {First, Second, Third}.Take(count).ToList()
                    Dim acc As New List(Of Integer()) From {Array.Empty(Of Integer)()}
                    For Each g In groups
                        acc = (From a In acc From c In g.Distinct() Where Not a.Contains(c) Select a.Concat({c}).ToArray()).ToList()
                    Next
                    picks.AddRange(acc)
                Case BetMethod.Wheel
                    Dim axis = AxisCars.Distinct().ToList()
                    Dim others = Opponents.Distinct().Where(Function(c) Not axis.Contains(c)).OrderBy(Function(c) c).ToList()
                    If axis.Count = 0 OrElse axis.Count >= count Then Return New List(Of String)()
                    Dim fixedPositions = ordered AndAlso Not Multi AndAlso AxisPositions.Count = axis.Count
                    For Each p In Arrangements(axis.Concat(others).Distinct().ToList(), count)
                        If Not axis.All(Function(a) p.Contains(a)) Then Continue For
                        If fixedPositions Then
                            Dim fits = True
                            For i = 0 To axis.Count - 1
                                If AxisPositions(i) < 1 OrElse AxisPositions(i) > count OrElse p(AxisPositions(i) - 1) <> axis(i) Then fits = False
                            Next
                            If Not fits Then Continue For
                        ElseIf Not ordered AndAlso Not IsAscending(p) Then
                            Continue For
                        End If
                        picks.Add(p)
                    Next
            End Select
            Return picks.Select(Function(p) BetTypeInfo.FormatCombination(BetType, If(ordered, p, p.OrderBy(Function(c) c).ToArray()))).
                Distinct().OrderBy(Function(c) BetTypeInfo.CombinationOrder(c)).ToList()
        End Function

        ''' <summary>展開した組番を、1点の金額ごとに1つの注文にまとめる。組番がなければ空。</summary>
        Public Function ToOrders(race As RaceKey, unitYen As Integer, source As String) As IReadOnlyList(Of BetOrder)
            Return Expand().GroupBy(Function(c) AmountOf(c, unitYen)).
                Select(Function(g) New BetOrder With {
                    .Race = race, .BetType = BetType, .UnitYen = g.Key, .Source = source,
                    .Combinations = g.ToList()}).ToList()
        End Function

        ''' <summary>cars から count 車を取り出す全ての並び。</summary>
        Private Shared Function Arrangements(cars As IList(Of Integer), count As Integer) As IEnumerable(Of Integer())
            Dim acc As IEnumerable(Of Integer()) = {Array.Empty(Of Integer)()}
            For i = 1 To count
                acc = (From a In acc From c In cars Where Not a.Contains(c) Select a.Concat({c}).ToArray()).ToList()
            Next
            Return acc
        End Function

        Private Shared Function IsAscending(p As Integer()) As Boolean
            For i = 1 To p.Length - 1
                If p(i) < p(i - 1) Then Return False
            Next
            Return True
        End Function
    End Class

End Namespace
