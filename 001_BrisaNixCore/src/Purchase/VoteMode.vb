Namespace Purchase

    ''' <summary>
    ''' 自動投票アシスタントの動作モード。
    ''' </summary>
    Public Enum VoteMode
        ''' <summary>サイトで購入選択と金額入力を行い、OK 確認の一歩手前で停止する。</summary>
        PrepareOnly
        ''' <summary>サイトで自動投票を実行する。押下時の UI ゲートで確認後に呼ぶ。</summary>
        Submit
        ''' <summary>画面は操作するが確認・実投票の操作かどうかは呼び出し側で別に管理する。</summary>
        DryRun
    End Enum

End Namespace
