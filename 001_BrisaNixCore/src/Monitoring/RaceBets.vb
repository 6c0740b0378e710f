Imports BrisaNix.Core.Models

Namespace Monitoring

    ''' <summary>OddsMonitor.GetBets の結果：そのレースで発売している券種と、いま買えるか。</summary>
    Public NotInheritable Class RaceBets
        ''' <summary>発売している券種。まだ分からなければ Nothing。</summary>
        Public Property SoldBetTypes As IReadOnlyList(Of BetType)
        ''' <summary>中止でなく、締切が監視の時計でまだ先のとき True。</summary>
        Public Property IsOpen As Boolean
    End Class

End Namespace
