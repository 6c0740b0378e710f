' Builds JavaScript snippets that run inside the voting site's pages. One fills the login form and
' clicks login, one puts the saved PIN into the vote dialog, and a constant one collects visible
' error texts. Every value passed in is embedded as a JSON literal through JsString, and each
' snippet checks the page origin itself before acting. Results come back JSON-encoded, so
' ReadString unwraps them and ParseState and the other parsers map the returned words.
Imports System.Text.Encodings.Web
Imports System.Text.Json

Namespace Voting

    ''' <summary>ログイン画面への認証情報の自動入力・押下・エラー読み取り用のスクリプトと定数。</summary>
    Public Module VoteLoginScript
        Public Const UserFieldName As String = "txtnetVotingAutId"
        ''' <summary>
        ''' VoteSiteInfo.LeaksPassword searches URL queries for this name, so changing it also
        ''' changes that check.
        ''' </summary>
        Public Const PasswordFieldName As String = "txtnetVotingPass"
        Public Const LoginButtonId As String = "btnlogin"

        ' 表示中のエラー・警告の文字列を集める。タイマー表示（chkTimelogindiv）・案内の一覧・ナビ・フッターは読まない。
        Public Const ReadErrorsScript As String = "(function(){var out=[];var add=function(t){t=(t||'').replace(/\s+/g,' ').trim();if(t&&t.length<200&&out.indexOf(t)<0)out.push(t);};var skip=function(e){return !!(e.closest&&e.closest('#warnticker,.chkTimelogindiv,nav,.navbar,footer'));};document.querySelectorAll('[class*=""error""],[class*=""Error""],[class*=""err_""],[id*=""error""],[id*=""Error""],[id*=""errmsg""],[class*=""alert""],.ui-dialog-content').forEach(function(e){if(e.offsetParent!==null&&!skip(e))add(e.innerText);});return out.join(' / ');})()"

        Private ReadOnly JsonOptions As New JsonSerializerOptions With {
            .Encoder = JavaScriptEncoder.Default
        }

        ''' <summary>文字列を埋め込み用のリテラルにする。制御文字・日本語はJSON流の \u エスケープで安全に通す。</summary>
        Friend Function JsString(value As String) As String
            Return JsonSerializer.Serialize(If(value, ""), JsonOptions)
        End Function

        ''' <summary>認証IDとパスワードを入れてボタンを押すスクリプト。返り値は 'submitted'・'waiting'・'wrongpage'。</summary>
        Public Function Build(site As VoteSiteInfo, cred As VoteCredentials) As String
            ' The path check drops trailing slashes and ignores case, matching how VoteSiteInfo
            ' normalizes LoginPath, so '/pc/login/' matches. 'waiting' covers every not-ready
            ' case: missing or disabled elements, a page still loading, fields outside one POST
            ' form, or values that did not stick. The values are read back and the button is
            ' clicked only if they match, so the caller can simply run it again.
            Return _
                "(function(origin,loginPath,u,p){" &
                "if(location.origin!==origin||location.pathname.replace(/\/+$/,'').toLowerCase()!==loginPath.toLowerCase())return 'wrongpage';" &
                $"var user=document.getElementById('{UserFieldName}');" &
                $"var pass=document.getElementById('{PasswordFieldName}');" &
                $"var button=document.getElementById('{LoginButtonId}');" &
                "if(!user||!pass||!button||button.disabled||document.readyState!=='complete')return 'waiting';" &
                "var form=pass.form;" &
                "if(!form||user.form!==form||button.form!==form||(form.method||'').toLowerCase()!=='post')return 'waiting';" &
                "user.value=u;pass.value=p;" &
                "if(user.value!==u||pass.value!==p)return 'waiting';" &
                "button.click();" &
                "return 'submitted';" &
                "})(" & JsString(site.Origin) & "," & JsString(site.LoginPath) & "," & JsString(cred.UserId.Trim()) & "," & JsString(cred.Password) & ")"
        End Function

        Public Function ParseState(scriptResult As String) As LoginScriptState
            ' Any unknown or unreadable result counts as Waiting, so the caller retries instead of
            ' assuming a submission.
            Select Case ReadString(scriptResult)
                Case "submitted"
                    Return LoginScriptState.Submitted
                Case "wrongpage"
                    Return LoginScriptState.WrongPage
                Case Else
                    Return LoginScriptState.Waiting
            End Select
        End Function

        ''' <summary>
        ''' ReadErrorsScript joins the texts with ' / ', removes duplicates and keeps only texts
        ''' under 200 characters. An empty string means no error was visible.
        ''' </summary>
        Public Function ParseErrors(scriptResult As String) As String
            Return ReadString(scriptResult)
        End Function

        ''' <summary>投票画面のモーダルが開いているとき暗証番号欄へ入れるスクリプト。すでに本人が入力していれば「userinput」で終わる（上書きしない）。</summary>
        Public Function BuildPincode(site As VoteSiteInfo, pincode As String) As String
            ' The data-oe-filled marker makes repeat runs return 'done' after the first fill, or
            ' after the user's own input was seen, so a PIN the user edits later is not
            ' overwritten. The input and change events let the page's handlers see the new value.
            ' 'nomodal' means the field is hidden or kimBtnVote is absent.
            Return _
                "(function(origin,votePath,pin){" &
                "if(location.origin!==origin||location.pathname.replace(/\/+$/,'').toLowerCase()!==votePath.toLowerCase())return 'wrongpage';" &
                "var input=document.getElementById('kimTxtPassWord');" &
                "if(!input||input.offsetParent===null||!document.getElementById('kimBtnVote'))return 'nomodal';" &
                "if(input.dataset.oeFilled==='1')return 'done';" &
                "if(input.value!==''){input.dataset.oeFilled='1';return 'userinput';}" &
                "input.value=pin;" &
                "input.dispatchEvent(new Event('input',{bubbles:true}));" &
                "input.dispatchEvent(new Event('change',{bubbles:true}));" &
                "input.dataset.oeFilled='1';" &
                "return 'filled';" &
                "})(" & JsString(site.Origin) & "," & JsString(site.VotePath) & "," & JsString(pincode) & ")"
        End Function

        ''' <summary>返り値：filled＝入れた　nomodal＝モーダルが開いていない　userinput＝本人が入力している（触らない）　done＝入力済み　wrongpage＝投票画面ではない。</summary>
        Public Function ParsePincodeState(scriptResult As String) As String
            Return ReadString(scriptResult)
        End Function

        ''' <summary>スクリプトの返り値（JSON文字列）から入っていた文字列を取り出す。</summary>
        Public Function ReadString(scriptResult As String) As String
            ' A null, empty, malformed or non-string result all become '', which the parsers treat
            ' as nothing read.
            If String.IsNullOrEmpty(scriptResult) Then Return ""
            Try
                Using doc = JsonDocument.Parse(scriptResult)
                    Return If(doc.RootElement.ValueKind = JsonValueKind.String,
                              doc.RootElement.GetString(), "")
                End Using
            Catch ex As JsonException
                Return ""
            End Try
        End Function

    End Module

End Namespace
