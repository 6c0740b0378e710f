Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Purchase

Namespace Results

    ''' <summary>購入記録とレース結果の突き合わせ。</summary>
    Public Module Judger

        ''' <summary>
        ''' 当たった買い目ごとに1つの文（「3連単 1-2-3 12,340円」、払戻は 100円あたりの配当 × 1点の金額 ÷ 100）。
        ''' はずれ・買えていない記録（失敗・動作確認）は空。
        ''' </summary>
        Public Function JudgeEntry(entry As LedgerEntry, result As RaceResult) As IEnumerable(Of String)
            If entry Is Nothing OrElse result Is Nothing OrElse Not entry.CountsAsSpent Then Return Array.Empty(Of String)()
            Return (From p In result.PayoutsOf(entry.BetType)
                    Where entry.Combinations.Contains(p.Combination)
                    Select $"{BetTypeInfo.DisplayName(entry.BetType)} {p.Combination} {CLng(p.PayoutYen) * entry.UnitYen \ 100:#,0}円").ToList()
        End Function

    End Module

End Namespace
