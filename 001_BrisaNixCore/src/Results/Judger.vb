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
            ' ToList builds the sentences at once, so the result does not depend on the entry
            ' changing later.
            Return HitPayouts(entry, result).
                Select(Function(p) $"{BetTypeInfo.DisplayName(entry.BetType)} {p.Combination} {ReturnYen(entry, p):#,0}円").ToList()
        End Function

        ''' <summary>当たった払戻の行。はずれ・買えていない記録（失敗・動作確認）は空。</summary>
        Public Function HitPayouts(entry As LedgerEntry, result As RaceResult) As IReadOnlyList(Of PayoutEntry)
            ' An empty list comes back for a missing entry or result and for records that do not
            ' count as spent.
            If entry Is Nothing OrElse result Is Nothing OrElse Not entry.CountsAsSpent Then Return Array.Empty(Of PayoutEntry)()
            ' Every payout of the bet type whose combination is among the entry's combinations is
            ' kept, so one entry can yield several hit rows.
            Return result.PayoutsOf(entry.BetType).Where(Function(p) entry.Combinations.Contains(p.Combination)).ToList()
        End Function

        ''' <summary>1点の金額で買ったときの払戻（100円あたりの配当 × 1点の金額 ÷ 100）。</summary>
        Public Function ReturnYen(entry As LedgerEntry, payout As PayoutEntry) As Long
            ' CLng makes the product a Long before the integer division; e.g. a payout of 1,234
            ' yen per 100 with a unit of 300 yen gives 1234 × 300 \ 100 = 3,702 yen, with any
            ' fraction dropped.
            Return CLng(payout.PayoutYen) * entry.UnitYen \ 100
        End Function

    End Module

End Namespace
