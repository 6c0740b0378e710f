Namespace Voting

    ''' <summary>
    ''' 買い目入力スクリプトの戻り状態。<c>Ready</c> は金額入力が未確定で、<c>Filled</c> は
    ''' 金額と画面入力が完了した状態。<c>Clicked</c> は「買い目入力」ボタンだけを押下済みで、
    ''' 確認モーダルの描画または完了を待つ状態。
    ''' </summary>
    Public Enum CartScriptState
        Waiting
        Ready
        OtherRace
        Filled
        ''' <summary>
        ''' Clicked only means the button was pressed; the confirm modal still has to appear or
        ''' finish.
        ''' </summary>
        Clicked
        ConfirmScreen
        Disabled
        WrongPage
        TooMany
        [Error]
    End Enum

End Namespace
