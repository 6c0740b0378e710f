' Shows one venue's live broadcast in its own resizable window, filled by a LivePanel. Once the
' window is shown, the panel is sized and started. A one-second timer then re-reads the heading
' delegate to refresh the panel's title until the window closes.
Option Strict On
Option Explicit On

Imports BrisaNix.Core.Models

''' <summary>ライブ中継を独立した別ウィンドウで見るための窓 (開催中一括モードで使用)。</summary>
Friend NotInheritable Class LiveWindow
    Inherits Form

    Private ReadOnly _panel As New LivePanel() With {.IsMain = True, .Standalone = True, .Dock = DockStyle.Fill}
    Private ReadOnly _heading As Func(Of String)
    Private ReadOnly _timer As New Timer() With {.Interval = 1000}

    Public Event LogMessage As EventHandler(Of String)

    Public Sub New(raceDate As Date, placeCode As Integer, broadcastCode As Integer,
                   heading As Func(Of String))
        _heading = heading

        Text = $"ライブ中継 - {VenueCatalog.VenueName(placeCode)}"
        Theme.StyleForm(Me)
        Size = New Drawing.Size(800, 520)
        MinimumSize = New Drawing.Size(360, 240)
        StartPosition = FormStartPosition.CenterScreen

        Controls.Add(_panel)

        ' Panel log messages are re-raised with this window as sender, so listeners subscribe only
        ' here.
        AddHandler _panel.LogMessage, Sub(s, msg) RaiseEvent LogMessage(Me, msg)

        AddHandler Me.Resize, Sub(s, e) FitVideo()
        AddHandler _timer.Tick, Sub(s, e) _panel.SetHeading(_heading())
        ' Sizing comes before ShowVenue so the video starts at the window's height. The timer
        ' starts last, so no heading refresh precedes it.
        AddHandler Me.Shown, Sub(s, e)
                                 FitVideo()
                                 _panel.ShowVenue(raceDate, placeCode, broadcastCode, _heading())
                                 _timer.Start()
                             End Sub
        ' The timer is stopped first so that no Tick reaches the panel after it is reset to
        ' waiting with empty texts.
        AddHandler Me.FormClosed, Sub(s, e)
                                      _timer.Stop()
                                      _timer.Dispose()
                                      _panel.ShowWaiting("", "")
                                  End Sub
    End Sub

    ''' <summary>
    ''' Runs on every Resize and once on Shown.
    ''' </summary>
    Private Sub FitVideo()
        ' Reserves the 30 px header plus padding. With client height 100 and padding 10 this gives 60, so
        ' the height is raised to 120.
        _panel.VideoHeight = Math.Max(120, ClientSize.Height - LivePanel.HeaderHeight - _panel.Padding.Vertical)
    End Sub

End Class
