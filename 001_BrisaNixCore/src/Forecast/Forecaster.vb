' Turns a race card into win probabilities and "rough race" reasons. Build drops absent cars and
' cars numbered zero or below. It adjusts each score by the class change and turns scores into
' exponential strengths. It then splits win chances either by strength alone or, when lines are
' known, as a mix of "line j leads" scenarios. PositionMult, LegWeight, ClassShift and ClassFade
' supply the weights, and every tuning value comes from ForecastParams.
Imports BrisaNix.Core.Models

Namespace Forecast
''' <summary>並び予想: ライン選手を強さ比例 + 番手ブースト + 脚質重みで配分する。</summary>
Public Module Forecaster
    Public ReadOnly DefaultParams As New ForecastParams()

    ''' <summary>今回の出走表から並び予想を組み立てる。</summary>
    Public Function Build(input As ForecastInput, Optional p As ForecastParams = Nothing) As RaceForecast
        If p Is Nothing Then p = DefaultParams

        Dim result As New RaceForecast(p)

        ' Result.Cars keeps this car-number order, and every later loop and dictionary is keyed by
        ' these car numbers.
        Dim racers = input.Racers.Where(Function(r) Not r.Absent AndAlso r.Car > 0).OrderBy(Function(r) r.Car).ToList()
        result.Cars = racers.Select(Function(r) r.Car).ToList()

        If racers.Count = 0 Then
            result.Skip = True
            result.Notes.Add("出走表なし")
            Return result
        End If

        If input.Racers.Any(Function(r) r.Absent) Then result.Notes.Add("欠車あり")

        ' A race counts as girls when every remaining rank starts with L or the class name has
        ' either marker. Otherwise fewer than 8 cars means Men7 and 8 or more means Men9.
        Dim girls = racers.All(Function(r) r.Rank.StartsWith("L", StringComparison.OrdinalIgnoreCase)) _
            OrElse input.ClassName.Contains("Ｌ級") OrElse input.ClassName.Contains("ガールズ")
        result.Category = If(girls, RaceCategory.Girls, If(racers.Count < 8, RaceCategory.Men7, RaceCategory.Men9))

        Dim scored = racers.Where(Function(r) Not Double.IsNaN(r.Score) AndAlso r.Score > 0).ToList()
        Dim score As New Dictionary(Of Integer, Double)()
        If scored.Count < racers.Count Then result.Notes.Add("得点なしの選手あり")
        Dim g = ClassFade(input.Race.RaceDate, p)
        For Each r In scored
            ' The class-change bonus is scaled by g, so it weakens as the term goes on. Only cars
            ' with a positive, non-NaN score get an entry here.
            score(r.Car) = r.Score + ClassShift(r.PrevRank, r.Rank, p) * g
        Next

        ' Unscored cars get the lowest known adjusted score minus UnknownScoreBelowMin. If no car
        ' is scored, all of them get 0.
        Dim unknownScore As Double = If(score.Count > 0, score.Values.Min() - p.UnknownScoreBelowMin, 0)
        For Each r In racers
            If Not score.ContainsKey(r.Car) Then score(r.Car) = unknownScore
        Next

        Dim byScore = racers.OrderByDescending(Function(r) score(r.Car)).ToList()
        ' TopScoreCar and ScoreGap are set only when at least two cars have real scores. The rough
        ' check later skips the gap when it is NaN.
        If scored.Count >= 2 Then
            result.TopScoreCar = byScore(0).Car
            result.ScoreGap = score(byScore(0).Car) - score(byScore(1).Car)
        End If

        Dim beta = If(girls, p.BetaGirls, If(result.Category = RaceCategory.Men9, p.BetaMen9, p.BetaMen7))
        Dim mean = score.Values.Average()
        ' Strength is exp(beta × distance from the mean). With beta 0.5, a car 2 points above the
        ' mean gets e^1 ≈ 2.72, against 1.0 for a car at the mean.
        Dim strength = racers.ToDictionary(Function(r) r.Car, Function(r) Math.Exp(beta * (score(r.Car) - mean)))

        Dim lines As New List(Of List(Of Integer))()
        ' Lines are used only outside girls races. Cars not running are dropped, duplicates are
        ' removed and empty lines are discarded. If any line survives, each car left out becomes
        ' its own one-car line.
        If Not girls AndAlso input.Lines.Count > 0 Then
            For Each raw In input.Lines
                Dim l = raw.Where(Function(c) result.Cars.Contains(c)).Distinct().ToList()
                If l.Count > 0 Then lines.Add(l)
            Next
            If lines.Count > 0 Then
                For Each c In result.Cars
                    If Not lines.Any(Function(l) l.Contains(c)) Then lines.Add(New List(Of Integer) From {c})
                Next
            End If
        End If

        result.HasLines = lines.Count > 0
        result.SetLines(lines)
        If Not girls AndAlso Not result.HasLines Then result.Notes.Add("並び予想なし")
        If input.Seri Then result.Notes.Add("競り")
        If racers.Count <= 5 Then result.Notes.Add($"{racers.Count}車立て")

        ' Skip is set by a seri, by five or fewer cars, or by a men's race with no lines. It is
        ' also set earlier when no car remains.
        result.Skip = input.Seri OrElse racers.Count <= 5 OrElse (Not girls AndAlso Not result.HasLines)

        If Not result.HasLines Then
            ' Without lines, win chance is plain strength share. For example, strengths 2, 1 and 1
            ' give 0.5, 0.25 and 0.25.
            Dim total = strength.Values.Sum()
            For Each c In result.Cars
                result.Win(c) = strength(c) / total
            Next
        Else
            Dim byCar = racers.ToDictionary(Function(r) r.Car)
            Dim posWeight As New Dictionary(Of Integer, Double)()
            For Each l In lines
                For i = 0 To l.Count - 1
                    Dim m = PositionMult(l.Count, i, p)
                    If i = 1 Then
                        '番手ブーストは頭とのポイント差で補正
                        Dim diff = Math.Max(-p.BanGapMax, Math.Min(p.BanGapMax, score(l(1)) - score(l(0))))
                        ' The second car's multiplier is scaled by exp(BanGapK × gap), with the
                        ' score gap over the head clamped to ±BanGapMax. A second car stronger
                        ' than its head therefore gets more.
                        m *= Math.Exp(p.BanGapK * diff)
                    End If
                    ' In 9-car races every position weight is raised to Men9LineShrink.
                    If result.Category = RaceCategory.Men9 Then m = m ^ p.Men9LineShrink
                    posWeight(l(i)) = m
                Next
            Next

            '頭の重みは脚質とバック回数で評価する
            Dim leadW = lines.Select(Function(l)
                                         Dim r = byCar(l(0))
                                         ' A head's weight is its running-style weight ×
                                         ' (BackCount+1)^BackPow, times SingleLead for a one-car
                                         ' line. Lead is these weights divided by their sum.
                                         Dim w = LegWeight(r.LegType, p) * ((r.BackCount + 1) ^ p.BackPow)
                                         Return If(l.Count = 1, w * p.SingleLead, w)
                                     End Function).ToList()
            Dim leadSum = leadW.Sum()
            result.Lead = leadW.Select(Function(w) w / leadSum).ToList()

            '競輪場の広さによる頭・番手の補正
            Dim bankLength = BankCatalog.Length(input.Race.PlaceCode)
            ' Bank length picks the short factors at 335 or less, the long factors at 500 or more,
            ' and 1.0 in between.
            Dim bankLead = If(bankLength <= 335, p.BankLeadShort, If(bankLength >= 500, p.BankLeadLong, 1.0))
            Dim bankBan = If(bankLength <= 335, p.BankBanShort, If(bankLength >= 500, p.BankBanLong, 1.0))

            For Each c In result.Cars
                result.Win(c) = 0
            Next
            ' Each line j is the scenario where that line leads. Within it, the head, second and
            ' third get extra boosts, and cars in other lines keep only their base weight. Lead
            ' sums to 1 and each scenario is normalised by chanceSum, so Win over all cars sums to
            ' 1.
            For j = 0 To lines.Count - 1
                Dim chance As New Dictionary(Of Integer, Double)()
                For Each c In result.Cars
                    Dim w = posWeight(c)
                    Dim idx = lines(j).IndexOf(c)
                    If idx = 0 Then w *= p.LeadBoost * bankLead
                    If idx = 1 Then w *= p.BanBoost * bankBan
                    If idx = 2 Then w *= p.ThirdBoost
                    ' The weight is clamped to MinMult..MaxMult before it multiplies strength.
                    chance(c) = strength(c) * Math.Max(p.MinMult, Math.Min(p.MaxMult, w))
                Next
                Dim chanceSum = chance.Values.Sum()
                For Each c In result.Cars
                    result.Win(c) += result.Lead(j) * chance(c) / chanceSum
                Next
            Next
        End If

        '荒れる要素
        If result.Cars.Count >= 8 Then result.RoughReasons.Add($"{result.Cars.Count}車立て")
        If result.HasLines AndAlso lines.Count >= 4 Then result.RoughReasons.Add($"ライン{lines.Count}つ")
        If Not Double.IsNaN(result.ScoreGap) AndAlso result.ScoreGap < p.RoughGap Then
            result.RoughReasons.Add($"得点1位と2位の差が{result.ScoreGap:0.0}点")
        End If
        If result.HasLines AndAlso result.TopScoreCar > 0 Then
            Dim topLine = lines.First(Function(l) l.Contains(result.TopScoreCar))
            If topLine.Count = 1 Then
                result.RoughReasons.Add("得点1位が単騎")
            ElseIf topLine(0) <> result.TopScoreCar Then
                result.RoughReasons.Add("得点1位が番手以降")
            End If
        End If
        ' A graded race adds only the grade reason. The final-day text is checked only for
        ' ungraded races.
        Select Case input.Grade.ToUpperInvariant()
            Case "GP", "G1", "G2", "G3"
                result.RoughReasons.Add($"グレード {input.Grade.ToUpperInvariant()}")
            Case Else
                If input.DayText.Contains("最終") Then result.RoughReasons.Add("最終日")
        End Select

        ' Rough is simply the number of reasons collected above.
        result.Rough = result.RoughReasons.Count
        Return result
    End Function

    ''' <summary>ラインの順位（0始まり）に応じたベース倍率</summary>
    Public Function PositionMult(lineSize As Integer, index As Integer, p As ForecastParams) As Double
        ' Lines of 4 or more share Pos4. An index past the end of the array uses its last entry,
        ' so in a 5-car line index 4 reads Pos4's last value.
        If lineSize <= 1 Then Return p.PosSingle
        Dim a() As Double
        Select Case lineSize
            Case 2 : a = p.Pos2
            Case 3 : a = p.Pos3
            Case Else : a = p.Pos4
        End Select
        Return a(Math.Min(index, a.Length - 1))
    End Function

    Private Function LegWeight(leg As String, p As ForecastParams) As Double
        ' The checks run in the order shown, and the first matching character wins.
        If leg.Contains("逃") Then Return p.LegNige
        If leg.Contains("両") Then Return p.LegRyo
        If leg.Contains("追") Then Return p.LegOi
        Return p.LegUnknown
    End Function

    ''' <summary>級を数値化（A3=1 … S=3）。不明は0</summary>
    Public Function ClassLevel(rank As String) As Integer
        ' A null rank counts as empty. Any rank starting with S is 3, A1 or A2 is 2, A3 is 1, and
        ' anything else (such as L ranks) is 0.
        Dim r = (If(rank, "")).Trim().ToUpperInvariant()
        If r.StartsWith("S") Then Return 3
        If r = "A1" OrElse r = "A2" Then Return 2
        If r = "A3" Then Return 1
        Return 0
    End Function

    ''' <summary>前走から今走への級の移動による強さの補正</summary>
    Public Function ClassShift(prevRank As String, rank As String, p As ForecastParams) As Double
        Dim a = ClassLevel(prevRank)
        Dim b = ClassLevel(rank)
        ' The shift is zero when either class is unknown or unchanged. Moving from A3 to S gives
        ' ClassGapA + ClassGapS, and moving down gives the negative.
        If a = 0 OrElse b = 0 OrElse a = b Then Return 0
        Dim gap = Function(level As Integer) As Double
                      If level = 3 Then Return p.ClassGapA + p.ClassGapS
                      If level = 2 Then Return p.ClassGapA
                      Return 0
                  End Function
        Return gap(b) - gap(a)
    End Function

    ''' <summary>級の移動による補正の減衰係数（期の始まり（1月・7月）から一定期間で消える）</summary>
    Public Function ClassFade(day As Date, p As ForecastParams) As Double
        Dim since = If(day.Month >= 7, New Date(day.Year, 7, 1), New Date(day.Year, 1, 1))
        ' Months are counted from 1 January or 1 July, with 30.4 days to a month. On 15 October
        ' that is 106 days, or 3.49 months. With ClassFadeMonths of 6 the factor would be about
        ' 0.42, and it stays within 0..1.
        Dim months = (day.Date - since).TotalDays / 30.4
        Return Math.Max(0.0, Math.Min(1.0, 1 - months / p.ClassFadeMonths))
    End Function
End Module
End Namespace
