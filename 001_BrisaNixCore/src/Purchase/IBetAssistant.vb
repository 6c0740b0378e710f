Namespace Purchase

    ''' <summary>
    ''' WinIQT+ の自動投票を行うアシスタント。候補どおりカートへ入れ、
    ''' <see cref="VoteMode.PrepareOnly"/> なら OK 前で止める。OK 後の最終状態は IG の
    ''' 状態確認（GetResult）で確定し、ここでは成立しない。
    ''' </summary>
    Public Interface IBetAssistant

        ''' <summary>
        ''' A returned result from Submit is not final; the later status check settles it.
        ''' </summary>
        Function PrepareAsync(orders As System.Collections.Generic.IReadOnlyList(Of BetOrder),
                              mode As VoteMode, ct As System.Threading.CancellationToken) _
            As System.Threading.Tasks.Task(Of BetPrepareResult)

    End Interface

End Namespace
