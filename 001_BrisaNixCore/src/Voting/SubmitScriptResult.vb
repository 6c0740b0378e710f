' Holds what one submission script read back from the voting page: whether the total-amount
' confirmation and the alert displays are open and their text, the PIN field length, visible
' errors, whether completion was shown, and the bet rows, receipt numbers and accepted count and
' yen. Strings and lists start empty rather than Nothing, so readers need no null checks, while
' the nullable amounts stay Nothing when nothing could be read.
Namespace Voting

    Public NotInheritable Class SubmitScriptResult

        Public Property State As SubmitScriptState

        ''' <summary>確認表示（合計金額）が開いているか。</summary>
        Public Property ConfirmOpen As Boolean
        ''' <summary>確認表示の合計金額の生の文字列（「28,000円」など）。</summary>
        Public Property ConfirmText As String = ""
        ''' <summary>ConfirmText から読んだ金額（円）。読めなかったら Nothing。</summary>
        Public Property ConfirmYen As Long?

        ''' <summary>警告表示が開いているか。</summary>
        Public Property AlertOpen As Boolean
        ''' <summary>警告表示の文字列。</summary>
        Public Property AlertText As String = ""

        ''' <summary>暗証番号欄の文字数。</summary>
        Public Property PinLength As Integer

        ''' <summary>画面に出ているエラー文字列。</summary>
        Public Property Errors As String = ""

        ''' <summary>投票完了の表示に切り替わったか。</summary>
        Public Property Completed As Boolean

        ''' <summary>読み取った買い目の行。</summary>
        Public Property Rows As New List(Of String)

        ''' <summary>読み取った受付番号。</summary>
        Public Property Receipts As New List(Of String)

        ''' <summary>受け付けられた件数（投票完了画面から読み取れるとき）。</summary>
        Public Property AcceptedBets As Integer?

        ''' <summary>受け付けられた金額（投票完了画面から読み取れるとき）。</summary>
        Public Property AcceptedYen As Long?
    End Class

End Namespace
