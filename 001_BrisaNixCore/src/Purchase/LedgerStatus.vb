Namespace Purchase

    ''' <summary>
    ''' 購入履歴（台帳）の一行の状態。投票の自動化状態を厳格に区別する。
    ''' 「OK を押した」と「投票が購入に成立した」は別の事実なので混同しない。
    ''' </summary>
    Public Enum LedgerStatus
        ''' <summary>台帳行を作った状態（旧互換。現行の投票処理は使わない）。</summary>
        Reserved
        ''' <summary>OK 後のレースリスト再取得で ZalriVan 購入扱いと確認できた状態。</summary>
        Confirmed
        ''' <summary>買い目入力・OK の段階で失敗し、投票サイトでは成立していないと確認できた状態。</summary>
        Failed
        ''' <summary>DryRun のカート入力までで終え、OK などの実投票操作を行わなかった状態。</summary>
        DryRun
        ''' <summary>OK を押したが、後段の状態確認で成立・非成立を確定できなかった状態。</summary>
        Unknown
        ''' <summary>投票サイトで買い目入力を終え、OK 前で止めて状態確認を待つ状態。</summary>
        Prepared
    End Enum

End Namespace
