' Holds the voting site's base address and its login, vote and top paths, and answers whether a
' given URI belongs to that site. Paths are normalized once in the constructor, so the checks here
' and in the page scripts compare like with like. Official is the instance for the public site.
Namespace Voting

    ''' <summary>インターネット投票サイトの場所（URL・パス）を一か所にまとめる。</summary>
    Public NotInheritable Class VoteSiteInfo
        Public Shared ReadOnly Official As New VoteSiteInfo("https://keirin.jp/", "/pc/login", "/pc/racevote", "/pc/top")

        ''' <summary>投票画面の固定の画面識別。</summary>
        Public Const VoteDisplayId As String = "PJ0315"

        Public Sub New(baseUrl As String, loginPath As String, votePath As String, topPath As String)
            Me.BaseUri = New Uri(baseUrl)
            ' Each path gets one leading slash and no trailing slash: 'pc/login/' and '/pc/login'
            ' both become '/pc/login'.
            Me.LoginPath = "/" & loginPath.Trim("/"c)
            Me.VotePath = "/" & votePath.Trim("/"c)
            Me.TopPath = "/" & topPath.Trim("/"c)
        End Sub

        Public ReadOnly Property BaseUri As Uri
        Public ReadOnly Property LoginPath As String
        Public ReadOnly Property VotePath As String
        Public ReadOnly Property TopPath As String

        Public ReadOnly Property LoginUrl As String
            Get
                Return New Uri(BaseUri, LoginPath).ToString()
            End Get
        End Property

        Public ReadOnly Property VoteUrl As String
            Get
                Return New Uri(BaseUri, VotePath).ToString()
            End Get
        End Property

        Public ReadOnly Property TopUrl As String
            Get
                Return New Uri(BaseUri, TopPath).ToString()
            End Get
        End Property

        ''' <summary>投票画面POSTの本体。encp（レースの識別）と固定の画面識別。</summary>
        Public Shared Function VotePostBody(raceSiteKey As String) As String
            ' The race key is percent-encoded so '&' or '=' inside it cannot add fields. For
            ' example, 'a b' gives encp=a%20b&disp=PJ0315.
            Return $"encp={Uri.EscapeDataString(raceSiteKey)}&disp={VoteDisplayId}"
        End Function

        Public ReadOnly Property Origin As String
            Get
                Return BaseUri.GetLeftPart(UriPartial.Authority)
            End Get
        End Property

        ''' <summary>スキーム（https）・ホスト・ポートが基本参照と同じか。</summary>
        Public Function IsSameSite(uri As Uri) As Boolean
            ' Only HTTPS passes, whatever BaseUri's scheme is. The host is compared ignoring case
            ' and the port must match, so http or another port is not the site.
            If uri Is Nothing OrElse Not uri.IsAbsoluteUri Then Return False
            Return uri.Scheme = Uri.UriSchemeHttps AndAlso
                   String.Equals(uri.Host, BaseUri.Host, StringComparison.OrdinalIgnoreCase) AndAlso
                   uri.Port = BaseUri.Port
        End Function

        Public Function IsLoginPage(uri As Uri) As Boolean
            Return IsPath(uri, LoginPath)
        End Function

        Public Function IsVotePage(uri As Uri) As Boolean
            Return IsPath(uri, VotePath)
        End Function

        Private Function IsPath(uri As Uri, path As String) As Boolean
            If Not IsSameSite(uri) Then Return False
            ' The trailing slash is dropped and case is ignored, so /PC/Login/ counts as the login
            ' page. The query is not part of AbsolutePath.
            Return String.Equals(uri.AbsolutePath.TrimEnd("/"c), path,
                                 StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>パスワードがGETでURLへ乗っているか（クエリに txtnetVotingPass=）。</summary>
        Public Function LeaksPassword(uri As Uri) As Boolean
            If Not IsSameSite(uri) Then Return False
            ' The field name followed by '=' anywhere in the query counts, case ignored.
            Return uri.Query.IndexOf(VoteLoginScript.PasswordFieldName & "=", StringComparison.OrdinalIgnoreCase) >= 0
        End Function

    End Class

End Namespace
