Partial Friend NotInheritable Class MainForm
    Inherits Form

    ''' <summary>いまのサーバー時刻でログに1行書く。</summary>
    Private Sub LogLine(message As String)
        ' Uses _clock.Now, the same clock as the UI tick, so log times match the rest of the
        ' screen.
        AppendLog(_clock.Now, message)
    End Sub

    ''' <summary>会場のボタンを押したとき: 見た目を変えて、監視する会場を決め直す。</summary>
    Private Sub VenueBoxChanged(sender As Object, e As EventArgs)
        ' Only venue boxes built by RefreshVenueStrip use this handler; their Tag holds the place
        ' code that StyleVenueToggle reads.
        StyleVenueToggle(DirectCast(sender, CheckBox))
        ' Every box is read again, so one click rebuilds the whole monitored-venue set.
        OnVenueToggled()
    End Sub
End Class
