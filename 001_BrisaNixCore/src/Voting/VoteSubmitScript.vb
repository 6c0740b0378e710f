' Generates a JavaScript snippet that inspects or operates the vote confirmation screen, reads
' back the JSON report it returns, and judges that report against the order that was entered.
' Build bakes the origin, vote path, action and expected amount into the snippet as literals.
' Parse expects the report to arrive wrapped once more as a JSON string literal. Evaluate turns
' the parsed receipt list into a ledger status. The snippet keeps click flags on window, so
' repeating vote or ok on the same page does not click twice.
Imports System.Globalization
Imports System.Linq
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports BrisaNix.Core.Purchase

Namespace Voting

    ''' <summary>
    ''' OK/OK 確認要求スクリプトの生成と解析。
    ''' </summary>
    Public Module VoteSubmitScript

        Private ReadOnly JsonOptions As New JsonSerializerOptions With {
            .Encoder = JavaScriptEncoder.Default
        }

        ''' <summary>
        ''' Returns an immediately invoked function whose value is a JSON string. The action is the
        ''' enum name lowercased. An expectedYen of 0 or less turns off the amount check made before
        ''' clicking OK. For example, Build(site, SubmitAction.Ok, 1200) ends with ,"ok",1200) and
        ''' clicks only when the dialog shows 1,200 yen.
        ''' </summary>
        Public Function Build(site As VoteSiteInfo, action As SubmitAction,
                              Optional expectedYen As Long = 0L) As String
            ' Checks run in a fixed order. The origin must match exactly, but the path is compared
            ' case-insensitively after trailing slashes are stripped from the page path only. So a
            ' page at /Vote/ matches a VotePath of /vote but never /vote/. A visible receipt list
            ' wins over every action, so nothing is clicked once results show. vote needs a
            ' four-character PIN and an enabled button. cancel and ok need the dialog open, and ok
            ' compares the amount read from its message, where 1,200 becomes 1200.
            Return "(function(origin,votePath,action,expected){" &
                   "var out=function(o){return JSON.stringify(o);};" &
                   "if(location.origin!==origin||" &
                   "location.pathname.replace(/\/+$/,'').toLowerCase()!==votePath.toLowerCase())" &
                   "return out({state:'wrongpage'});" &
                   "var vis=function(e){return !!e&&e.offsetParent!==null;};" &
                   "var txt=function(e){return e?String(e.innerText||e.textContent||'').replace(/\s+/g,' ').trim():'';};" &
                   "var num=function(s){var d=String(s==null?'':s).replace(/[^0-9]/g,'');return d?parseInt(d,10):null;};" &
                   "var conf=document.getElementById('kim_conf_dialog'),al=document.getElementById('kim_alert_dialog');" &
                   "var confOpen=vis(conf),alOpen=vis(al);" &
                   "var confText=confOpen?txt(document.getElementById('kimConfirmMsg')):'';" &
                   "var m=/予定金額は、?\s*([0-9,]+)\s*円/.exec(confText);" &
                   "var base={confirmOpen:confOpen,confirmText:confText,confirmYen:m?num(m[1]):null," &
                   "alertOpen:alOpen,alertText:alOpen?txt(document.getElementById('kimAlertMsg')):''};" &
                   "var errs=function(root){return Array.prototype.filter.call((root||document).querySelectorAll('.kimLblErrorMsg')," &
                   "vis).map(txt).filter(function(s){return s;}).join(' ');};" &
                   "var done=function(state,extra){var o={state:state};" &
                   "for(var a in base)o[a]=base[a];if(extra)for(var b in extra)o[b]=extra[b];return out(o);};" &
                   "var list=document.getElementById('uketukeList');" &
                   "if(list&&vis(list)){var rows=[],recs=[];" &
                   "Array.prototype.forEach.call(list.querySelectorAll('td.td_seiritsu'),function(td){" &
                   "var t=txt(td);if(t==='成立'||t==='締切'||t==='エラー')rows.push(t);});" &
                   "Array.prototype.forEach.call(list.querySelectorAll('td.td_ukeban'),function(td){" &
                   "var t=txt(td);if(t&&t!=='受付番号')recs.push(t);});" &
                   "var area=list.parentElement||document.body;" &
                   "return done('result',{rows:rows,receipts:recs,completed:txt(area).indexOf('受付を完了しました')>=0," &
                   "bets:num(txt(area.querySelector('td.td_ukebet'))),yen:num(txt(area.querySelector('td.td_sogokei'))),errors:errs(area)});}" &
                   "var pw=document.getElementById('kimTxtPassWord'),vb=document.getElementById('kimBtnVote');" &
                   "if(!vis(pw)||!vb)return done('other');" &
                   "base.pinLength=pw.value.length;base.errors=errs(document);" &
                   "if(action==='state')return done('confirm');" &
                   "if(action==='closealert'){var ab=document.getElementById('kim_alert_ok_btn');" &
                   "if(alOpen&&ab){ab.click();return done('alertclosed');}return done('confirm');}" &
                   "if(action==='vote'){if(window.__oeVoteClicked)return done('voteclicked');" &
                   "if(pw.value.length!==4)return done('nopin');" &
                   "if(vb.disabled||vb.classList.contains('disabled'))return done('nobutton');" &
                   "window.__oeVoteClicked=true;vb.click();return done('voteclicked');}" &
                   "if(!confOpen)return done('nodialog');" &
                   "if(action==='cancel'){var cb=document.getElementById('kim_confirm_cancel_btn');" &
                   "if(!cb)return done('nobutton');cb.click();window.__oeVoteClicked=false;return done('cancelled');}" &
                   "if(action==='ok'){if(window.__oeOkClicked)return done('submitted');" &
                   "if(expected>0&&base.confirmYen!==expected)return done('mismatch');" &
                   "var ok=document.getElementById('kim_confirm_ok_btn');" &
                   "if(!ok)return done('nobutton');window.__oeOkClicked=true;ok.click();return done('submitted');}" &
                   "return done('confirm');" &
                   $"}})({Js(site.Origin)},{Js(site.VotePath)},{Js(action.ToString.ToLowerInvariant)}," &
                   $"{expectedYen.ToString(CultureInfo.InvariantCulture)})"
        End Function

        ''' <summary>
        ''' A null value becomes an empty string literal rather than null, so the script always
        ''' compares against a string.
        ''' </summary>
        Private Function Js(value As String) As String
            Return JsonSerializer.Serialize(If(value, ""), JsonOptions)
        End Function

        ''' <summary>
        ''' Decodes twice: the outer text must be a JSON string literal whose content is the object
        ''' the script built. Anything else yields the Waiting state so callers can poll again. A
        ''' non-string outer value returns the initial result, and a parse error returns a fresh
        ''' one, dropping any fields read before the error.
        ''' </summary>
        Public Function Parse(scriptResult As String) As SubmitScriptResult
            Dim r As New SubmitScriptResult With {.State = SubmitScriptState.Waiting}
            Try
                Dim inner As String
                ' A null argument is parsed as empty text, which throws JsonException and ends as
                ' Waiting.
                Using outer = JsonDocument.Parse(If(scriptResult, ""))
                    If outer.RootElement.ValueKind <> JsonValueKind.String Then Return r
                    inner = outer.RootElement.GetString()
                End Using

                Using doc = JsonDocument.Parse(inner)
                    Dim root = doc.RootElement

                    ' Str gives an empty string for a missing state, which falls through to
                    ' Waiting.
                    Select Case Str(root, "state")
                        Case "wrongpage" : r.State = SubmitScriptState.WrongPage
                        Case "other" : r.State = SubmitScriptState.Other
                        Case "confirm" : r.State = SubmitScriptState.Confirm
                        Case "voteclicked" : r.State = SubmitScriptState.VoteClicked
                        Case "nopin" : r.State = SubmitScriptState.NoPin
                        Case "nobutton" : r.State = SubmitScriptState.NoButton
                        Case "nodialog" : r.State = SubmitScriptState.NoDialog
                        Case "mismatch" : r.State = SubmitScriptState.Mismatch
                        Case "submitted" : r.State = SubmitScriptState.Submitted
                        Case "cancelled" : r.State = SubmitScriptState.Cancelled
                        Case "alertclosed" : r.State = SubmitScriptState.AlertClosed
                        Case "result" : r.State = SubmitScriptState.Result
                        Case Else : r.State = SubmitScriptState.Waiting
                    End Select

                    ' Absent fields fall back by type to false, an empty string or no value. The
                    ' result screen sends no pinLength, so PinLength becomes 0 there. AcceptedBets
                    ' is set only when bets is present.
                    r.ConfirmOpen = Bool(root, "confirmOpen")
                    r.ConfirmText = Str(root, "confirmText")
                    r.ConfirmYen = Lng(root, "confirmYen")
                    r.AlertOpen = Bool(root, "alertOpen")
                    r.AlertText = Str(root, "alertText")
                    r.PinLength = CInt(Lng(root, "pinLength").GetValueOrDefault())
                    r.Errors = Str(root, "errors")
                    r.Completed = Bool(root, "completed")
                    Dim bets = Lng(root, "bets")
                    If bets.HasValue Then r.AcceptedBets = CInt(bets.Value)
                    r.AcceptedYen = Lng(root, "yen")

                    Dim rowsElem As JsonElement
                    ' Only string items are kept; a missing or non-array property adds nothing,
                    ' and receipts below follow the same rule.
                    If root.TryGetProperty("rows", rowsElem) AndAlso rowsElem.ValueKind = JsonValueKind.Array Then
                        r.Rows.AddRange(rowsElem.EnumerateArray() _
                                        .Where(Function(e) e.ValueKind = JsonValueKind.String) _
                                        .Select(Function(e) e.GetString()))
                    End If

                    Dim recElem As JsonElement
                    If root.TryGetProperty("receipts", recElem) AndAlso recElem.ValueKind = JsonValueKind.Array Then
                        r.Receipts.AddRange(recElem.EnumerateArray() _
                                            .Where(Function(e) e.ValueKind = JsonValueKind.String) _
                                            .Select(Function(e) e.GetString()))
                    End If
                End Using
            Catch ex As JsonException
                Return New SubmitScriptResult With {.State = SubmitScriptState.Waiting}
            Catch ex As InvalidOperationException
                ' Raised when the inner root is not an object, for example a bare number, because
                ' TryGetProperty needs an object.
                Return New SubmitScriptResult With {.State = SubmitScriptState.Waiting}
            Catch ex As FormatException
                Return New SubmitScriptResult With {.State = SubmitScriptState.Waiting}
            End Try
            Return r
        End Function

        Private Function Str(e As JsonElement, name As String) As String
            Dim j As JsonElement
            If Not e.TryGetProperty(name, j) Then Return ""
            Select Case j.ValueKind
                Case JsonValueKind.String : Return j.GetString()
                ' Numbers come back as their raw JSON text.
                Case JsonValueKind.Number : Return j.GetRawText()
                Case Else : Return ""
            End Select
        End Function

        Private Function Bool(e As JsonElement, name As String) As Boolean
            Dim j As JsonElement
            Return e.TryGetProperty(name, j) AndAlso j.ValueKind = JsonValueKind.True
        End Function

        Private Function Lng(e As JsonElement, name As String) As Long?
            Dim j As JsonElement
            If Not e.TryGetProperty(name, j) OrElse j.ValueKind <> JsonValueKind.Number Then Return Nothing
            ' CLng rounds halves to even, so 2.5 reads as 2 and 3.5 as 4.
            Return CLng(j.GetDouble())
        End Function

        ''' <summary>
        ''' Yields only Confirmed or Unknown. Confirmed needs exactly expectedRows rows, all reading
        ''' 成立, at least one receipt and none reading エラー, plus a matching total; a missing total
        ''' counts as matching. Example: expectedRows 3, three 成立 rows, receipt A1, yen 300 and
        ''' expectedYen 300 give Confirmed, while yen 200 gives Unknown.
        ''' </summary>
        Public Function Evaluate(r As SubmitScriptResult, expectedRows As Integer,
                                 expectedYen As Long) As BetPrepareResult
            ' Drops エラー entries and repeats, so receipts A1, A1, エラー become the single number A1,
            ' and the message leaves out the number part when none remain.
            Dim receiptNo = String.Join(" ", r.Receipts.Where(Function(x) x <> "エラー").Distinct())
            Dim msg = $"受付 {r.AcceptedBets.GetValueOrDefault()}件 {r.AcceptedYen.GetValueOrDefault():#,0}円" &
                      If(receiptNo <> "", $"（受付番号 {receiptNo}）", "")
            Dim allListed = r.Rows.Count = expectedRows AndAlso r.Rows.All(Function(x) x = "成立") AndAlso
                r.Receipts.Count > 0 AndAlso Not r.Receipts.Contains("エラー")
            Dim amountOk = Not r.AcceptedYen.HasValue OrElse r.AcceptedYen.Value = expectedYen

            If allListed AndAlso amountOk Then
                ' TotalYen is capped at Integer.MaxValue so that large positive amounts do not
                ' overflow the conversion.
                Return New BetPrepareResult With {
                    .Status = LedgerStatus.Confirmed,
                    .TotalYen = CInt(Math.Min(expectedYen, CLng(Integer.MaxValue))),
                    .ReceiptNo = receiptNo, .Message = msg
                }
            End If

            ' Counts each non-成立 row text, so rows 締切, 締切, エラー become 締切 2点 and エラー 1点. Rows
            ' absent from the list show only through the expected count in the message.
            Dim notFilled = r.Rows.Where(Function(x) x <> "成立").GroupBy(Function(x) x) _
                .Select(Function(g) $"{g.Key} {g.Count()}点").ToList
            Return New BetPrepareResult With {
                .Status = LedgerStatus.Unknown,
                .TotalYen = CInt(Math.Min(expectedYen, CLng(Integer.MaxValue))),
                .ReceiptNo = receiptNo,
                .Message = $"注文どおりに成立しませんでした: {msg}／入れた点数 {expectedRows}点・{expectedYen:#,0}円" &
                    If(notFilled.Count > 0, $"／成立しなかった: {String.Join("・", notFilled)}", "") &
                    If(r.Errors <> "", $"／サイトの注意: {r.Errors}", "") &
                    "（投票サイトの照会で確かめてください）"
            }
        End Function

    End Module

End Namespace
