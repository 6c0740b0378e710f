' Action passed to the vote script, sent lowercased, e.g. CloseAlert as closealert.
Namespace Voting

    ''' <summary>
    ''' OK/OK 確認要求スクリプトに渡す操作種別（画面リクエストはしない）。
    ''' </summary>
    Public Enum SubmitAction
        State
        Vote
        Ok
        Cancel
        CloseAlert
    End Enum

End Namespace
