' Holds a keirin race forecast and turns its per-car win probabilities into probability tables for
' each bet type. Exacta and Trifecta spread the first car's Win over the possible followers. Each
' follower gets a weight: its Win raised to a configured power, scaled by line-position factors
' from ForecastParams. Quinella, Trio and Wide add those ordered results together under unordered
' keys. SetLines must run before any line-aware weighting while HasLines is True. Trifecta caches
' its table, so Cars, Win and the lines should be settled before its first call.
Imports BrisaNix.Core.Models

Namespace Forecast
''' <summary>
''' 競輪予想の出力。カテゴリ・勝率・ライン・買い目確率・荒れ度。
''' </summary>
Public NotInheritable Class RaceForecast
    Private ReadOnly _p As ForecastParams
    ''' <summary>
    ''' Car number mapped to the index of its line in Lines. The companion map gives the position
    ''' within that line, with 0 at the front.
    ''' </summary>
    Private ReadOnly _lineOf As New Dictionary(Of Integer, Integer)
    Private ReadOnly _posOf As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Filled by Trifecta's first call; nothing here clears it, so later changes to Cars, Win or
    ''' lines are not reflected.
    ''' </summary>
    Private _trifecta As Dictionary(Of String, Double)

    Friend Sub New(p As ForecastParams)
        _p = p
    End Sub

    Public ReadOnly Property Version As String
        Get
            Return _p.Version
        End Get
    End Property

    ''' <summary>判定カテゴリ。</summary>
    Public Property Category As RaceCategory
    ''' <summary>全選手の車番。</summary>
    Public Property Cars As New List(Of Integer)
    ''' <summary>車番→1着確率。</summary>
    Public Property Win As New Dictionary(Of Integer, Double)
    ''' <summary>ライン。各ラインは並び順（先頭が前）の車番リスト。</summary>
    Public Property Lines As New List(Of List(Of Integer))
    Public Property Lead As New List(Of Double)
    ''' <summary>ラインが有効な場合のみ True（スジ判定に使用）。</summary>
    Public Property HasLines As Boolean

    Friend Sub SetLines(lines As List(Of List(Of Integer)))
        Me.Lines = lines
        _lineOf.Clear()
        _posOf.Clear()
        ' A car listed in two lines keeps the last line and position seen. A car in no line gets
        ' no entry, and IsBehind or SameLine would throw for it once HasLines is True.
        For li As Integer = 0 To lines.Count - 1
            For p As Integer = 0 To lines(li).Count - 1
                _lineOf(lines(li)(p)) = li
                _posOf(lines(li)(p)) = p
            Next
        Next
    End Sub

    ''' <summary>荒れ度（大きいほど荒れやすい）。</summary>
    Public Property Rough As Integer
    ''' <summary>荒れ度を押し上げた要因。</summary>
    Public Property RoughReasons As New List(Of String)

    ''' <summary>参考情報。</summary>
    Public Property Notes As New List(Of String)

    ''' <summary>見送り判定。</summary>
    Public Property Skip As Boolean
    ''' <summary>最高スコアの車番。</summary>
    Public Property TopScoreCar As Integer
    ''' <summary>1位と2位のスコア差。</summary>
    Public Property ScoreGap As Double = Double.NaN

    Private Function IsBehind(i As Integer, j As Integer) As Boolean
        ' True only for the immediate follower in the same line. For the line [3,7,1],
        ' IsBehind(3,7) is True but IsBehind(3,1) is False.
        Return HasLines AndAlso _lineOf(i) = _lineOf(j) AndAlso _posOf(j) = _posOf(i) + 1
    End Function

    Private Function SameLine(i As Integer, j As Integer) As Boolean
        Return HasLines AndAlso _lineOf(i) = _lineOf(j)
    End Function

    ''' <summary>2着候補の重み（スジ補正付き）。</summary>
    Private Function SecondWeight(i As Integer, j As Integer) As Double
        Dim adj As Double = 1.0
        ' The order of checks matters: the car directly behind i gets SujiBehind, the car directly
        ' ahead gets SujiAhead, and only more distant line-mates get SujiSame. Unrelated cars keep
        ' 1.0.
        If IsBehind(i, j) Then
            adj = _p.SujiBehind
        ElseIf IsBehind(j, i) Then
            adj = _p.SujiAhead
        ElseIf SameLine(i, j) Then
            adj = _p.SujiSame
        End If
        Return (Win(j) ^ _p.SecondPow) * adj
    End Function

    ''' <summary>3着候補の重み（スジ補正付き）。</summary>
    Private Function ThirdWeight(i As Integer, j As Integer, k As Integer) As Double
        Dim adj As Double = 1.0
        ' A third car directly behind either of the first two gets ThirdBehind, which takes
        ' precedence over the looser same-line factor.
        If IsBehind(j, k) OrElse IsBehind(i, k) Then
            adj = _p.ThirdBehind
        ElseIf SameLine(i, k) OrElse SameLine(j, k) Then
            adj = _p.ThirdSame
        End If
        Return (Win(k) ^ _p.ThirdPow) * adj
    End Function

    ''' <summary>2車単。各順列のキーと確率。</summary>
    Public Function Exacta() As Dictionary(Of String, Double)
        Dim d As New Dictionary(Of String, Double)
        For Each i As Integer In Cars
            Dim rest As List(Of Integer) = Cars.Where(Function(c) c <> i).ToList()
            ' Dividing by this total makes the second-place shares for each leader i sum to
            ' Win(i). For example, Win(i)=0.4 with weights 0.06, 0.02 and 0.02 gives a total of
            ' 0.1, so the pair (i, first rival) gets 0.4*0.06/0.1=0.24.
            Dim sum As Double = rest.Sum(Function(j) SecondWeight(i, j))
            ' A non-positive total would break the division, so that leader is dropped and the
            ' whole table then sums to less than the total of Win.
            If sum <= 0 Then Continue For
            For Each j As Integer In rest
                d(BetTypeInfo.FormatCombination(BetType.Exacta, New Integer() {i, j})) = Win(i) * SecondWeight(i, j) / sum
            Next
        Next
        Return d
    End Function

    ''' <summary>3連単。各順列のキーと確率。</summary>
    Public Function Trifecta() As Dictionary(Of String, Double)
        If _trifecta IsNot Nothing Then Return _trifecta
        Dim d As New Dictionary(Of String, Double)
        ' With fewer than three cars an empty table is built and cached.
        If Cars.Count >= 3 Then
            For Each i As Integer In Cars
                Dim s1 As List(Of Integer) = Cars.Where(Function(c) c <> i).ToList()
                Dim sum1 As Double = s1.Sum(Function(j) SecondWeight(i, j))
                If sum1 <= 0 Then Continue For
                For Each j As Integer In s1
                    ' The same ordered-pair probability that Exacta yields for (i, j).
                    Dim p12 As Double = Win(i) * SecondWeight(i, j) / sum1
                    Dim s2 As List(Of Integer) = s1.Where(Function(c) c <> j).ToList()
                    Dim sum2 As Double = s2.Sum(Function(k) ThirdWeight(i, j, k))
                    If sum2 <= 0 Then Continue For
                    For Each k As Integer In s2
                        d(BetTypeInfo.FormatCombination(BetType.Trifecta, New Integer() {i, j, k})) = p12 * ThirdWeight(i, j, k) / sum2
                    Next
                Next
            Next
        End If
        _trifecta = d
        Return d
    End Function

    ''' <summary>3連複。各組のキーと確率（3連単の確率を合算）。</summary>
    Public Function Trio() As Dictionary(Of String, Double)
        Dim d As New Dictionary(Of String, Double)
        For Each kv As KeyValuePair(Of String, Double) In Trifecta()
            Dim key As String = BetTypeInfo.FormatCombination(BetType.Trio,
                BetTypeInfo.ParseCombination(kv.Key).OrderBy(Function(c) c))
            ' Nothing for a Double is 0, and a missing key leaves cur at 0, so the first finish
            ' seen simply stores its own value.
            Dim cur As Double = Nothing
            d.TryGetValue(key, cur)
            d(key) = cur + kv.Value
        Next
        Return d
    End Function

    ''' <summary>2車複。各組のキーと確率（2車単の確率を合算）。</summary>
    Public Function Quinella() As Dictionary(Of String, Double)
        Dim d As New Dictionary(Of String, Double)
        For Each kv As KeyValuePair(Of String, Double) In Exacta()
            Dim key As String = BetTypeInfo.FormatCombination(BetType.Quinella,
                BetTypeInfo.ParseCombination(kv.Key).OrderBy(Function(c) c))
            Dim cur As Double = Nothing
            d.TryGetValue(key, cur)
            d(key) = cur + kv.Value
        Next
        Return d
    End Function

    ''' <summary>ワイド。各対のキーと確率（3連単の確率を合算）。</summary>
    Public Function Wide() As Dictionary(Of String, Double)
        Dim d As New Dictionary(Of String, Double)
        For Each kv As KeyValuePair(Of String, Double) In Trifecta()
            Dim c As Integer() = BetTypeInfo.ParseCombination(kv.Key)
            ' Loops over the position pairs (0,1), (0,2) and (1,2). Each ordered finish adds its
            ' probability to all three pairs, so a pair's value is the chance both cars finish in
            ' the top three.
            For pick As Integer = 0 To 1
                For j As Integer = pick + 1 To 2
                    Dim key As String = BetTypeInfo.FormatCombination(BetType.Wide, New Integer() {Math.Min(c(pick), c(j)), Math.Max(c(pick), c(j))})
                    Dim cur As Double = Nothing
                    d.TryGetValue(key, cur)
                    d(key) = cur + kv.Value
                Next
            Next
        Next
        Return d
    End Function

    ''' <summary>確率が高い順の上位n件（同確率なら組み合わせ順）。</summary>
    Public Shared Function Top(probs As Dictionary(Of String, Double), n As Integer) As List(Of KeyValuePair(Of String, Double))
        ' Sorting ties by CombinationOrder keeps the list deterministic when probabilities are
        ' equal.
        Return probs.OrderByDescending(Function(kv) kv.Value).
            ThenBy(Function(kv) BetTypeInfo.CombinationOrder(kv.Key)).Take(n).ToList()
    End Function
End Class
End Namespace
