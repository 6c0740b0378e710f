Namespace Monitoring

    ''' <summary>OddsMonitor.OddsUpdated の引数。</summary>
    Public NotInheritable Class OddsUpdatedEventArgs
        Inherits EventArgs

        Public Sub New(kind As OddsChangeKind)
            Me.Kind = kind
        End Sub

        ''' <summary>
        ''' Set once by the constructor; a handler reads it to learn which kind of odds change was
        ''' raised.
        ''' </summary>
        Public ReadOnly Property Kind As OddsChangeKind
    End Class

End Namespace
