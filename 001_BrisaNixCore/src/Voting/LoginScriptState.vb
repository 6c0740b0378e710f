Namespace Voting

    ''' <summary>
    ''' ログイン操作スクリプトの戻り状態。<c>Submitted</c> はフォームに入力してリクエスト後の
    ''' 再取得までを内包し、ログイン後の画面状態を返す。
    ''' </summary>
    Public Enum LoginScriptState
        Waiting
        ''' <summary>
        ''' Submitted already covers the reload after login, so the returned state reflects the
        ''' post-login page.
        ''' </summary>
        Submitted
        WrongPage
    End Enum

End Namespace
