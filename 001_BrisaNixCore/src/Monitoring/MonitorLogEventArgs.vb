Namespace Monitoring

    ''' <summary>OddsMonitor.LogMessage の引数（ログに出す1行と重要度）。</summary>
    Public NotInheritable Class MonitorLogEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Level and Message are set only here, so every handler sees the same fixed pair.
        ''' </summary>
        Public Sub New(level As MonitorLogLevel, message As String)
            Me.Level = level
            Me.Message = message
        End Sub

        Public ReadOnly Property Level As MonitorLogLevel
        Public ReadOnly Property Message As String
    End Class

End Namespace
