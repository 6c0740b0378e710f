' Reads the betting limit and today's remaining amount from the voting site so they can be shown.
' Build yields a JavaScript snippet that returns a JSON string. The caller runs it in the page,
' and Parse unwraps the script result with VoteLoginScript.ReadString, parses the inner JSON and
' converts each amount text with Yen. BuildRefresh is a separate snippet that clicks the site's
' update button, after which Build can be run again to read fresh figures.
Imports System.Text.Json

Namespace Voting

    ''' <summary>投票できる金額（限度額と今日の残り）。投票サイトの表示から読む。情報として表示するだけ。</summary>
    Public NotInheritable Class VoteBalance
        ''' <summary>限度額（円）。</summary>
        Public Property LimitYen As Integer
        ''' <summary>今日の残り（今日投票できる上限・円）。取れないことがある。</summary>
        Public Property TodayYen As Integer?
        ''' <summary>サイト表示の更新時刻（そのまま文字列で持つ・表示専用）。</summary>
        Public Property SiteUpdated As String = ""
        ''' <summary>読み取った時刻（アプリ側）。</summary>
        Public Property ReadAt As DateTime

        ''' <summary>実際に使える額（限度と今日の残りの低い方）。</summary>
        Public ReadOnly Property AvailableYen As Integer
            Get
                ' When today's remainder could not be read, the limit alone counts as usable.
                If Not TodayYen.HasValue Then Return LimitYen
                ' For example, a limit of 50000 and today 28000 give 28000.
                Return Math.Min(LimitYen, TodayYen.Value)
            End Get
        End Property
    End Class

    ''' <summary>インターネット投票サイトの表示から投票できる金額を読み取るスクリプト。投票そのものには使わない。</summary>
    Public Module VoteBalanceScript

        ''' <summary>投票できる金額を返すスクリプト。返り値は JSON 文字列 {limit,today,updated}（取れない項目は空文字）。</summary>
        Public Function Build(site As VoteSiteInfo) As String
            ' On any other origin the snippet returns '', which Parse turns into Nothing. pick
            ' collapses whitespace in every matching element's text, drops empty texts and keeps
            ' the last one in document order.
            Return _
                "(function(origin){" &
                "if(location.origin!==origin)return '';" &
                "var pick=function(sel){var a=Array.prototype.map.call(document.querySelectorAll(sel),function(e){return (e.innerText||e.textContent||'').replace(/\s+/g,' ').trim();}).filter(function(t){return t!=='';});return a.length?a[a.length-1]:'';};" &
                "return JSON.stringify({limit:pick('.kimLblKonyuGendogaku,#sknLblKonyuGendogaku'),today:pick('.kimLblTodayKonyuKanougaku'),updated:pick('.kimLblLastUpdateTime')});" &
                "})(" & VoteLoginScript.JsString(site.Origin) & ")"
        End Function

        ''' <summary>返り値（JSON文字列）を読み金額群にする。限度が取れないときは Nothing。</summary>
        Public Function Parse(scriptResult As String, readAt As DateTime) As VoteBalance
            Dim json = VoteLoginScript.ReadString(scriptResult)
            ' An empty value covers an origin mismatch, a null result and a result that was not a
            ' JSON string.
            If json = "" Then Return Nothing
            Try
                Using doc = JsonDocument.Parse(json)
                    Dim el = doc.RootElement
                    Dim limit = Yen(Text(el, "limit"))
                    ' Only the limit is required. A missing today or updated value just leaves
                    ' TodayYen as Nothing or SiteUpdated empty.
                    If Not limit.HasValue Then Return Nothing
                    Return New VoteBalance With {
                        .LimitYen = limit.Value,
                        .TodayYen = Yen(Text(el, "today")),
                        .SiteUpdated = Text(el, "updated"),
                        .ReadAt = readAt
                    }
                End Using
            Catch ex As JsonException
                ' Malformed inner JSON is treated like a missing reading instead of being thrown
                ' to the caller.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns '' when the property is absent or is not a string, so Yen then gives Nothing.
        ''' </summary>
        Private Function Text(el As JsonElement, name As String) As String
            Dim p As JsonElement
            Return If(el.TryGetProperty(name, p) AndAlso p.ValueKind = JsonValueKind.String,
                      p.GetString(), "")
        End Function

        ''' <summary>金額の文字列から半角数字だけ抜き出す（「285,000円」→285000）。数字がなければ Nothing。</summary>
        Public Function Yen(text As String) As Integer?
            ' Only the characters '0' to '9' are kept, so '28,000円' becomes '28000' and then
            ' 28000. Full-width digits are dropped like any other character.
            Dim digits As String = New String((If(text, "")).Where(Function(c) c >= "0"c AndAlso c <= "9"c).ToArray())
            Dim value As Integer
            ' Ten or more digits give Nothing, and so does text with no digits at all.
            If digits.Length = 0 OrElse digits.Length > 9 OrElse Not Integer.TryParse(digits, value) Then
                Return Nothing
            End If
            Return value
        End Function

        ''' <summary>更新ボタンを押すスクリプト。押せるボタンが見当たらなければ 'none'。</summary>
        Public Function BuildRefresh(site As VoteSiteInfo) As String
            ' Only a visible (offsetParent not null) and enabled button.kimBtnUpdate is clicked,
            ' the first in document order. The result is 'clicked', or 'none' on another origin or
            ' when no button qualifies.
            Return _
                "(function(origin){" &
                "if(location.origin!==origin)return 'none';" &
                "var b=Array.prototype.filter.call(document.querySelectorAll('button.kimBtnUpdate'),function(e){return e.offsetParent!==null&&!e.disabled;})[0];" &
                "if(!b)return 'none';b.click();return 'clicked';" &
                "})(" & VoteLoginScript.JsString(site.Origin) & ")"
        End Function

    End Module

End Namespace
