' Builds a self-invoking JavaScript snippet for the voting page and reads back the JSON text it
' returns. Build serializes the target race, the bet groups and the cart mode as the argument. The
' script checks that it is on the expected page and race, then reads the session-stored cart.
' Depending on the mode, it then only reports, clicks the vote button, or writes the groups and
' re-renders before reading the cart again. Parse turns that snapshot into a CartScriptResult, and
' Contains and OtherRaceItemCount compare it with the race and items so that a caller can verify
' what reached the cart. ItemsFrom converts orders into the CartItem list that Build expects,
' using the same MaxItems and MaxUnits limits.
Imports System.Globalization
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Purchase

Namespace Voting

    ''' <summary>
    ''' 投票カート画面のスクリプト。
    ''' </summary>
    Public Module VoteCartScript

        ''' <summary>
        ''' Limit on the total number of items in the cart. It is sent to the script as maxItems and
        ''' also checked by ItemsFrom, so a single oversized batch fails before any page call.
        ''' </summary>
        Public Const MaxItems As Integer = 999

        ''' <summary>
        ''' Largest unit count per item. ItemsFrom turns each 100 yen into one unit, so one item can
        ''' be at most 99,900 yen.
        ''' </summary>
        Public Const MaxUnits As Integer = 999

        ''' <summary>
        ''' Build sends this lowercased as a.mode. The script returns early for check, clicks the
        ''' vote button for confirm, and fills the cart for the other two modes. Only replace clears
        ''' the cart first.
        ''' </summary>
        Public Enum CartMode

            Check

            Replace

            Append

            Confirm
        End Enum

        ''' <summary>
        ''' Every exit goes through done, which sets state on the shared out object and returns it
        ''' as JSON text, so the reply always has the same shape. Existing items count toward the
        ''' maxItems check only outside replace mode. For example, appending 100 items to a cart
        ''' that holds 900 gives 1000 and returns toomany. After filling, read runs again so the
        ''' returned groups show what the page stored. A render failure is kept in message and does
        ''' not change the filled state.
        ''' </summary>
        Private Const ScriptBody As String =
"(function(a){" &
"var out={state:'waiting',race:null,groups:[],draft:0,confirm:false,total:'',errors:'',message:''};" &
"var done=function(s){out.state=s;return JSON.stringify(out);};" &
"try{" &
"if(location.origin!==a.origin||location.pathname.replace(/\/+$/,'').toLowerCase()!==a.votePath)return done('wrongpage');" &
"if(document.readyState!=='complete'||typeof comKaime!=='object'||typeof PT0241Controller!=='object'||!window.sessionStorage)return done('waiting');" &
"if(comKaime.KIM_KEY_PRE!=='KIM')return done('waiting');" &
"var d=String(window.kaisaiDateT0001||''),j=String(window.keirinjyoT0001||''),r=String(window.raceNoT0001||'');" &
"if(!d||!j||!r)return done('waiting');" &
"out.race={date:d,place:parseInt(j,10),raceNo:parseInt(r,10)};" &
"var same=d===a.date&&parseInt(j,10)===a.place&&parseInt(r,10)===a.raceNo;" &
"var vis=function(e){return !!(e&&e.offsetParent!==null);};" &
"var read=function(){" &
"out.groups=[];" &
"var n=parseInt(sessionStorage.getItem(comKaime.KIM_CNT_KEY)||'0',10)||0;" &
"for(var i=0;i<n;i++){" &
"var g=comKaime.getGroup(comKaime.KIM_KEY_PRE+i);if(!g||!g.list)continue;" &
"var items=[];" &
"for(var k=0;k<g.list.length;k++){" &
"var arr=comKaime.kimKumibanX2Arr(g.list[k].kumiban);" &
"var m=(g.state==='2'||!g.single)?g.list[k].maisu:g.single.maisu;" &
"items.push({k:arr.join('|'),m:parseInt(m,10)||0});}" &
"out.groups.push({date:g.kaisaiDate,place:parseInt(g.keirinjyo,10),raceNo:parseInt(g.raceNo,10),kake:String(g.kakesiki),state:String(g.state),items:items});}" &
"out.draft=(window.editKaimeGroup&&editKaimeGroup.list)?editKaimeGroup.list.length:0;" &
"var pw=document.getElementById('kimTxtPassWord');out.confirm=vis(pw)&&!!document.getElementById('kimBtnVote');" &
"var t=Array.prototype.filter.call(document.querySelectorAll('.kimLblTotalGaku'),vis).map(function(e){return (e.innerText||'').trim();}).filter(function(s){return s;});" &
"out.total=t.length?t[t.length-1]:'';" &
"var er=Array.prototype.filter.call(document.querySelectorAll('.kimLblErrorMsg'),vis).map(function(e){return (e.innerText||'').replace(/\s+/g,' ').trim();}).filter(function(s){return s;});" &
"out.errors=er.join(' / ');};" &
"read();" &
"if(a.mode==='check')return done(out.confirm?'confirmscreen':(same?'ready':'otherrace'));" &
"if(!same)return done('otherrace');" &
"if(a.mode==='confirm'){if(out.confirm)return done('confirmscreen');" &
"var b=document.querySelector('button.kimBtnVote');" &
"if(!b||b.disabled||/(^|\s)disabled(\s|$)/.test(b.className)||!vis(b))return done('disabled');" &
"b.click();return done('clicked');}" &
"if(out.confirm)return done('confirmscreen');" &
"var add=0;for(var q=0;q<a.groups.length;q++)add+=a.groups[q].items.length;" &
"var have=0;if(a.mode!=='replace'){for(var h=0;h<out.groups.length;h++)have+=out.groups[h].items.length;}" &
"if(add+have>a.maxItems)return done('toomany');" &
"if(a.mode==='replace'){" &
"comKaime.kimClear();" &
"if(window.editKaimeGroup){editKaimeGroup=null;" &
"var tmp=document.getElementById('divTmp'+comKaime.KIM_KEY_PRE);" &
"if(tmp&&tmp.parentNode)tmp.parentNode.removeChild(tmp);}}" &
"var place=('00'+j).slice(-2);" &
"for(var gi=0;gi<a.groups.length;gi++){" &
"var src=a.groups[gi];var grp={groupId:'Tmp'+comKaime.KIM_KEY_PRE,setState:'1',state:'2',kaisaiDate:d,keirinjyo:place,raceNo:String(parseInt(r,10)),kakesiki:src.kake,procedures:'0',upDate:a.upDate,list:[]};" &
"for(var ii=0;ii<src.items.length;ii++){var it=src.items[ii];" &
"grp.list.push({kumiban:comKaime.kimGetKumibanX(it.k.split('')),maisu:it.m,ozz:it.o||'',ozzMax:it.x||''});}" &
"comKaime.setGroup(grp);}" &
"try{PT0241Controller.kimShow();PT0241Controller.kimTotal();PT0241Controller.kimSeirituYotei();PT0241Controller.btnControl();}catch(e2){out.message='render:'+(e2&&e2.message||e2);}" &
"read();return done('filled');}catch(e){out.message=String(e&&e.message||e);return done('error');}})"

        ''' <summary>
        ''' JavaScriptEncoder.Default escapes HTML-sensitive and non-ASCII characters, so the
        ''' serialized payload can be placed directly into the script text.
        ''' </summary>
        Private ReadOnly JsonOptions As New JsonSerializerOptions With {.Encoder = JavaScriptEncoder.Default}

        ''' <summary>
        ''' Items are grouped by SiteBetType, so each site bet type becomes one cart group. A null
        ''' items list produces an empty groups array.
        ''' </summary>
        Public Function Build(
            site As VoteSiteInfo, race As RaceKey,
            items As IReadOnlyList(Of CartItem),
            mode As CartMode, updatedAt As String) As String

            ' votePath is lowercased because the script lowercases the page path, after stripping
            ' trailing slashes, before comparing the two.
            Dim payload = New With {
                .origin = site.Origin,
                .votePath = site.VotePath.ToLowerInvariant(),
                .mode = mode.ToString().ToLowerInvariant(),
                .date = race.DateText,
                .place = race.PlaceCode,
                .raceNo = race.RaceNo,
                .upDate = If(updatedAt, ""),
                .groups = (
                    From i In If(items, CType(Array.Empty(Of CartItem)(), IReadOnlyList(Of CartItem)))
                    Group i By i.SiteBetType Into g = Group
                    Select New With {
                        .kake = SiteBetType,
                        .items = (From i In g Select New With {.k = i.Digits, .m = i.Units, .o = i.Odds, .x = i.OddsMax}).ToList()
                    }).ToList(),
                .maxItems = MaxItems
            }
            ' The script text is a parenthesized function expression, so appending the JSON in
            ' parentheses calls it with the payload as a.
            Return ScriptBody & "(" & JsonSerializer.Serialize(payload, JsonOptions) & ")"
        End Function

        ''' <summary>
        ''' An empty answer is reported as Waiting, not as an error. Malformed JSON gives Error with
        ''' the parser message, and missing fields fall back to "" or 0 through Str and Int.
        ''' </summary>
        Public Function Parse(scriptResult As String) As CartScriptResult

            Dim answer = VoteLoginScript.ReadString(scriptResult)
            Dim out As New CartScriptResult With {.Raw = answer}
            If answer = "" Then
                out.State = CartScriptState.Waiting
                Return out
            End If

            Try
                Using doc = JsonDocument.Parse(answer)
                    Dim root = doc.RootElement
                    out.State = ParseState(Str(root, "state"))
                    out.Message = Str(root, "message")
                    ' Non-breaking spaces in the error text are turned into ordinary spaces before
                    ' trimming.
                    out.Errors = Str(root, "errors").Replace(ChrW(160), " "c).Trim()
                    Dim confirm As JsonElement
                    out.ConfirmShown = root.TryGetProperty("confirm", confirm) _
            AndAlso confirm.ValueKind = JsonValueKind.True
                    out.DraftCount = Int(root, "draft")

                    Dim total As Integer
                    ' Thousands separators and the yen sign are removed first. NumberStyles.None
                    ' then rejects signs, decimals and inner spaces, so "1,200円" gives 1200, while
                    ' any other text leaves TotalYen unchanged.
                    If Integer.TryParse(Str(root, "total").Replace(",", "").Replace("円", "").Trim(),
                NumberStyles.None, CultureInfo.InvariantCulture, total) Then out.TotalYen = total

                    Dim page As JsonElement
                    If root.TryGetProperty("race", page) AndAlso page.ValueKind = JsonValueKind.Object Then _
                out.PageRace = (Str(page, "date"), Int(page, "place"), Int(page, "raceNo"))

                    Dim groups As JsonElement
                    If root.TryGetProperty("groups", groups) AndAlso groups.ValueKind = JsonValueKind.Array Then
                        For Each g In groups.EnumerateArray()
                            Dim cg As New CartGroup With {
                            .RaceDate = Str(g, "date"),
                            .PlaceCode = Int(g, "place"),
                            .RaceNo = Int(g, "raceNo"),
                            .SiteBetType = Str(g, "kake"),
                            .State = Str(g, "state")
                        }
                            Dim items As JsonElement
                            If g.TryGetProperty("items", items) AndAlso items.ValueKind = JsonValueKind.Array Then
                                For Each i In items.EnumerateArray()
                                    ' The script joins the digit array with "|". Removing the
                                    ' separators gives one digit string that Contains compares
                                    ' against CartItem.Digits.
                                    cg.Items.Add((Str(i, "k").Replace("|", ""), Int(i, "m")))
                                Next
                            End If
                            out.Groups.Add(cg)
                        Next
                    End If
                End Using
            Catch ex As JsonException
                out.State = CartScriptState.Error
                out.Message = "応答を読めませんでした: " & ex.Message
            End Try

            Return out
        End Function

        ''' <summary>
        ''' Any unknown or empty state falls back to Waiting rather than Error.
        ''' </summary>
        Private Function ParseState(s As String) As CartScriptState
            Select Case s
                Case "ready" : Return CartScriptState.Ready
                Case "otherrace" : Return CartScriptState.OtherRace
                Case "filled" : Return CartScriptState.Filled
                Case "clicked" : Return CartScriptState.Clicked
                Case "confirmscreen" : Return CartScriptState.ConfirmScreen
                Case "disabled" : Return CartScriptState.Disabled
                Case "wrongpage" : Return CartScriptState.WrongPage
                Case "toomany" : Return CartScriptState.TooMany
                Case "error" : Return CartScriptState.Error
                Case Else : Return CartScriptState.Waiting
            End Select
        End Function

        ''' <summary>
        ''' Numbers are returned as raw JSON text. A missing property, another value kind or a
        ''' non-object parent gives an empty string.
        ''' </summary>
        Private Function Str(el As JsonElement, name As String) As String
            Dim v As JsonElement
            If el.ValueKind <> JsonValueKind.Object OrElse Not el.TryGetProperty(name, v) Then Return ""
            Select Case v.ValueKind
                Case JsonValueKind.String : Return v.GetString()
                Case JsonValueKind.Number : Return v.GetRawText()
                Case Else : Return ""
            End Select
        End Function

        ''' <summary>
        ''' Accepts numbers that fit Int32 and numeric strings. Fractions, overflow, null and
        ''' missing properties all give 0.
        ''' </summary>
        Private Function Int(el As JsonElement, name As String) As Integer
            Dim v As JsonElement
            If el.ValueKind <> JsonValueKind.Object OrElse Not el.TryGetProperty(name, v) Then Return 0
            Dim n As Integer
            If v.ValueKind = JsonValueKind.Number AndAlso v.TryGetInt32(n) Then Return n
            If v.ValueKind = JsonValueKind.String AndAlso Integer.TryParse(v.GetString(), n) Then Return n
            Return 0
        End Function

        ''' <summary>いまのカートが再構築したカートと一致しているか（重複投票防止）。</summary>
        Public Function Contains(result As CartScriptResult, race As RaceKey,
                         items As IReadOnlyList(Of CartItem),
                         Optional before As CartScriptResult = Nothing) As Boolean

            ' Both sides are ordinal-sorted lists of "type:digits:units" keys for this race only,
            ' so order is ignored but duplicates count. When before is given, the expected list is
            ' the new items plus what that earlier snapshot held for the race, as in append mode.
            ' For example, if before held A:12:1 and the items add A:34:2, the cart must hold
            ' exactly those two keys.
            Dim actual = Flatten(result, race)
            Dim expect = (From i In items Select $"{i.SiteBetType}:{i.Digits}:{i.Units}").ToList()
            If before IsNot Nothing Then expect.AddRange(Flatten(before, race))
            expect.Sort(StringComparer.Ordinal)
            Return actual.SequenceEqual(expect)
        End Function

        ''' <summary>
        ''' Keeps only groups whose date, place and race number all match the given race, then emits
        ''' one key per item, sorted for comparison.
        ''' </summary>
        Private Function Flatten(result As CartScriptResult, race As RaceKey) As List(Of String)
            Dim list = (From g In result.Groups
                    Where g.RaceDate = race.DateText AndAlso g.PlaceCode = race.PlaceCode AndAlso g.RaceNo = race.RaceNo
                    From i In g.Items Select $"{g.SiteBetType}:{i.Item1}:{i.Item2}").ToList()
            list.Sort(StringComparer.Ordinal)
            Return list
        End Function

        ''' <summary>
        ''' Sums the items in groups for any other race. Contains ignores those groups, so they are
        ''' only visible through this count.
        ''' </summary>
        Public Function OtherRaceItemCount(result As CartScriptResult, race As RaceKey) As Integer
            Return (From g In result.Groups
                Where g.RaceDate <> race.DateText OrElse g.PlaceCode <> race.PlaceCode OrElse g.RaceNo <> race.RaceNo
                Select g.Items.Count).Sum()
        End Function

        ''' <summary>
        ''' Rules 1点は1個の買い目を指します。100円ごとに1個ずつ
        ''' </summary>
        Public Function ItemsFrom(orders As IEnumerable(Of BetOrder),
        oddsOf As Func(Of BetType, String, OddsValue?)) As List(Of CartItem)
            ' Each order's amount must be a positive multiple of 100 yen within MaxUnits units.
            ' For example, 300 yen gives Units 3, while 250 or 100,000 yen throws.
            Dim items As New List(Of CartItem)
            For Each o In orders
                If o.UnitYen < 100 OrElse o.UnitYen Mod 100 <> 0 OrElse o.UnitYen \ 100 > MaxUnits Then
                    Throw New ArgumentException($"1点の金額は100円単位で、{MaxUnits * 100:#,0}円までです（{o.UnitYen:#,0}円）。")
                End If
                For Each c In o.Combinations
                    ' Every combination is checked against its bet type before any item is built,
                    ' so one bad combination rejects the whole call.
                    If Not PurchaseGuard.IsValidCombination(o.BetType, c) Then
                        Throw New ArgumentException($"買い目の形式が正しくありません（{BetTypeInfo.DisplayName(o.BetType)} {c}）。")
                    End If

                    Dim item As New CartItem With {
                    .BetType = o.BetType,
                    .Combination = c,
                    .Units = o.UnitYen \ 100
                }
                    ' Odds are optional. If oddsOf is null or the value is unavailable, Odds and
                    ' OddsMax stay unset, and the script then sends empty strings.
                    Dim odds = If(oddsOf Is Nothing, CType(Nothing, OddsValue?), oddsOf(o.BetType, c))
                    If odds.HasValue AndAlso odds.Value.IsAvailable Then
                        item.Odds = OddsText(odds.Value.Low)
                        ' ワイドは範囲で渡す
                        If o.BetType = BetType.Wide Then item.OddsMax = OddsText(odds.Value.High)
                    End If
                    items.Add(item)
                Next
            Next
            ' The limit counts expanded combinations, not orders, and is checked only after the
            ' whole list is built.
            If items.Count > MaxItems Then _
    Throw New ArgumentException($"1回に入れられるのは {MaxItems}点 までです（{items.Count}点）。")
            Return items
        End Function

        ''' <summary>
        ''' NaN, zero and negative values give an empty string. Larger values are capped at 9999.9
        ''' and shown with one decimal, so 12.34 becomes "12.3".
        ''' </summary>
        Public Function OddsText(value As Double) As String
            If Double.IsNaN(value) OrElse value <= 0 Then Return ""
            Return Math.Min(value, 9999.9).ToString("0.0", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Lists at most max items and then adds a count of the rest. For example, 8 items with max
        ''' 6 show six entries followed by "…ほか2点".
        ''' </summary>
        Public Function Describe(items As IReadOnlyList(Of CartItem), Optional max As Integer = 6) As String
            Dim head = String.Join("、", items.Take(max).Select(
        Function(i) $"{BetTypeInfo.DisplayName(i.BetType)} {i.Combination} ×{i.Units}"))
            Return head & If(items.Count > max, $" …ほか{items.Count - max}点", "")
        End Function

    End Module

End Namespace
