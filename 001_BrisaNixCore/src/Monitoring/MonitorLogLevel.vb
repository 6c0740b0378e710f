' Severity attached to each event written to the odds monitoring history.
Namespace Monitoring

    ''' <summary>
    ''' オッズ監視履歴に記録するイベント（ログ）の重要度。
    ''' </summary>
    Public Enum MonitorLogLevel
        Info
        Warning
        [Error]
    End Enum

End Namespace
