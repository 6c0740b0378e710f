' Stand-in for Microsoft.Web.WebView2.Core.CoreWebView2 (needs the Edge WebView2 runtime): navigations raise the browser's events, scripts answer JSON null.
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace Microsoft.Web.WebView2.Core

    ''' <summary>ブラウザの本体の代役。ページの中身は持たず、移動のイベントだけをブラウザの順に起こす。</summary>
    Public NotInheritable Class CoreWebView2

        Private ReadOnly _owner As WinForms.WebView2
        ''' <summary>作ったスレッド（UI スレッド）。イベントとスクリプトの答えは、ブラウザと同じく後からここに届く。</summary>
        Private ReadOnly _ui As SynchronizationContext
        ''' <summary>ドキュメントの要求を WebResourceRequested で知らせるアドレスの型。</summary>
        Private ReadOnly _documentFilters As New List(Of Regex)
        ''' <summary>最後に始めた移動の番号。あとの移動に追い越された移動は失敗で終わる。</summary>
        Private _navigation As Long

        Public Event NavigationStarting As EventHandler(Of CoreWebView2NavigationStartingEventArgs)
        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)
        Public Event NewWindowRequested As EventHandler(Of CoreWebView2NewWindowRequestedEventArgs)
        Public Event WebResourceRequested As EventHandler(Of CoreWebView2WebResourceRequestedEventArgs)
        Public Event ProcessFailed As EventHandler(Of CoreWebView2ProcessFailedEventArgs)

        Friend Sub New(owner As WinForms.WebView2)
            _owner = owner
            _ui = If(SynchronizationContext.Current, New SynchronizationContext())
        End Sub

        ''' <summary>ブラウザの設定（値を持つだけ）。</summary>
        Public ReadOnly Property Settings As New CoreWebView2Settings()

        ''' <summary>音を消すか（値を持つだけ）。</summary>
        Public Property IsMuted As Boolean

        ''' <summary>uri（* と ? が使える）に合うドキュメントの要求を WebResourceRequested で知らせる。</summary>
        Public Sub AddWebResourceRequestedFilter(uri As String, context As CoreWebView2WebResourceContext)
            ' Documents are the only requests made here, one for each navigation.
            _documentFilters.Add(New Regex("^" & Regex.Escape(uri).Replace("\*", ".*").Replace("\?", ".") & "$"))
        End Sub

        ''' <summary>
        ''' uri へ移る。後から UI スレッドで NavigationStarting（Cancel で止められる）を起こし、止められなければ
        ''' アドレスを変えて、NavigationCompleted を起こす。
        ''' </summary>
        Public Sub Navigate(uri As String)
            Dim target As Uri = Nothing
            If Not System.Uri.TryCreate(uri, UriKind.Absolute, target) Then Throw New ArgumentException("アドレスの形が正しくありません。", NameOf(uri))
            _navigation += 1
            Dim id = _navigation
            _ui.Post(Sub(state) Start(target, id), Nothing)
        End Sub

        Private Sub Start(target As Uri, id As Long)
            If _owner.IsDisposed Then Return
            Dim starting As New CoreWebView2NavigationStartingEventArgs(target.AbsoluteUri)
            RaiseEvent NavigationStarting(Me, starting)
            If Not starting.Cancel Then
                If _documentFilters.Exists(Function(f) f.IsMatch(target.AbsoluteUri)) Then
                    RaiseEvent WebResourceRequested(Me, New CoreWebView2WebResourceRequestedEventArgs())
                End If
                _owner.ShowSource(target)
            End If
            ' As in the browser, a cancelled navigation, or one a later navigation overtook, also
            ' completes, but without success.
            _ui.Post(Sub(state)
                         If Not _owner.IsDisposed Then RaiseEvent NavigationCompleted(Me, New CoreWebView2NavigationCompletedEventArgs(Not starting.Cancel AndAlso id = _navigation))
                     End Sub, Nothing)
        End Sub

        ''' <summary>スクリプトを実行する。ページの中身が無いので、答えはいつも JSON の null（"null"）。</summary>
        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            Dim answer As New TaskCompletionSource(Of String)()
            ' The answer comes later on the UI thread, never within this call, as in the browser.
            _ui.Post(Sub(state) answer.SetResult("null"), Nothing)
            Return answer.Task
        End Function

    End Class

    ''' <summary>ブラウザの設定（値を持つだけ。既定はどれも True）。</summary>
    Public NotInheritable Class CoreWebView2Settings
        Public Property AreDefaultContextMenusEnabled As Boolean = True
        Public Property AreDevToolsEnabled As Boolean = True
        Public Property IsStatusBarEnabled As Boolean = True
        Public Property IsZoomControlEnabled As Boolean = True
    End Class

End Namespace
