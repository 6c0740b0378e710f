Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Settings

''' <summary>どのレースを一覧に出し、どのレースに自動で切り替えるかの決まり。</summary>
Friend Module RaceDisplay

    ''' <summary>一覧の絞り込みに使う設定（MainForm が起動時に一度入れる）。Nothing なら絞り込まない。</summary>
    Friend Property CurrentSettings As AppSettings

    ''' <summary>
    ''' レース一覧に出すか。監視しない場のレースは出さない。「終了したレースを隠す」なら、
    ''' 締切を過ぎた・締め切られた・中止のレースも出さない。
    ''' </summary>
    Friend Function ShowsInRaceList(race As RaceInfo, now As Date) As Boolean
        ' With no settings loaded yet, every race is listed.
        If CurrentSettings Is Nothing Then Return True
        If Not CurrentSettings.Monitor.IsVenueEnabled(race.Key.PlaceCode) Then Return False
        If Not CurrentSettings.Ui.HideFinishedRaces Then Return True
        ' A race whose deadline has passed is hidden even if its status still says on sale.
        Return race.Deadline > now AndAlso race.Status <> RaceSaleStatus.Closed AndAlso race.Status <> RaceSaleStatus.Cancelled
    End Function

    ''' <summary>自動で切り替える先にしてよいか。発売中（中止でなく締切前）のレースだけ。</summary>
    Friend Function ShownToFollow(bets As RaceBets) As Boolean
        ' Null bets, for a race with nothing loaded, never count as a target to follow.
        Return bets IsNot Nothing AndAlso bets.IsOpen
    End Function

End Module
