' Implements IBetAssistant without placing any vote: PrepareAsync only totals the orders and
' returns an already completed Prepared result.
Option Strict On
Option Explicit On

Imports System.Threading
Imports System.Threading.Tasks

Namespace Purchase

    ''' <summary>記録のみ（投票操作をしない実装）。</summary>
    Public NotInheritable Class RecordOnlyAssistant
        Implements IBetAssistant

        Public Function PrepareAsync(orders As IReadOnlyList(Of BetOrder),
                                     mode As VoteMode,
                                     ct As CancellationToken) As Task(Of BetPrepareResult) Implements IBetAssistant.PrepareAsync
            ' The sum is taken as Long and capped at Integer.MaxValue before CInt, so a total
            ' above that reports 2147483647 instead of overflowing.
            Dim total = orders.Sum(Function(o) o.TotalYenLong)
            Return Task.FromResult(New BetPrepareResult With {
                .Status = LedgerStatus.Prepared,
                .TotalYen = CInt(Math.Min(total, Integer.MaxValue)),
                .Message = "記録のみ（投票はしていません）"
            })
        End Function
    End Class

End Namespace
