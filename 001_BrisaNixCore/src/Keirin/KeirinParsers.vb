' Turns JSON responses from the official keirin site's API into the app's model objects: the day's
' venue list, a venue's sale status, a venue's race cards, one race's racer details, the bet types
' on sale, odds snapshots and race results. Each public Parse function opens the text with Open,
' rejects error responses with CheckResult, and then reads fields mostly through the Str, Int, Num
' and Bool helpers. Those helpers turn missing or malformed values into empty text, zero, NaN or
' False rather than throwing. Hard failures surface as KeirinParseException: blank or non-JSON
' text, a nonzero resultCd, a missing required block, or a response for another venue or date.
' Clock strings go through ToTime, which moves early-morning times onto the next day.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Text.Json
Imports BrisaNix.Core.Models

Namespace Keirin
    ''' <summary>
    ''' 公式サイト（keirin.jp）の API 応答（JSON）から、このアプリの各種データを作る変換（パーサ）群。
    ''' </summary>
    Public Module KeirinParsers

        ''' <summary>日付の切り替え時刻（午前5時）。これより前の時刻は翌日扱い。</summary>
        Private Const DayChangeHour As Integer = 5

#Region "開催一覧"

        ''' <summary>C0101（その日の開催一覧）の応答を変換する。利用できない場合は Result 異常。</summary>
        Public Function ParseVenues(json As String, raceDate As Date) As IReadOnlyList(Of VenueListEntry)
            ' The JsonDocument is disposed when the Using block ends, so no JsonElement read from
            ' it may be kept past this function. Only plain strings and numbers are copied into
            ' the results.
            Using doc = Open(json)
                Dim root = doc.RootElement
                CheckResult(root, "開催情報")

                Dim list As New List(Of VenueListEntry)
                Dim kinfo As JsonElement
                ' A missing or non-array kInfo is not treated as an error. It yields an empty
                ' list, which callers cannot tell apart from a day with no venues.
                If Not root.TryGetProperty("kInfo", kinfo) OrElse kinfo.ValueKind <> JsonValueKind.Array Then
                    Return list
                End If

                For Each st In kinfo.EnumerateArray()
                    Dim placeCode = Int(st, "KeirinCd")
                    Dim encPrm = Str(st, "encPrm")
                    ' Entries without a positive venue code or without an encPrm key are dropped.
                    ' The key is stored as VenueListEntry.Key, and the entry would be unusable
                    ' without it.
                    If placeCode <= 0 OrElse encPrm.Length = 0 Then Continue For

                    Dim name = Str(st, "jyoName")
                    ' The venue name is handed to VenueCatalog for every accepted entry before the
                    ' VenueDay is built. An empty jyoName is still passed through as-is.
                    VenueCatalog.Register(placeCode, name)

                    Dim venue As New VenueDay() With {
                        .PlaceCode = placeCode,
                        .RaceDate = raceDate.Date,
                        .BroadcastCode = If(Int(st, "bKeirinCd") > 0, Int(st, "bKeirinCd"), placeCode),
                        .Grade = Str(st, "gradeIconChar"),
                        .DayText = Str(st, "nitijiIconChar"),
                        .TimeZoneLabel = TimeZoneName(Str(st, "kaisaiIconChar")),
                        .AdvanceSale = (Int(st, "zenjituFlg") = 1)
                    }
                    ' The tags list receives the grade and the time-zone label only when they are
                    ' non-empty. An unrecognised time-zone icon therefore adds no tag, because
                    ' TimeZoneName returns "".
                    If venue.Grade.Length > 0 Then venue.Tags.Add(venue.Grade)
                    If venue.TimeZoneLabel.Length > 0 Then venue.Tags.Add(venue.TimeZoneLabel)

                    list.Add(New VenueListEntry() With {
                        .Venue = venue,
                        .Key = encPrm,
                        .HasResults = (Int(st, "btnFlgResult") = 1)
                    })
                Next
                Return list
            End Using
        End Function

        ''' <summary>公式サイトのアイコン文字（開催時間帯）をオッズエッジ流の名称にする。</summary>
        Public Function TimeZoneName(iconChar As String) As String
            ' Any icon value other than the three listed ones, including an empty string from a
            ' missing field, maps to "". Callers treat that as "no time-zone label".
            Select Case iconChar
                Case "3" : Return "ナイター"
                Case "5" : Return "ミッドナイト"
                Case "8" : Return "モーニング"
                Case Else : Return ""
            End Select
        End Function

#End Region

#Region "場の発売状況"

        ''' <summary>C0201（その場の発売状況）の応答を変換する。範囲外やエラーコードは異常。</summary>
        ''' <param name="placeCode">問い合わせた競輪場コード。応答の会場コードと突き合わせ、ズレは異常にする。</param>
        Public Function ParseVenueHeader(json As String, raceDate As Date, placeCode As Integer) As VenueHeader
            Using doc = Open(json)
                Dim root = doc.RootElement
                CheckResult(root, "場の情報")

                Dim data As JsonElement
                ' Unlike the venue list, this response must carry the C0201data object. Without it
                ' there is nothing to build a header from, so parsing stops with an exception.
                If Not root.TryGetProperty("C0201data", data) OrElse data.ValueKind <> JsonValueKind.Object Then
                    Throw New KeirinParseException("場の情報を読み取れませんでした（C0201data がありません）。")
                End If

                ' 応答が別の場や別の日を指していたら取り違えを防ぐため異常にする
                Dim gotPlace = Int(data, "selKjyoCd")
                ' The venue check is skipped when selKjyoCd is absent or non-numeric, because Int
                ' then returns 0. Only a positive code that differs from the requested one is
                ' rejected.
                If gotPlace > 0 AndAlso gotPlace <> placeCode Then
                    Throw New KeirinParseException($"別の場の情報が返りました（{gotPlace}）。")
                End If
                Dim gotDate = Str(data, "selKaisai")
                ' The date is compared only when selKaisai is exactly 8 characters. Any other
                ' length, including missing, is accepted without checking.
                If gotDate.Length = 8 AndAlso gotDate <> raceDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture) Then
                    Throw New KeirinParseException($"別の日の情報が返りました（{gotDate}）。")
                End If

                Dim result As New VenueHeader() With {
                    .Progress = New VenueProgress() With {
                        .PlaceCode = placeCode,
                        .NowRaceNo = Int(data, "selRaceNo"),
                        .Title = Str(data, "raceName"),
                        .Cancelled = Bool(data, "flgSectionCancel")
                    }
                }

                ' 各レースの予想キーと、発走済み・返還の状況（C0201race）
                Dim races As JsonElement
                ' Race numbers come from array position starting at 1, not from a field in each
                ' element, so the array order decides which key belongs to which race.
                If data.TryGetProperty("C0201race", races) AndAlso races.ValueKind = JsonValueKind.Array Then
                    Dim n = 0
                    For Each r In races.EnumerateArray()
                        n += 1
                        Dim key = Str(r, "encParaR")
                        ' RaceCount counts every element, including those with an empty encParaR.
                        ' Such races get no entry in RaceKeys but still advance n.
                        If key.Length > 0 Then result.RaceKeys(n) = key
                        If Bool(r, "flgRaceEnd") Then result.Progress.EndedRaces.Add(n)
                        If Str(r, "rcvRefund") = "1" Then result.Progress.RefundRaces.Add(n)
                    Next
                    result.Progress.RaceCount = n
                End If

                ' 現在の受付期限（この時刻を過ぎると今のレースは閉じる）
                Dim detail As JsonElement
                If data.TryGetProperty("C0201racedtl", detail) AndAlso detail.ValueKind = JsonValueKind.Object Then
                    ' NowDeadline is only overwritten when aftBetTime parses. An empty or
                    ' malformed time leaves whatever default VenueHeader.Progress starts with.
                    Dim deadline = ToTime(raceDate, Str(detail, "aftBetTime"))
                    If deadline IsNot Nothing Then result.Progress.NowDeadline = deadline
                End If

                Return result
            End Using
        End Function

#End Region

#Region "場の出走表一覧"

        ''' <summary>D0106（場内一括の出走表）の応答を、1場のレース一覧へ変換する。</summary>
        ''' <param name="placeCode">問い合わせた競輪場コード。応答の会場コードと突き合わせ、ズレは異常にする。</param>
        Public Function ParseVenueRaces(json As String, raceDate As Date, placeCode As Integer) As IReadOnlyList(Of RaceInfo)
            Using doc = Open(json)
                Dim root = doc.RootElement
                CheckResult(root, "出走表一覧")

                ' This endpoint carries its venue code at the root as keirinCd, not inside a data
                ' object. As in ParseVenueHeader, a missing or zero code skips the check.
                Dim gotPlace = Int(root, "keirinCd")
                If gotPlace > 0 AndAlso gotPlace <> placeCode Then
                    Throw New KeirinParseException($"別の場の出走表が返りました（{gotPlace}）。")
                End If

                Dim races As New List(Of RaceInfo)
                Dim raceItems As JsonElement
                If Not root.TryGetProperty("rInfo", raceItems) OrElse raceItems.ValueKind <> JsonValueKind.Array Then
                    Return races
                End If

                For Each ri In raceItems.EnumerateArray()
                    Dim raceNo = Int(ri, "raceNo")
                    Dim deadline = ToTime(raceDate, Str(ri, "denTime"))
                    ' A race needs both a positive raceNo and a parseable denTime. Without a
                    ' deadline it cannot be scheduled, so the race is dropped from the list rather
                    ' than kept half-filled.
                    If raceNo <= 0 OrElse deadline Is Nothing Then Continue For

                    ' StartTime falls back to the deadline when stTime is missing, unparseable, or
                    ' earlier than the deadline. This keeps StartTime >= Deadline; for example, a
                    ' start of 10:25 with a deadline of 10:30 becomes 10:30.
                    Dim start = ToTime(raceDate, Str(ri, "stTime"))
                    Dim race As New RaceInfo() With {
                        .Key = New RaceKey(raceDate, placeCode, raceNo),
                        .Deadline = deadline.Value,
                        .StartTime = If(start IsNot Nothing AndAlso start.Value >= deadline.Value, start.Value, deadline.Value),
                        .ClassName = Str(ri, "syumoku"),
                        .LineName = Str(ri, "line"),
                        .Seri = (Int(ri, "seri") = 1),
                        .Status = If(Int(ri, "ozzFlg") = 1, RaceSaleStatus.OnSale, RaceSaleStatus.BeforeSale)
                    }
                    race.StatusText = If(race.Status = RaceSaleStatus.OnSale, "発売中", "発売前")

                    ' 出場表（車番・選手・府県・脚質・予想印・補足）
                    Dim players As JsonElement
                    If ri.TryGetProperty("sInfo", players) AndAlso players.ValueKind = JsonValueKind.Array Then
                        For Each st In players.EnumerateArray()
                            Dim car = Int(st, "syaban")
                            ' Car numbers outside 1–9 are skipped, which also drops rows whose
                            ' syaban is missing (Int gives 0). Absent riders stay in the list,
                            ' flagged by the character 欠 in the note.
                            If car < 1 OrElse car > 9 Then Continue For
                            Dim note = Str(st, "assen")
                            race.Racers.Add(New RacerEntry() With {
                                .Car = car,
                                .Name = CleanName(Str(st, "senName")),
                                .PlayerCode = Str(st, "senNo"),
                                .Prefecture = Squeeze(Str(st, "huken")),
                                .LegType = Str(st, "kyaku"),
                                .Mark = Str(st, "Yosoin"),
                                .Note = note,
                                .Absent = note.Contains("欠")
                            })
                        Next
                        ' Brackets are assigned only after the loop because BracketOf needs the
                        ' final racer count. That count includes absent riders but not rows
                        ' skipped for a bad car number.
                        For Each a In race.Racers
                            a.Bracket = BracketOf(a.Car, race.Racers.Count)
                        Next
                    End If

                    ' 並び表示（選手の並びの配置）
                    If Int(ri, "narabiFlg") = 1 Then
                        Dim narabi As JsonElement
                        If ri.TryGetProperty("nInfo", narabi) AndAlso narabi.ValueKind = JsonValueKind.Array Then
                            ' Lines are built only when narabiFlg is 1 and nInfo is an array.
                            ' Otherwise race.Lines keeps whatever RaceInfo initialises it to.
                            race.Lines = BuildLines(
                                narabi.EnumerateArray().Select(
                                    Function(x) (Int(x, "syaban"), Int(x, "narabiX"), Int(x, "narabiY"))))
                        End If
                    End If

                    races.Add(race)
                Next
                Return races
            End Using
        End Function

        ''' <summary>並び表示の座標をラインの並びに変換する。横の座標が2以上離れたところでラインを分ける。</summary>
        Public Function BuildLines(positions As IEnumerable(Of (car As Integer, x As Integer, y As Integer))) As List(Of List(Of Integer))
            ' Groups cars into lines by horizontal position. Points are sorted by x, then y, and a
            ' new group starts whenever x jumps by more than 1 from the previous point. Example:
            ' (car 1, x 1), (car 2, x 2), (car 3, x 4) gives [[1, 2], [3]], because 4 − 2 = 2 > 1.
            Dim lines As New List(Of List(Of Integer))
            Dim current As List(Of Integer) = Nothing
            Dim lastX = Integer.MinValue
            ' Points with a non-positive car or x are discarded first. Zero coordinates from
            ' missing fields therefore never form a line of their own.
            For Each p In positions _
                    .Where(Function(q) q.car > 0 AndAlso q.x > 0) _
                    .OrderBy(Function(q) q.x).ThenBy(Function(q) q.y)
                ' The current Is Nothing test must come first. OrElse then skips p.x - lastX on
                ' the first point, where lastX is Integer.MinValue and the subtraction would
                ' overflow.
                If current Is Nothing OrElse p.x - lastX > 1 Then
                    current = New List(Of Integer)
                    lines.Add(current)
                End If
                current.Add(p.car)
                lastX = p.x
            Next
            Return lines
        End Function

        ''' <summary>車番から枠番を求める。8・9車立ては後ろの車番を2車ずつ詰めて数える（オッズエッジの表示に合わせる）。</summary>
        Public Function BracketOf(car As Integer, carCount As Integer) As Integer
            ' Maps a car number to a bracket number; a non-positive car gives 0. With 8 cars, cars
            ' 1–4 keep their number and 5–6 → 5, 7–8 → 6. With 9 cars, cars 1–3 keep their number
            ' and 4–5 → 4, 6–7 → 5, 8–9 → 6. For 7 or fewer cars, the bracket equals the car
            ' number, capped at 7.
            If car <= 0 Then Return 0
            Select Case carCount
                Case 8
                    ' 5番以降は2車ずつ同じ枠
                    Return If(car <= 4, car, 5 + (car - 5) \ 2)
                Case 9
                    ' 4番以降は2車ずつ同じ枠
                    Return If(car <= 3, car, 4 + (car - 4) \ 2)
                Case Else
                    Return Math.Min(car, 7)
            End Select
        End Function

#End Region

#Region "レース出走表"

        ''' <summary>D0101（レースの出場選手）の応答を変換する。</summary>
        Public Function ParseRaceCard(json As String) As IReadOnlyList(Of RacerEntry)
            Using doc = Open(json)
                Dim root = doc.RootElement
                CheckResult(root, "出走表")

                Dim list As New List(Of RacerEntry)
                Dim rows As JsonElement
                ' As with the venue list, a missing or non-array sensyuTypeInfo gives an empty
                ' list rather than an exception.
                If Not root.TryGetProperty("sensyuTypeInfo", rows) OrElse rows.ValueKind <> JsonValueKind.Array Then
                    Return list
                End If

                For Each st In rows.EnumerateArray()
                    Dim car = Int(st, "syaban")
                    If car < 1 OrElse car > 9 Then Continue For
                    Dim note = Str(st, "ketujyouTuikaHojyu")
                    ' HasDetails is set on every row here. This marks the entries as carrying the
                    ' full statistics, unlike the slimmer entries built by ParseVenueRaces.
                    ' Numeric stats that are missing come out as 0 through Int or NaN through Num.
                    list.Add(New RacerEntry() With {
                        .Car = car,
                        .Bracket = Int(st, "wakuban"),
                        .Name = CleanName(Str(st, "sensyuName")),
                        .PlayerCode = Str(st, "sensyuRegistNo"),
                        .Prefecture = Squeeze(Str(st, "huKen")),
                        .LegType = Str(st, "kyakusitu"),
                        .Mark = Str(st, "yosoin"),
                        .Note = note,
                        .Absent = note.Contains("欠"),
                        .HasDetails = True,
                        .Rank = Str(st, "kyuhan"),
                        .Graduation = Str(st, "sotugyouki"),
                        .Age = Int(st, "age"),
                        .Score = Num(st, "heikinTokuten"),
                        .WinRate = Num(st, "syouritu"),
                        .Rate2 = Num(st, "rentairitu2"),
                        .Rate3 = Num(st, "rentairitu3"),
                        .NigeCount = Int(st, "nigeCnt"),
                        .MakuriCount = Int(st, "makuriCnt"),
                        .SashiCount = Int(st, "sasiCnt"),
                        .MarkCount = Int(st, "markCnt"),
                        .BackCount = Int(st, "backCnt"),
                        .HomeCount = Int(st, "homeTori"),
                        .StartCount = Int(st, "stTori"),
                        .PrevRank = Str(st, "prevKyuhan")
                    })
                Next
                ' The response's own wakuban is kept when positive. Only rows without one fall
                ' back to BracketOf, which uses the count of accepted rows.
                For Each a In list
                    If a.Bracket <= 0 Then a.Bracket = BracketOf(a.Car, list.Count)
                Next
                Return list
            End Using
        End Function

#End Region

#Region "発売している券種"

        ''' <summary>D0104（今日発売している券種）の応答から、発売中の券種だけを取り出す。</summary>
        Public Function ParseSoldBetTypes(json As String) As IReadOnlyList(Of BetType)
            Using doc = Open(json)
                Dim root = doc.RootElement
                CheckResult(root, "発売している券種")

                Dim data As JsonElement
                ' The data object is required here. A response that passes CheckResult but lacks
                ' it is still an error.
                If Not root.TryGetProperty("data", data) OrElse data.ValueKind <> JsonValueKind.Object Then
                    Throw New KeirinParseException("発売している券種を読み取れませんでした（data がありません）。")
                End If

                Dim sold As New List(Of BetType)
                ' The result follows the order of BetTypeInfo.AllBetTypes. A bet type counts as
                ' sold only when its flag reads exactly "1"; a missing flag, "0", or true/false
                ' values that ElementText maps to "1"/"0" are handled the same way.
                For Each bt In BetTypeInfo.AllBetTypes
                    If Str(data, SoldFlagName(bt)) = "1" Then sold.Add(bt)
                Next
                Return sold
            End Using
        End Function

        ''' <summary>
        ''' Bet types not matched above, which includes BracketQuinella, fall through to the
        ''' bracket-quinella flag name.
        ''' </summary>
        Private Function SoldFlagName(bt As BetType) As String
            Select Case bt
                Case BetType.Trifecta : Return "hatubai3Rentan"
                Case BetType.Trio : Return "hatubai3Renhuku"
                Case BetType.Exacta : Return "hatubai2Syatan"
                Case BetType.Quinella : Return "hatubai2Syahuku"
                Case BetType.Wide : Return "hatubaiWide"
                Case BetType.BracketExacta : Return "hatubai2Wakutan"
                Case Else : Return "hatubai2Wakuhuku"
            End Select
        End Function

#End Region

#Region "オッズ"

        ''' <summary>オッズエッジの券種番号。</summary>
        Public Function OddsKindNo(bt As BetType) As Integer
            ' Gives each bet type its fixed kind number, 1 to 7. Unlike the field-name mappers,
            ' this function throws for any bet type it does not list instead of falling back.
            Select Case bt
                Case BetType.BracketQuinella : Return 1
                Case BetType.Exacta : Return 2
                Case BetType.BracketExacta : Return 3
                Case BetType.Quinella : Return 4
                Case BetType.Wide : Return 5
                Case BetType.Trifecta : Return 6
                Case BetType.Trio : Return 7
                Case Else : Throw New ArgumentOutOfRangeException(NameOf(bt))
            End Select
        End Function

        ''' <summary>
        ''' Names the property inside data that holds a bet type's odds. The Else branch covers Trio
        ''' and anything else not listed.
        ''' </summary>
        Private Function OddsDataName(bt As BetType) As String
            Select Case bt
                Case BetType.BracketQuinella : Return "ozz2WakuhukuData"
                Case BetType.Exacta : Return "ozz2SyatanData"
                Case BetType.BracketExacta : Return "ozz2WakutanData"
                Case BetType.Quinella : Return "ozz2SyahukuData"
                Case BetType.Wide : Return "ozzWideData"
                Case BetType.Trifecta : Return "ozz3RentanData"
                Case Else : Return "ozz3RenhukuData"
            End Select
        End Function

        ''' <summary>D0301（オッズ）の応答を1スナップショットへ変換する。TP_OZZ は幅のあるオッズの上限。表示順は組番の順。</summary>
        Public Function ParseOdds(json As String, race As RaceKey, bt As BetType,
                                  fetchedAt As Date) As OddsFetchResult
            Using doc = Open(json)
                Dim root = doc.RootElement
                CheckResult(root, "オッズ")

                Dim data As JsonElement
                If Not root.TryGetProperty("data", data) OrElse data.ValueKind <> JsonValueKind.Object Then
                    Throw New KeirinParseException("オッズを読み取れませんでした（data がありません）。")
                End If

                Dim result As New OddsFetchResult() With {
                    .Race = race,
                    .BetType = bt,
                    .Message = Str(data, "karaGamenMsg")
                }
                ' endFlg is read before the empty-page check. A page that is both empty and ended
                ' still returns NoData, not Final.
                Dim ended = (Str(data, "endFlg") = "1")

                ' 空画面のもの・オッズデータが無いものはデータなし
                Dim ozzData As JsonElement
                ' An empty-page flag, a missing odds block for this bet type, or a non-object
                ' block all give NoData, with any karaGamenMsg kept in Message.
                If Str(data, "karaGamenFlg") = "1" OrElse
                        Not data.TryGetProperty(OddsDataName(bt), ozzData) OrElse
                        ozzData.ValueKind <> JsonValueKind.Object Then
                    result.State = OddsPageState.NoData
                    Return result
                End If

                ' 下限オッズ（DN_OZZ・OZZ）と上限オッズ（TP_OZZ）を読む。キーの後ろは車番の数字列。
                Dim minDict As New Dictionary(Of String, Double)
                Dim maxDict As New Dictionary(Of String, Double)
                Dim updated As TimeSpan? = Nothing
                For Each item In ozzData.EnumerateObject()
                    Select Case item.Name
                        Case "UP_DATE"
                            ' UP_DATE becomes the snapshot's update time. If it cannot be parsed,
                            ' updated stays Nothing and the snapshot is still produced.
                            updated = UpdateTime(ElementText(item.Value))
                        Case Else
                            ' Key prefixes decide where a value goes. TP_OZZ feeds the upper
                            ' bound. DN_OZZ and plain OZZ both feed the lower bound, so the
                            ' 6-character prefixes are stripped with Substring(6) and OZZ with
                            ' Substring(3). Keys with any other prefix are ignored.
                            Dim isMax = item.Name.StartsWith("TP_OZZ", StringComparison.Ordinal)
                            Dim digits As String
                            If isMax OrElse item.Name.StartsWith("DN_OZZ", StringComparison.Ordinal) Then
                                digits = item.Name.Substring(6)
                            ElseIf item.Name.StartsWith("OZZ", StringComparison.Ordinal) Then
                                digits = item.Name.Substring(3)
                            Else
                                Continue For
                            End If
                            ' The remaining digits must form a valid combination for this bet
                            ' type, or the key is skipped. Because DN_OZZ and OZZ write into the
                            ' same dictionary, whichever appears later in the object wins for a
                            ' given combination.
                            Dim comb = CombinationFromDigits(bt, digits)
                            If comb Is Nothing Then Continue For
                            Dim v = ElementNumber(item.Value)
                            If isMax Then
                                maxDict(comb) = v
                            Else
                                minDict(comb) = v
                            End If
                    End Select
                Next

                ' Having only upper bounds, or no usable keys at all, is treated as no data,
                ' because every entry needs a lower bound.
                If minDict.Count = 0 Then
                    result.State = OddsPageState.NoData
                    Return result
                End If

                ' 上限がないもの・下限より低いものは下限と同じ（幅なし）にする。
                Dim odds As New Dictionary(Of String, OddsValue)
                ' Output order follows BetTypeInfo.CombinationOrder, so the resulting dictionary
                ' is filled in display order rather than JSON order.
                For Each kv In minDict.OrderBy(Function(x) BetTypeInfo.CombinationOrder(x.Key))
                    Dim lo = kv.Value
                    Dim hi = lo
                    ' TryGetValue writes the default 0 into hi when the key is missing. The Else
                    ' branch therefore resets hi to lo.
                    If maxDict.TryGetValue(kv.Key, hi) Then
                        ' An unreadable upper bound, or one below the lower bound, collapses the
                        ' range to a single value. For example, lo 5.2 with hi 4.8 becomes
                        ' 5.2–5.2.
                        If Double.IsNaN(hi) OrElse hi < lo Then hi = lo
                    Else
                        hi = lo
                    End If
                    ' A lower bound that is NaN, zero or negative marks the combination as
                    ' Unavailable, but the combination stays in the dictionary so it can still be
                    ' displayed.
                    odds(kv.Key) = If(Double.IsNaN(lo) OrElse lo <= 0, OddsValue.Unavailable, New OddsValue(lo, hi))
                Next

                result.State = If(ended, OddsPageState.Final, OddsPageState.Live)
                ' Each successful parse yields exactly one snapshot, stamped with the caller's
                ' fetchedAt and the update time read from UP_DATE.
                result.Snapshots = {New OddsSnapshot(race, bt, fetchedAt, result.State, updated, odds)}
                Return result
            End Using
        End Function

        ''' <summary>車番の数字列を組番に直す。桁数が合わないもの・範囲外の番号を含むものは Nothing。</summary>
        Public Function CombinationFromDigits(bt As BetType, digits As String) As String
            ' The length must match the number of cars this bet type combines. Each character is
            ' converted by subtracting the code of "0", so non-digit characters and 0 fall outside
            ' 1..maxCar and reject the whole string.
            If digits.Length <> BetTypeInfo.CarCount(bt) Then Return Nothing
            ' Bracket bet types accept numbers up to 6, which matches the highest value BracketOf
            ' produces; car bet types accept up to 9.
            Dim maxCar = If(BetTypeInfo.IsBracket(bt), 6, 9)
            Dim cars(digits.Length - 1) As Integer
            For i = 0 To digits.Length - 1
                Dim c = AscW(digits.Chars(i)) - AscW("0"c)
                If c < 1 OrElse c > maxCar Then Return Nothing
                cars(i) = c
            Next
            Return BetTypeInfo.FormatCombination(bt, cars)
        End Function

        Private Function UpdateTime(text As String) As TimeSpan?
            ' Only characters 8–9 (hour) and 10–11 (minute) of the text are used, so anything
            ' shorter than 12 characters gives Nothing. NumberStyles.None rejects signs and
            ' spaces, and an hour of 24 or more is refused.
            If text Is Nothing OrElse text.Length < 12 Then Return Nothing
            Dim h As Integer, m As Integer
            If Integer.TryParse(text.Substring(8, 2), NumberStyles.None, CultureInfo.InvariantCulture, h) AndAlso
                    Integer.TryParse(text.Substring(10, 2), NumberStyles.None, CultureInfo.InvariantCulture, m) AndAlso
                    h < 24 AndAlso m < 60 Then
                Return New TimeSpan(h, m, 0)
            End If
            Return Nothing
        End Function

#End Region

#Region "レース結果"

        ''' <summary>レース結果（払戻金・着順）の応答を変換する。どちらも無ければ Nothing。</summary>
        Public Function ParseRaceResult(json As String, race As RaceKey) As RaceResult
            Using doc = Open(json)
                Dim root = doc.RootElement
                CheckResult(root, "レース結果")

                Dim result As New RaceResult() With {
                    .RaceDate = race.RaceDate,
                    .PlaceCode = race.PlaceCode,
                    .RaceNo = race.RaceNo
                }

                ' 払戻金（払戻金表示項目があるレースだけ）
                Dim payouts As JsonElement
                ' Payouts are read only when haraiGakuDispFlg is truthy and the sub-object exists.
                ' Otherwise the payout list stays empty and the result can still come from finish
                ' order alone.
                If Bool(root, "haraiGakuDispFlg") AndAlso
                        root.TryGetProperty("haraiGakuSubData", payouts) AndAlso
                        payouts.ValueKind = JsonValueKind.Object Then
                    For Each bt In BetTypeInfo.AllBetTypes
                        Dim row As JsonElement
                        If Not payouts.TryGetProperty(PayoutName(bt), row) OrElse
                                row.ValueKind <> JsonValueKind.Array Then Continue For
                        For Each c In row.EnumerateArray()
                            ' 組番は 1～9 の数字だけを拾い、払戻金額が 0 のもの（返還など）は除く。
                            Dim combination = CombinationFromDigits(bt,
                                New String(Str(c, "kumiBan").Where(Function(ch) ch >= "1"c AndAlso ch <= "9"c).ToArray()))
                            ' A payout that is zero or unreadable is skipped, because DigitsToInt
                            ' returns 0 for both. This drops rows like refunds that show no
                            ' amount.
                            Dim yen = DigitsToInt(Str(c, "haraiGaku"))
                            If combination Is Nothing OrElse yen <= 0 Then Continue For
                            result.Payouts.Add(New PayoutEntry() With {
                                .BetType = bt,
                                .Combination = combination,
                                .PayoutYen = yen,
                                .Popularity = DigitsToInt(Str(c, "ninki"))
                            })
                        Next
                    Next
                End If

                ' 着順（着順データがあるレースだけ）
                Dim finish As JsonElement
                If root.TryGetProperty("tyakujyunItemSubData", finish) AndAlso
                        finish.ValueKind = JsonValueKind.Array Then
                    For Each st In finish.EnumerateArray()
                        Dim car = Int(st, "syaban")
                        ' As in the race card, finish rows need a car number from 1 to 9. The
                        ' position is kept as text, since tyaku is not required to be numeric.
                        If car < 1 OrElse car > 9 Then Continue For
                        result.Finishers.Add(New FinisherEntry() With {
                            .Position = Str(st, "tyaku"),
                            .Car = car,
                            .PlayerCode = Str(st, "sensyuRegistNo"),
                            .Name = CleanName(Str(st, "sensyuName")),
                            .Margin = Str(st, "tyakusa"),
                            .Agari = Str(st, "agari"),
                            .Technique = Str(st, "kimarite")
                        })
                    Next
                End If

                ' A response with neither payouts nor finishers gives Nothing rather than an empty
                ' result, so callers can tell "no result yet" apart from a partial one.
                If result.Payouts.Count = 0 AndAlso result.Finishers.Count = 0 Then Return Nothing
                ' IsDetailed requires both lists to be non-empty. A result with only payouts or
                ' only finish order is returned but not marked detailed.
                result.IsDetailed = (result.Payouts.Count > 0 AndAlso result.Finishers.Count > 0)

                Dim weather = Str(root, "tenki")
                If weather.Length > 0 Then
                    Dim wind = Str(root, "husoku")
                    ' Wind speed is appended only when the weather is present. A lone wind value
                    ' without weather is dropped.
                    result.Note = If(wind.Length > 0, $"{weather} 風速{wind}m", weather)
                End If
                Return result
            End Using
        End Function

        ''' <summary>
        ''' Names the payout array for each bet type. The Else branch covers BracketQuinella and any
        ''' type not listed.
        ''' </summary>
        Private Function PayoutName(bt As BetType) As String
            Select Case bt
                Case BetType.Trifecta : Return "RT3HaraiGakuDispItemSubData"
                Case BetType.Trio : Return "RH3HaraiGakuDispItemSubData"
                Case BetType.Exacta : Return "ST2HaraiGakuDispItemSubData"
                Case BetType.Quinella : Return "SH2HaraiGakuDispItemSubData"
                Case BetType.Wide : Return "WHaraiGakuDispItemSubData"
                Case BetType.BracketExacta : Return "WT2HaraiGakuDispItemSubData"
                Case Else : Return "WH2HaraiGakuDispItemSubData"
            End Select
        End Function

        ''' <summary>
        ''' Builds an integer from the digit characters only, ignoring everything else. For example,
        ''' "1,230円" gives 1230, and text with no digits gives 0.
        ''' </summary>
        Private Function DigitsToInt(text As String) As Integer
            Dim value As Long = 0
            Dim found = False
            For Each ch As Char In text
                If ch >= "0"c AndAlso ch <= "9"c Then
                    value = value * 10 + (AscW(ch) - AscW("0"c))
                    found = True
                    ' value is a Long so the Integer limit can be checked before CInt. A value
                    ' beyond Integer.MaxValue returns 0, which callers treat like a missing
                    ' amount.
                    If value > Integer.MaxValue Then Return 0
                End If
            Next
            Return If(found, CInt(value), 0)
        End Function

#End Region

#Region "応答 JSON の取り扱い"

        ''' <summary>応答 JSON を開く。壊れていれば利用できない結果（異常）にする。</summary>
        Private Function Open(json As String) As JsonDocument
            ' Blank or whitespace-only text is rejected before parsing, with its own message. A
            ' parse failure from JsonDocument is wrapped so every caller sees only
            ' KeirinParseException.
            If String.IsNullOrWhiteSpace(json) Then
                Throw New KeirinParseException("公式サイトの応答が空でした。")
            End If
            Try
                Return JsonDocument.Parse(json)
            Catch ex As JsonException
                Throw New KeirinParseException("公式サイトの応答を読み取れませんでした（JSON ではありません）。", ex)
            End Try
        End Function

        ''' <summary>resultCd が 0 以外（エラー）ならメッセージで異常にする。</summary>
        Private Sub CheckResult(root As JsonElement, what As String)
            ' The root must be a JSON object, since every parser looks up named properties on it.
            ' An array or scalar root is reported with the caller's label.
            If root.ValueKind <> JsonValueKind.Object Then
                Throw New KeirinParseException($"{what}を読み取れませんでした（応答の形が違います）。")
            End If
            Dim code As JsonElement
            ' A missing resultCd is accepted. A present one that is not numeric reads as NaN, and
            ' NaN <> 0 is True, so such a code also counts as an error.
            If root.TryGetProperty("resultCd", code) AndAlso ElementNumber(code) <> 0 Then
                Throw New KeirinParseException($"{what}を取得できませんでした（resultCd={ElementText(code)}）。")
            End If
        End Sub

        ''' <summary>値を文字列としてそのまま取り出す（先頭ゼロを落とさない）。</summary>
        Private Function ElementText(el As JsonElement) As String
            ' Numbers are returned as their raw JSON text, so a value like 05 keeps its leading
            ' zero. Booleans become "1" and "0", matching how the flag checks compare strings.
            Select Case el.ValueKind
                Case JsonValueKind.String
                    Return el.GetString()
                Case JsonValueKind.Number
                    Return el.GetRawText()
                Case JsonValueKind.True
                    Return "1"
                Case JsonValueKind.False
                    Return "0"
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>値を小数として取り出す。数に直せなければ NaN。</summary>
        Private Function ElementNumber(el As JsonElement) As Double
            If el.ValueKind = JsonValueKind.String Then
                Dim v As Double
                ' Commas are removed before parsing because NumberStyles.Float does not allow
                ' thousands separators. For example, "1,234.5" reads as 1234.5. Text that still
                ' fails to parse gives NaN.
                If Double.TryParse(el.GetString().Replace(",", "").Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return v
                Return Double.NaN
            ElseIf el.ValueKind = JsonValueKind.Number Then
                Return el.GetDouble()
            Else
                Return Double.NaN
            End If
        End Function

        Private Function Str(el As JsonElement, name As String) As String
            Dim v As JsonElement
            ' A missing property, or an element that is not an object, gives "". Every value is
            ' trimmed, so callers can test Length = 0 for "absent".
            If el.ValueKind <> JsonValueKind.Object OrElse Not el.TryGetProperty(name, v) Then Return ""
            Return If(ElementText(v), "").Trim()
        End Function

        Private Function Int(el As JsonElement, name As String) As Integer
            Dim v = Num(el, name)
            ' NaN from a missing or unreadable value, and anything outside the Integer range,
            ' become 0. Fractions are truncated toward zero, so 3.9 gives 3 and −3.9 gives −3.
            If Double.IsNaN(v) OrElse v < Integer.MinValue OrElse v > Integer.MaxValue Then Return 0
            Return CInt(Math.Truncate(v))
        End Function

        Private Function Num(el As JsonElement, name As String) As Double
            Dim v As JsonElement
            If el.ValueKind <> JsonValueKind.Object OrElse Not el.TryGetProperty(name, v) Then Return Double.NaN
            Return ElementNumber(v)
        End Function

        Private Function Bool(el As JsonElement, name As String) As Boolean
            Dim v As JsonElement
            ' Accepts JSON true, any nonzero number, and the strings "1" or "true" in any case.
            ' Everything else, including false, null and a missing property, is False.
            If el.ValueKind <> JsonValueKind.Object OrElse Not el.TryGetProperty(name, v) Then Return False
            Select Case v.ValueKind
                Case JsonValueKind.True
                    Return True
                Case JsonValueKind.Number
                    Return v.GetDouble() <> 0
                Case JsonValueKind.String
                    Return v.GetString() = "1" OrElse String.Equals(v.GetString(), "true", StringComparison.OrdinalIgnoreCase)
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>時刻（"H:mm"）を日付と組み合わせた日時にする。日付の切り替え時刻より前は翌日扱い。</summary>
        Public Function ToTime(raceDate As Date, hhmm As String) As Date?
            ' Accepts "H:mm" or "HH:mm" with hours up to 29, so late-night times can be written
            ' past midnight. Either form lands on the same moment.
            If String.IsNullOrEmpty(hhmm) Then Return Nothing
            Dim parts = hhmm.Split(":"c)
            Dim h As Integer, m As Integer
            If parts.Length <> 2 OrElse
                    Not Integer.TryParse(parts(0), NumberStyles.None, CultureInfo.InvariantCulture, h) OrElse
                    Not Integer.TryParse(parts(1), NumberStyles.None, CultureInfo.InvariantCulture, m) OrElse
                    h > 29 OrElse m > 59 Then Return Nothing
            Dim result = raceDate.Date.AddHours(h).AddMinutes(m)
            ' Hours below DayChangeHour are moved to the next day, while hours of 24 or more
            ' already pass midnight through AddHours. For race date D, "01:10" gives D + 1 day at
            ' 01:10, and "25:10" gives the same moment.
            If h < DayChangeHour Then result = result.AddDays(1)
            Return result
        End Function

        ''' <summary>選手名の空白を詰めて間隔を1つにする。</summary>
        Public Function CleanName(name As String) As String
            Return String.Join(" ", name.Split({"　"c, " "c}, StringSplitOptions.RemoveEmptyEntries))
        End Function

        ''' <summary>
        ''' Unlike CleanName, this removes every full-width and half-width space rather than
        ''' collapsing them, so prefecture text has no spaces at all.
        ''' </summary>
        Private Function Squeeze(text As String) As String
            Return text.Replace("　", "").Replace(" ", "")
        End Function

#End Region

    End Module
End Namespace
