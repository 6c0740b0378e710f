' Parse maps each lowercase state string from the script to one of these, and any missing or
' unknown state to Waiting.
Namespace Voting

    ''' <summary>
    ''' OK 後に単一のスクリプトが返す結果の戻り状態。
    ''' </summary>
    Public Enum SubmitScriptState
        Waiting
        WrongPage
        Other
        Confirm
        VoteClicked
        NoPin
        NoButton
        NoDialog
        Mismatch
        Submitted
        Cancelled
        AlertClosed
        Result
    End Enum

End Namespace
