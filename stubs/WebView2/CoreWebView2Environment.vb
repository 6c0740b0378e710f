' Stand-in for Microsoft.Web.WebView2.Core's environment types (the real ones start the Edge WebView2 runtime).
Namespace Microsoft.Web.WebView2.Core

    ''' <summary>ブラウザの環境（プロファイルのフォルダ）。</summary>
    Public NotInheritable Class CoreWebView2Environment

        ''' <summary>プロファイル（クッキーなど）のフォルダ。Nothing なら既定の場所。</summary>
        Friend ReadOnly Property UserDataFolder As String

        Private Sub New(folder As String)
            UserDataFolder = folder
        End Sub

        ''' <summary>環境を作る。ブラウザを起動しないので、browserExecutableFolder と options は使わない。</summary>
        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing, Optional userDataFolder As String = Nothing, Optional options As CoreWebView2EnvironmentOptions = Nothing) As Task(Of CoreWebView2Environment)
            ' Never throws, unlike the real CreateAsync, which fails with
            ' WebView2RuntimeNotFoundException when no runtime is installed.
            Return Task.FromResult(New CoreWebView2Environment(userDataFolder))
        End Function

    End Class

    ''' <summary>環境を作るときのブラウザのオプション（ブラウザを起動しないので使わない）。</summary>
    Public NotInheritable Class CoreWebView2EnvironmentOptions
        ''' <summary>
        ''' Arguments are dropped; the real class keeps them as properties.
        ''' </summary>
        Public Sub New(Optional additionalBrowserArguments As String = Nothing, Optional language As String = Nothing, Optional targetCompatibleBrowserVersion As String = Nothing, Optional allowSingleSignOnUsingOSPrimaryAccount As Boolean = False, Optional customSchemeRegistrations As List(Of CoreWebView2CustomSchemeRegistration) = Nothing)
        End Sub
    End Class

    ''' <summary>独自スキームの登録（CoreWebView2EnvironmentOptions の引数の型としてだけある）。</summary>
    Public NotInheritable Class CoreWebView2CustomSchemeRegistration
    End Class

    ''' <summary>WebView2 ランタイムが無いときの例外（代役は投げない）。</summary>
    Public NotInheritable Class WebView2RuntimeNotFoundException
        Inherits Exception
    End Class

End Namespace
