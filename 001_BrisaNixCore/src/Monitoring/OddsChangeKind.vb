Namespace Monitoring

    ''' <summary>
    ''' OddsUpdated で知らせる変化の種類。
    ''' </summary>
    Public Enum OddsChangeKind
        ''' <summary>レースの一覧・締切・発売状況が変わった。</summary>
        Schedule
        ''' <summary>出走表の選手・並び（ライン）が変わった。</summary>
        Racers
        ''' <summary>オッズ（または発売している券種）を取得した。</summary>
        Odds
    End Enum

End Namespace
