' Stand-in for Microsoft.Web.WebView2.WinForms.WebView2 (the real control needs the Edge WebView2 runtime): a control that shows the address it was sent to.
Imports System.IO
Imports Microsoft.Web.WebView2.Core

Namespace Microsoft.Web.WebView2.WinForms

    ''' <summary>埋め込みブラウザの代役。ページは開かず、開いたアドレスだけを描く。</summary>
    Public NotInheritable Class WebView2
        Inherits Control

        Private _core As CoreWebView2
        Private _source As Uri

        Public Sub New()
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        End Sub

        ''' <summary>ページが出るまでの背景色。</summary>
        Public Property DefaultBackgroundColor As Color = Color.White

        ''' <summary>ブラウザの本体。EnsureCoreWebView2Async の前は Nothing。</summary>
        Public ReadOnly Property CoreWebView2 As CoreWebView2
            Get
                Return _core
            End Get
        End Property

        ''' <summary>開いているページのアドレス。まだ何も開いていなければ Nothing。</summary>
        Public ReadOnly Property Source As Uri
            Get
                Return _source
            End Get
        End Property

        ''' <summary>ブラウザの本体を作る。environment が Nothing なら既定の環境で作る。</summary>
        Public Async Function EnsureCoreWebView2Async(Optional environment As CoreWebView2Environment = Nothing) As Task
            If _core IsNot Nothing Then Return
            If environment Is Nothing Then environment = Await CoreWebView2Environment.CreateAsync()
            ' As the browser does on its first start, the environment's profile folder is made.
            If environment.UserDataFolder IsNot Nothing Then Directory.CreateDirectory(environment.UserDataFolder)
            _core = New CoreWebView2(Me)
        End Function

        ''' <summary>スクリプトを実行する。答えはいつも JSON の null（"null"）。</summary>
        Public Function ExecuteScriptAsync(script As String) As Task(Of String)
            ' The real control throws the same exception before its CoreWebView2 exists.
            If _core Is Nothing Then Throw New InvalidOperationException("WebView2 の初期化が済んでいません（EnsureCoreWebView2Async の前です）。")
            Return _core.ExecuteScriptAsync(script)
        End Function

        ''' <summary>開いているページを読み直す（移動のイベントがもう一度起きる）。</summary>
        Public Sub Reload()
            If _core IsNot Nothing AndAlso _source IsNot Nothing Then _core.Navigate(_source.AbsoluteUri)
        End Sub

        ''' <summary>CoreWebView2 が新しいページに移ったときに、アドレスを変えて描き直す。</summary>
        Friend Sub ShowSource(address As Uri)
            _source = address
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(DefaultBackgroundColor)
            If _source Is Nothing Then Return
            Dim ink = If(DefaultBackgroundColor.GetBrightness() > 0.5F, Color.Black, Color.White)
            TextRenderer.DrawText(e.Graphics, _source.AbsoluteUri, Font, ClientRectangle, ink,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak Or TextFormatFlags.NoPrefix)
        End Sub

    End Class

End Namespace
