' Stand-in for the event arguments and enums of Microsoft.Web.WebView2.Core that the program reads.
Namespace Microsoft.Web.WebView2.Core

    ''' <summary>移動を始める前の知らせ。Cancel を True にすると移動しない。</summary>
    Public NotInheritable Class CoreWebView2NavigationStartingEventArgs
        Friend Sub New(uri As String)
            Me.Uri = uri
        End Sub
        Public ReadOnly Property Uri As String
        Public Property Cancel As Boolean
    End Class

    ''' <summary>移動が終わった知らせ。</summary>
    Public NotInheritable Class CoreWebView2NavigationCompletedEventArgs
        Friend Sub New(isSuccess As Boolean)
            Me.IsSuccess = isSuccess
        End Sub
        Public ReadOnly Property IsSuccess As Boolean
    End Class

    ''' <summary>ページが新しい窓を開こうとした知らせ（ページの無い代役では起きない）。</summary>
    Public NotInheritable Class CoreWebView2NewWindowRequestedEventArgs
        Public ReadOnly Property Uri As String
        Public Property Handled As Boolean
    End Class

    ''' <summary>フィルタに合う要求を送る前の知らせ。</summary>
    Public NotInheritable Class CoreWebView2WebResourceRequestedEventArgs
        Public ReadOnly Property Request As New CoreWebView2WebResourceRequest()
    End Class

    ''' <summary>送る前の要求。</summary>
    Public NotInheritable Class CoreWebView2WebResourceRequest
        Public ReadOnly Property Headers As New CoreWebView2HttpRequestHeaders()
    End Class

    ''' <summary>要求のヘッダ（値を持つだけ）。</summary>
    Public NotInheritable Class CoreWebView2HttpRequestHeaders
        Private ReadOnly _values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub SetHeader(name As String, value As String)
            ' Only records the value here; the real SetHeader changes the header sent with the
            ' request.
            _values(name) = value
        End Sub
    End Class

    ''' <summary>ブラウザのプロセスが止まった知らせ（プロセスの無い代役では起きない）。</summary>
    Public NotInheritable Class CoreWebView2ProcessFailedEventArgs
        Public ReadOnly Property ProcessFailedKind As CoreWebView2ProcessFailedKind
    End Class

    ''' <summary>止まったプロセスの種類。</summary>
    Public Enum CoreWebView2ProcessFailedKind
        ''' <summary>
        ''' Only one kind here; the real enum also has others such as RenderProcessExited.
        ''' </summary>
        BrowserProcessExited
    End Enum

    ''' <summary>要求の種類。</summary>
    Public Enum CoreWebView2WebResourceContext
        Document
    End Enum

End Namespace
