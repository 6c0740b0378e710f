' Tells whether an odds page has no data, live odds or final odds.
Namespace Models

    ''' <summary>
    ''' オッズページのライブ/確定状態。
    ''' </summary>
    Public Enum OddsPageState
        NoData
        Live
        Final
    End Enum

End Namespace
