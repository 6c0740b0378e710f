' PrepareAsync posts the work to the UI thread with BeginInvoke and returns a task that completes
' with RunAsync's outcome or exception. RunAsync checks the orders, turns them into cart items
' priced through the odds lookup, opens the form and fills its cart. A confirmed submission then
' closes the form in the background.
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Purchase
Imports BrisaNix.Core.Voting

''' <summary>
''' 投票サイトへの購入補助。買い目を VoteForm に渡し、カートへ貼り込む。
''' UI スレッドで VoteForm を開き、結果をタスクとして返す。
''' </summary>
Friend NotInheritable Class VoteSiteAssistant
    Implements IBetAssistant

    Private ReadOnly _ui As Control ' UI スレッドでのスケジューリング先
    Private ReadOnly _openForm As Func(Of VoteForm) ' 投票サイト画面を開く（必要なら作成して返す）
    Private ReadOnly _oddsOf As Func(Of RaceKey, BetType, String, OddsValue?) ' 1 点のオッズ

    Public Sub New(ui As Control, openForm As Func(Of VoteForm), oddsOf As Func(Of RaceKey, BetType, String, OddsValue?))
        _ui = ui
        _openForm = openForm
        _oddsOf = oddsOf
    End Sub

    Public Function PrepareAsync(orders As IReadOnlyList(Of BetOrder), mode As VoteMode, ct As Threading.CancellationToken) As Task(Of BetPrepareResult) Implements IBetAssistant.PrepareAsync
        ' Continuations are queued rather than run inline inside TrySetResult on the UI thread.
        Dim tcs As New TaskCompletionSource(Of BetPrepareResult)(TaskCreationOptions.RunContinuationsAsynchronously)
        ' BeginInvoke needs a live window handle, so a closed or unshown control yields a failed
        ' result at once instead of an exception.
        If _ui.IsDisposed OrElse Not _ui.IsHandleCreated Then
            tcs.SetResult(New BetPrepareResult() With {.Status = LedgerStatus.Failed, .Message = "画面が閉じられています。"})
            Return tcs.Task
        End If
        _ui.BeginInvoke(New Action(
            Async Sub()
                ' The Action wraps an Async Sub, so this Try is what routes any exception into the
                ' returned task.
                Try
                    tcs.TrySetResult(Await RunAsync(orders, mode))
                Catch ex As Exception
                    tcs.TrySetException(ex)
                End Try
            End Sub))
        Return tcs.Task
    End Function

    Private Async Function RunAsync(orders As IReadOnlyList(Of BetOrder), mode As VoteMode) As Task(Of BetPrepareResult)
        If orders.Count = 0 Then Return New BetPrepareResult() With {.Status = LedgerStatus.Failed, .Message = "買い目がありません。"}
        Dim race = orders(0).Race
        ' One race is passed to both the odds lookup and FillCartAsync, so every order must match
        ' the first order's race.
        If orders.Any(Function(o) o.Race <> race) Then Return New BetPrepareResult() With {.Status = LedgerStatus.Failed, .Message = "別のレースの買い目が混ざっています。"}

        Dim items As List(Of CartItem)
        Try
            items = VoteCartScript.ItemsFrom(orders, Function(bt, c) _oddsOf(race, bt, c))
        Catch ex As ArgumentException
            Return New BetPrepareResult() With {.Status = LedgerStatus.Failed, .Message = ex.Message}
        End Try

        Dim form = _openForm()
        If form Is Nothing OrElse form.IsDisposed Then Return New BetPrepareResult() With {.Status = LedgerStatus.Failed, .Message = "投票サイトの画面を開けませんでした。"}

        Dim result = Await form.FillCartAsync(race, items, mode)
        ' 投票が済んだら VoteForm を閉じる（カートに入れただけなら、確かめられるよう開いたまま）。
        ' 少し待ってから閉じる。
        If mode = VoteMode.Submit AndAlso result IsNot Nothing AndAlso result.Status = LedgerStatus.Confirmed Then
            ' Not awaited, so the result is returned right away while the close happens later.
            CloseAfterPurchase(form)
        End If
        Return result
    End Function

    Private Shared Async Sub CloseAfterPurchase(form As VoteForm)
        Await Task.Delay(1500)
        ' The form may be closed during the 1500 ms wait.
        If Not form.IsDisposed Then form.Close()
    End Sub
End Class
