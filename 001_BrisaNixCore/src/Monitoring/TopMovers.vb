Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Settings

Namespace Monitoring

    ''' <summary>オッズ表の1行（組番ごとの変化率と、下落 TOP の順位）。</summary>
    Public NotInheritable Class OddsRow
        ''' <summary>
        ''' Copied from the current snapshot's ranked entry. It also breaks ties between equal drops
        ''' in the top ranking.
        ''' </summary>
        Public Property Popularity As Integer
        Public Property Combination As String = ""
        Public Property Odds As OddsValue
        ''' <summary>前回の値からの変化率（%）。下がれば負。比べる値がなければ Nothing。</summary>
        Public Property PrevPct As Double?
        ''' <summary>5分前（その時点で最新だった値）からの変化率（%）。</summary>
        Public Property FiveMinPct As Double?
        ''' <summary>監視を始めたときの値からの変化率（%）。</summary>
        Public Property StartPct As Double?
        ''' <summary>設定の基準（TopBasis）での変化率（%）。</summary>
        Public Property TopPct As Double?
        ''' <summary>下落 TOP の順位（1 から）。対象外は 0。</summary>
        Public Property TopRank As Integer
    End Class

    ''' <summary>オッズの推移から、急に下がった買い目を選ぶ。</summary>
    Public Module TopMovers

        ''' <summary>
        ''' A snapshot counts as the five-minutes-ago value only if it was fetched at least this
        ''' long before the current one.
        ''' </summary>
        Private ReadOnly FiveMinutes As TimeSpan = TimeSpan.FromMinutes(5)

        ''' <summary>series(index) の人気順の行。変化率は series(index) より前の値と比べる。</summary>
        Public Function BuildRows(series As IReadOnlyList(Of OddsSnapshot), index As Integer,
                                  thresholds As MoverSettings) As IReadOnlyList(Of OddsRow)
            Dim rows As New List(Of OddsRow)
            ' A missing series or an out-of-range index returns an empty list instead of throwing.
            If series Is Nothing OrElse index < 0 OrElse index >= series.Count Then Return rows
            Dim current = series(index)
            ' At index 0 there is no earlier snapshot, so previous, first and fiveAgo are all
            ' Nothing and every percentage on that snapshot's rows is Nothing.
            Dim previous = If(index > 0, series(index - 1), Nothing)
            Dim first = If(index > 0, series(0), Nothing)
            ' The newest snapshot fetched at least five minutes earlier holds the odds of five minutes ago.
            Dim fiveAgo = Enumerable.Range(0, index).Select(Function(i) series(i)).
                LastOrDefault(Function(s) s.FetchedAt <= current.FetchedAt - FiveMinutes)

            For Each r In current.Ranked()
                Dim row As New OddsRow With {
                    .Popularity = r.Popularity, .Combination = r.Combination, .Odds = r.Odds,
                    .PrevPct = Change(previous, r), .FiveMinPct = Change(fiveAgo, r), .StartPct = Change(first, r)}
                ' TopBasis only chooses which change drives the ranking. Any value other than
                ' SinceStart or Previous uses the five-minute change.
                Select Case thresholds.TopBasis
                    Case TopMoverBasis.SinceStart : row.TopPct = row.StartPct
                    Case TopMoverBasis.Previous : row.TopPct = row.PrevPct
                    Case Else : row.TopPct = row.FiveMinPct
                End Select
                rows.Add(row)
            Next

            ' Only real drops count: at least TopMinDropPct down, current odds within MaxOdds.
            Dim ranked = rows.Where(Function(x) x.Odds.IsAvailable AndAlso x.Odds.Value <= thresholds.MaxOdds AndAlso
                                                x.TopPct.HasValue AndAlso x.TopPct.Value < 0 AndAlso -x.TopPct.Value >= thresholds.TopMinDropPct).
                OrderBy(Function(x) x.TopPct.Value).ThenBy(Function(x) x.Popularity).
                Take(Math.Max(0, thresholds.TopCount)).ToList()
            ' The ranks are written onto the same row objects held in rows, so the returned list
            ' carries them, and rows outside the top keep 0. For example, with TopCount 3 and
            ' drops of -20, -15 (popularity 5), -15 (popularity 2) and -8, the ranks are 1, 3, 2
            ' and 0. A negative TopCount is treated as 0.
            For i = 0 To ranked.Count - 1
                ranked(i).TopRank = i + 1
            Next
            Return rows
        End Function

        ' (now / then - 1) in percent; Nothing when either side has no odds.
        Private Function Change(earlier As OddsSnapshot, now As RankedOdds) As Double?
            Dim before As OddsValue
            ' If the combination is missing from the earlier snapshot, or either value is
            ' unavailable, the result is Nothing and the row is kept out of the ranking.
            If earlier Is Nothing OrElse Not now.Odds.IsAvailable OrElse
               Not earlier.Values.TryGetValue(now.Combination, before) OrElse Not before.IsAvailable Then Return Nothing
            ' For example, 4.0 earlier and 3.0 now gives (3.0 / 4.0 - 1) * 100 = -25, a 25% drop.
            Return (now.Odds.Value / before.Value - 1) * 100
        End Function

    End Module

End Namespace
