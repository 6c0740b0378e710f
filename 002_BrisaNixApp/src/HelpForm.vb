''' <summary>メイン画面の使い方。</summary>
Friend NotInheritable Class HelpForm
    Inherits Form

    ''' <summary>本文。見出し・ボタン・メニューの名前は、メイン画面の表示と同じ文字にする。</summary>
    Private Shared ReadOnly HelpLines As String() = {
        "■ はじめに",
        "起動すると、上の日付の開催場とレースを読み込み、オッズの監視を始めます。左の一覧からレースを選ぶと、中央に出走表とオッズ表が出ます。",
        "",
        "■ 上の帯",
        "・日付: 別の日を選ぶと、その日の開催を読み直します。「今日」で今日に戻ります。",
        "・「次の締切」: いちばん近い締切のレースと、締切までの残り時間です（5分前から黄、1分前から赤）。",
        "・状態: 左は監視の状態（●監視中／停止）、右は投票サイトの購入可能額です。クリックすると、投票サイトで読み直します。",
        "・購入「車券を買う」: 選んだレースの車券の画面を開きます。",
        "・見る「ライブ中継 ▾」: 開催場を選んで、ライブ中継を別のウィンドウで開きます。",
        "・見る「推移グラフ」: 選んだレース・券種のオッズの推移をグラフで見ます。オッズ表で2行以上選んでいれば、その組番だけを描きます。",
        "・見る「レース結果」: その日の結果（着順・決まり手・配当）を開催場ごとに見ます。行をダブルクリックすると、そのレースを選びます。",
        "・見る「購入記録」: その日に記録した買い目と、当たり・払戻・収支を見ます。行をダブルクリックすると、そのレースを選びます。",
        "・管理「投票サイト」: 投票サイト（KEIRIN.JP）の画面を開きます。レースを選んでいれば、そのレースの投票の画面に進みます。",
        "・管理「ログフォルダ」「設定」「ライセンス」「ヘルプ」: 保存先のフォルダ、設定、ライセンスキー、この説明を開きます。",
        "",
        "■ 左: 開催場とレース",
        "・開催場のボタンをクリックすると、その場の監視と表示を切り替えます。右クリックで「ライブ中継を開く」。",
        "・「終了したレースを隠す」「次の締切に自動で切り替え」: 一覧の表示と、締切が過ぎたら次の締切のレースへ自動で移るかを選びます。",
        "・レースを右クリックすると「…の車券を買う」「…のライブ中継を開く」「…を投票サイトで開く」「公式サイト（KEIRIN.JP）を開く」が出ます。",
        "",
        "■ 中央: 出走表とオッズ表",
        "・「▶ ライブ」: 選んだレースの場のライブ中継を、別のウィンドウで開きます。",
        "・券種のタブ（3連単・3連複・2車単・2車複・ワイド・2枠単・2枠複）で、オッズ表の券種を切り替えます。",
        "・オッズ表の下落TOPは、設定で選んだ比べ方（5分前比・監視開始比・前回比）で大きく下がった組番です。",
        "・オッズ表をダブルクリックすると推移グラフ、右クリックすると「…を車券の画面に入れる」「推移グラフを見る」が出ます。Ctrl・Shift を押しながらクリックすると、何行でも選べます。",
        "",
        "■ 右: ライブ・結果と買い目・ログ",
        "・「締切になったレースのライブに自動で切り替える」: チェックありでは、締切になったレースを上に映します（音は上だけ）。チェックなしでは、上下の会場を自分で選びます。",
        "・「▲ ライブを大きく」／「▼ 出走表を戻す」: 上の出走表を畳んで、ライブを大きくします。",
        "・「▲ 上と入れ替え」: 上下の画面を入れ替えます。映像の下には、そのレースで記録した買い目と当たり外れが出ます。",
        "・チェックなしで上下とも「（映さない）」にすると、「選んだレースの結果と、記録した買い目」の欄が出ます。",
        "・「ログ」: 取得・購入・投票サイトの動きを記録します。",
        "",
        "■ 下の帯",
        "・通信の回数、PC時計のずれ、保存先、バージョンです（ライセンスの期限が近いと、バージョンが黄色になります）。バージョンをクリックすると、新しいバージョンを確かめます。"}

    Public Sub New()
        Text = "ヘルプ"
        Theme.StyleForm(Me)
        ' The size includes the window border. MinimumSize stops the user from shrinking the
        ' window until the text becomes unreadable.
        Size = New Size(820, 700)
        MinimumSize = New Size(560, 400)
        StartPosition = FormStartPosition.CenterParent

        ' The lines are joined with NewLine, so each empty string in HelpLines becomes a blank
        ' line between sections. Multiline is required for those breaks to show. ReadOnly still
        ' allows selecting and copying.
        Dim body As New TextBox() With {
            .Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .WordWrap = True,
            .ScrollBars = ScrollBars.Vertical, .Text = String.Join(Environment.NewLine, HelpLines)}
        Theme.StyleTextBox(body)
        ' Assigned after StyleTextBox, so this font wins over any font the style sets.
        body.Font = Theme.UiFont

        ' With a DialogResult set, clicking the button closes the modal dialog without any Click
        ' handler.
        Dim closeButton As New Button() With {
            .Text = "閉じる", .Size = New Size(100, 34), .Dock = DockStyle.Right, .DialogResult = DialogResult.Cancel}
        Theme.StyleButton(closeButton)
        ' Inside this panel the button docks right, so it sits in the bottom-right corner. The top
        ' padding separates it from the text.
        Dim bottom As New Panel() With {.Dock = DockStyle.Bottom, .Height = 46, .Padding = New Padding(0, 10, 0, 2)}
        bottom.Controls.Add(closeButton)

        Dim holder As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(14, 12, 14, 10)}
        holder.Controls.Add(body)
        ' Docking runs from the last added control backwards, so the bottom panel takes its strip
        ' first and the Fill text box gets only the space above it.
        holder.Controls.Add(bottom)
        Controls.Add(holder)
        ' Esc triggers this button, so Esc closes the dialog.
        CancelButton = closeButton
        ' This work is deferred to Shown, when the text box is on screen. Setting the selection
        ' then overrides the focused text box selecting its whole text.
        AddHandler Shown, Sub(s, e)
                              Theme.UseDarkScrollbars(body)
                              ' Starts at the top with nothing selected, rather than with the whole text selected.
                              body.SelectionStart = 0
                              body.SelectionLength = 0
                          End Sub
    End Sub

End Class
