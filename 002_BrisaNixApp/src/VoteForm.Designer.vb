Imports Microsoft.Web.WebView2.WinForms

Partial Class VoteForm

    Private ReadOnly _web As New WebView2() With {.Dock = DockStyle.Fill, .DefaultBackgroundColor = Color.White}
    Private ReadOnly _status As New Label()
    Private ReadOnly _loginButton As New Button()
    Private ReadOnly _credButton As New Button()
    Private ReadOnly _topButton As New Button()
    Private ReadOnly _reloadButton As New Button()
    Private ReadOnly _probeButton As New Button()
    Private ReadOnly _note As New Label()
    Private ReadOnly _toolTip As New ToolTip()

End Class
