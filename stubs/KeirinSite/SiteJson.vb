' Stand-in for the official keirin site (keirin.jp): the answers of its JSON API (/pc/json?type=...), computed from the race day.
Imports System.Collections.Concurrent
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Text

''' <summary>/pc/json の各問い合わせへの応答（キー名は公式サイトの JSON のもの）。</summary>
Public Module SiteJson

    ''' <summary>券種番号 kake 1～7 の、オッズ・発売フラグ・払戻金の各データ名。</summary>
    Private ReadOnly OddsNames As String() = {"", "ozz2WakuhukuData", "ozz2SyatanData", "ozz2WakutanData", "ozz2SyahukuData", "ozzWideData", "ozz3RentanData", "ozz3RenhukuData"}
    Private ReadOnly SoldNames As String() = {"", "hatubai2Wakuhuku", "hatubai2Syatan", "hatubai2Wakutan", "hatubai2Syahuku", "hatubaiWide", "hatubai3Rentan", "hatubai3Renhuku"}
    Private ReadOnly PayoutNames As String() = {"", "WH2HaraiGakuDispItemSubData", "ST2HaraiGakuDispItemSubData", "WT2HaraiGakuDispItemSubData", "SH2HaraiGakuDispItemSubData", "WHaraiGakuDispItemSubData", "RT3HaraiGakuDispItemSubData", "RH3HaraiGakuDispItemSubData"}
    Private ReadOnly Marks As String() = {"◎", "○", "▲", "△", "×"}
    Private ReadOnly Margins As String() = {"1/2車輪", "3/4車輪", "1/4車身", "1/2車身", "3/4車身", "1車身", "2車身", "微差", "タイヤ差"}
    Private ReadOnly DayTexts As String() = {"初日", "2日目", "最終日"}
    Private ReadOnly Weathers As String() = {"晴", "曇", "雨"}
    Private ReadOnly Steps As New ConcurrentDictionary(Of String, Integer)

    Public Function Answer(query As NameValueCollection) As Dictionary(Of String, Object)
        Dim type = query("type")
        If type = "JSJ057" Then
            Dim day As Date
            If Date.TryParseExact(query("kday"), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, day) Then Return VenueList(day)
            Return Failure("kday が正しくありません。")
        End If
        Dim parts = DecodeKey(query("encp"))
        Dim race As Race = Nothing
        If parts IsNot Nothing AndAlso parts.Length = 4 AndAlso parts(0) = "r" Then
            race = RaceDay.FindRace(Date.ParseExact(parts(1), "yyyyMMdd", CultureInfo.InvariantCulture), CInt(parts(2)), CInt(parts(3)))
        End If
        Dim venue As Venue = Nothing
        If parts IsNot Nothing AndAlso parts.Length = 3 AndAlso parts(0) = "v" Then
            venue = RaceDay.Venues.FirstOrDefault(Function(v) v.Code = CInt(parts(2)))
        End If
        Select Case type
            Case "JSJ001" : If venue IsNot Nothing Then Return Header(Date.ParseExact(parts(1), "yyyyMMdd", CultureInfo.InvariantCulture), venue)
            Case "JSJ017" : If venue IsNot Nothing Then Return VenueRaces(Date.ParseExact(parts(1), "yyyyMMdd", CultureInfo.InvariantCulture), venue)
            Case "JSJ006" : If race IsNot Nothing Then Return Card(race)
            Case "JST015" : If race IsNot Nothing Then Return Sold(race)
            Case "JST011"
                Dim kake As Integer
                If race IsNot Nothing AndAlso Integer.TryParse(query("kake"), kake) AndAlso kake >= 1 AndAlso kake <= 7 Then Return Odds(race, kake)
            Case "JSJ012" : If race IsNot Nothing Then Return Result(race)
        End Select
        Return Failure("パラメータが正しくありません。")
    End Function

    Private Function Failure(message As String) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"resultCd", 9}, {"resultMsg", message}}
    End Function

    Private Function Ok() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"resultCd", 0}}
    End Function

#Region "キー"

    Private Function EncodeKey(ParamArray parts As String()) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes("brisa:" & String.Join(":", parts)))
    End Function

    Private Function DecodeKey(key As String) As String()
        Try
            Dim text = Encoding.UTF8.GetString(Convert.FromBase64String(If(key, "")))
            If Not text.StartsWith("brisa:") Then Return Nothing
            Return text.Substring(6).Split(":"c)
        Catch ex As FormatException
            Return Nothing
        End Try
    End Function

    Private Function VenueKey(day As Date, venue As Venue) As String
        Return EncodeKey("v", day.ToString("yyyyMMdd", CultureInfo.InvariantCulture), venue.Code.ToString())
    End Function

    Private Function RaceKey(race As Race) As String
        Return EncodeKey("r", race.Day.ToString("yyyyMMdd", CultureInfo.InvariantCulture), race.Venue.Code.ToString(), race.No.ToString())
    End Function

#End Region

#Region "開催・場・出走表"

    ''' <summary>開催日の時刻を "H:mm"（5 時より前は 24 時以降）で書く。</summary>
    Private Function Hm(day As Date, t As Date) As String
        Return $"{CInt(Math.Floor((t - day).TotalHours))}:{t.Minute:00}"
    End Function

    Private Function VenueList(day As Date) As Dictionary(Of String, Object)
        Dim now = RaceDay.NowJst()
        Dim answer = Ok()
        answer("kInfo") = RaceDay.Venues.Select(Function(v) New Dictionary(Of String, Object) From {
            {"KeirinCd", v.Code.ToString("00")}, {"encPrm", VenueKey(day, v)}, {"jyoName", v.Name}, {"bKeirinCd", v.Code.ToString("00")},
            {"gradeIconChar", v.Grade}, {"nitijiIconChar", DayTexts(((day - New Date(2000, 1, 1)).Days + v.Index) Mod 3)},
            {"kaisaiIconChar", v.TimeIcon}, {"zenjituFlg", "0"},
            {"btnFlgResult", If(RaceDay.Races(day, v).Any(Function(r) r.ResultAt <= now), "1", "0")}}).ToList()
        Return answer
    End Function

    Private Function Header(day As Date, venue As Venue) As Dictionary(Of String, Object)
        Dim now = RaceDay.NowJst()
        Dim races = RaceDay.Races(day, venue)
        Dim current = If(races.FirstOrDefault(Function(r) r.Deadline > now), races.Last())
        Dim answer = Ok()
        answer("C0201data") = New Dictionary(Of String, Object) From {
            {"selKjyoCd", venue.Code.ToString("00")}, {"selKaisai", day.ToString("yyyyMMdd", CultureInfo.InvariantCulture)},
            {"selRaceNo", current.No}, {"raceName", venue.Title}, {"flgSectionCancel", "0"},
            {"C0201race", races.Select(Function(r) New Dictionary(Of String, Object) From {
                {"encParaR", RaceKey(r)}, {"flgRaceEnd", If(r.ResultAt <= now, "1", "0")}, {"rcvRefund", If(r.ResultAt <= now, "1", "0")}}).ToList()},
            {"C0201racedtl", New Dictionary(Of String, Object) From {{"aftBetTime", Hm(day, current.Deadline)}}}}
        Return answer
    End Function

    ''' <summary>得点の上位 5 人に付ける予想印。</summary>
    Private Function MarkOf(race As Race, car As Integer) As String
        Dim place = race.Cars.Where(Function(r) r.Score > race.Cars(car - 1).Score).Count()
        Return If(place < Marks.Length, Marks(place), "")
    End Function

    Private Function VenueRaces(day As Date, venue As Venue) As Dictionary(Of String, Object)
        Dim now = RaceDay.NowJst()
        Dim answer = Ok()
        answer("keirinCd") = venue.Code.ToString("00")
        answer("rInfo") = RaceDay.Races(day, venue).Select(Function(r) New Dictionary(Of String, Object) From {
            {"raceNo", r.No.ToString()}, {"denTime", Hm(day, r.Deadline)}, {"stTime", Hm(day, r.Start)},
            {"syumoku", r.ClassName}, {"line", $"{r.Lines.Count}分戦"}, {"seri", If(r.No Mod 5 = 0, "1", "0")},
            {"ozzFlg", If(now >= r.SaleOpen, "1", "0")}, {"narabiFlg", "1"},
            {"sInfo", Enumerable.Range(1, r.Cars.Count).Select(Function(c) New Dictionary(Of String, Object) From {
                {"syaban", c.ToString()}, {"senName", r.Cars(c - 1).Name}, {"senNo", r.Cars(c - 1).Code},
                {"huken", r.Cars(c - 1).Prefecture}, {"kyaku", r.Cars(c - 1).Leg}, {"Yosoin", MarkOf(r, c)}, {"assen", ""}}).ToList()},
            {"nInfo", Narabi(r)}}).ToList()
        Return answer
    End Function

    ''' <summary>並びの座標。ラインの間は横に 2 空ける。</summary>
    Private Function Narabi(race As Race) As List(Of Dictionary(Of String, Object))
        Dim list As New List(Of Dictionary(Of String, Object))
        Dim x = 0
        For Each line In race.Lines
            For Each car In line
                x += 1
                list.Add(New Dictionary(Of String, Object) From {{"syaban", car.ToString()}, {"narabiX", x.ToString()}, {"narabiY", "1"}})
            Next
            x += 1
        Next
        Return list
    End Function

    ''' <summary>枠番（9車立ては 4 番以降を 2 車ずつ同じ枠にする。7車立ては車番のまま）。</summary>
    Private Function BracketOf(car As Integer, cars As Integer) As Integer
        Return If(cars = 9 AndAlso car > 3, 4 + (car - 4) \ 2, car)
    End Function

    Private Function Card(race As Race) As Dictionary(Of String, Object)
        Dim answer = Ok()
        answer("sensyuTypeInfo") = Enumerable.Range(1, race.Cars.Count).Select(
            Function(c)
                Dim r = race.Cars(c - 1)
                Dim u = Function(what As String, span As Integer) CInt(Math.Floor(RaceDay.Unit(r.Code & what) * span))
                Dim lead = If(r.Leg = "逃", 2, If(r.Leg = "両", 1, 0))
                Dim win = Math.Max(0, Math.Min(60, Math.Round((r.Score - 75) * 1.1 + u("win", 8), 1)))
                Return New Dictionary(Of String, Object) From {
                    {"syaban", c.ToString()}, {"wakuban", BracketOf(c, race.Cars.Count).ToString()},
                    {"sensyuName", r.Name}, {"sensyuRegistNo", r.Code}, {"huKen", r.Prefecture}, {"kyakusitu", r.Leg},
                    {"yosoin", MarkOf(race, c)}, {"ketujyouTuikaHojyu", ""}, {"kyuhan", r.Rank}, {"sotugyouki", r.Ki.ToString()},
                    {"age", r.Age.ToString()}, {"heikinTokuten", r.Score.ToString("0.00", CultureInfo.InvariantCulture)},
                    {"syouritu", win.ToString("0.0", CultureInfo.InvariantCulture)},
                    {"rentairitu2", Math.Min(100, win * 1.4 + 6).ToString("0.0", CultureInfo.InvariantCulture)},
                    {"rentairitu3", Math.Min(100, win * 1.7 + 10).ToString("0.0", CultureInfo.InvariantCulture)},
                    {"nigeCnt", (lead * 3 + u("nige", 3)).ToString()}, {"makuriCnt", (If(lead = 1, 4, lead) + u("makuri", 3)).ToString()},
                    {"sasiCnt", ((2 - lead) * 3 + u("sasi", 3)).ToString()}, {"markCnt", (If(lead = 0, 3, 0) + u("mark", 2)).ToString()},
                    {"backCnt", r.BackCount.ToString()}, {"homeTori", (lead * 4 + u("home", 4)).ToString()},
                    {"stTori", u("st", 6).ToString()}, {"prevKyuhan", r.Rank}}
            End Function).ToList()
        Return answer
    End Function

    Private Function Sold(race As Race) As Dictionary(Of String, Object)
        Dim data As New Dictionary(Of String, Object)
        For kake = 1 To 7
            data(SoldNames(kake)) = If(IsSold(race, kake), "1", "0")
        Next
        Dim answer = Ok()
        answer("data") = data
        Return answer
    End Function

    ''' <summary>枠番の券種（1・3）は 8 車立て以上だけ発売する。</summary>
    Private Function IsSold(race As Race, kake As Integer) As Boolean
        Return race.Cars.Count >= 8 OrElse (kake <> 1 AndAlso kake <> 3)
    End Function

#End Region

#Region "オッズ"

    ''' <summary>得点から求めた各車の 1 着の確率。</summary>
    Private Function WinChances(race As Race) As Double()
        Dim mean = race.Cars.Average(Function(r) r.Score)
        Dim strength = race.Cars.Select(Function(r) Math.Exp((r.Score - mean) / 5)).ToArray()
        Dim total = strength.Sum()
        Return strength.Select(Function(s) s / total).ToArray()
    End Function

    ''' <summary>車番の順に着く確率（前の着の車を除いた中での 1 着の確率の積）。</summary>
    Private Function Chance(p As Double(), ParamArray cars As Integer()) As Double
        Dim result = 1.0, used = 0.0
        For Each c In cars
            result *= p(c - 1) / (1 - used)
            used += p(c - 1)
        Next
        Return result
    End Function

    ''' <summary>券種の全組番（数字列）とその的中確率。</summary>
    Private Function Combinations(race As Race, kake As Integer) As List(Of (Digits As String, P As Double))
        Dim p = WinChances(race)
        Dim n = race.Cars.Count
        Dim list As New List(Of (Digits As String, P As Double))
        Dim trio = Function(a As Integer, b As Integer, c As Integer) Chance(p, a, b, c) + Chance(p, a, c, b) + Chance(p, b, a, c) +
                                                                       Chance(p, b, c, a) + Chance(p, c, a, b) + Chance(p, c, b, a)
        Dim bracketExacta = Function(i As Integer, j As Integer) As Double?
                                Dim pairs = From a In Enumerable.Range(1, n) From b In Enumerable.Range(1, n)
                                            Where a <> b AndAlso BracketOf(a, n) = i AndAlso BracketOf(b, n) = j Select Chance(p, a, b)
                                Return If(pairs.Any(), pairs.Sum(), CType(Nothing, Double?))
                            End Function
        For i = 1 To n
            For j = 1 To n
                Dim a = i, b = j
                Select Case kake
                    Case 2 : If a <> b Then list.Add(($"{a}{b}", Chance(p, a, b)))
                    Case 4 : If a < b Then list.Add(($"{a}{b}", Chance(p, a, b) + Chance(p, b, a)))
                    Case 5 : If a < b Then list.Add(($"{a}{b}", Enumerable.Range(1, n).Where(Function(c) c <> a AndAlso c <> b).Sum(Function(c) trio(a, b, c))))
                    Case 3, 1
                        Dim x = bracketExacta(a, b)
                        If kake = 1 AndAlso a < b Then x = x + bracketExacta(b, a)
                        If x.HasValue AndAlso (kake = 3 OrElse a <= b) Then list.Add(($"{a}{b}", x.Value))
                    Case Else
                        For c = 1 To n
                            If kake = 6 AndAlso a <> b AndAlso b <> c AndAlso a <> c Then list.Add(($"{a}{b}{c}", Chance(p, a, b, c)))
                            If kake = 7 AndAlso a < b AndAlso b < c Then list.Add(($"{a}{b}{c}", trio(a, b, c)))
                        Next
                End Select
            Next
        Next
        Return list
    End Function

    ''' <summary>
    ''' 組番ごとのオッズ（下限・上限。上限はワイドだけ）。step ごとに ±6% 動き、"final" が確定オッズ。
    ''' </summary>
    Private Function OddsTable(race As Race, kake As Integer, stepText As String) As List(Of (Digits As String, Low As Double, High As Double))
        Dim round = Function(v As Double) Math.Max(1.0, Math.Min(9999.9, Math.Floor(v * 10) / 10))
        Return Combinations(race, kake).Select(
            Function(c)
                Dim v = 0.75 / c.P * (1 + 0.06 * (2 * RaceDay.Unit($"{race.Id}/{kake}/{c.Digits}/{stepText}") - 1))
                If kake = 5 Then Return (c.Digits, round(v * 0.8), round(v * 1.5))
                Return (c.Digits, round(v), round(v))
            End Function).ToList()
    End Function

    Private Function Odds(race As Race, kake As Integer) As Dictionary(Of String, Object)
        Dim now = RaceDay.NowJst()
        Dim final = now >= race.Deadline
        Dim data As New Dictionary(Of String, Object) From {{"karaGamenFlg", "0"}, {"karaGamenMsg", ""}, {"endFlg", If(final, "1", "0")}}
        If Not IsSold(race, kake) Then
            data("karaGamenFlg") = "1"
            data("karaGamenMsg") = "この券種は発売していません。"
        ElseIf now < race.SaleOpen Then
            data("karaGamenFlg") = "1"
            data("karaGamenMsg") = "発売開始前のため、オッズはありません。"
        Else
            Dim stepText = If(final, "final", Steps.AddOrUpdate($"{race.Id}/{kake}", 0, Function(k, v) v + 1).ToString())
            Dim table As New Dictionary(Of String, Object) From {{"UP_DATE", If(final, race.Deadline, now).ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture)}}
            For Each row In OddsTable(race, kake, stepText)
                If kake = 5 Then
                    table("DN_OZZ" & row.Digits) = row.Low.ToString("0.0", CultureInfo.InvariantCulture)
                    table("TP_OZZ" & row.Digits) = row.High.ToString("0.0", CultureInfo.InvariantCulture)
                Else
                    table("OZZ" & row.Digits) = row.Low.ToString("0.0", CultureInfo.InvariantCulture)
                End If
            Next
            data(OddsNames(kake)) = table
        End If
        Dim answer = Ok()
        answer("data") = data
        Return answer
    End Function

#End Region

#Region "結果"

    ''' <summary>着順（得点から求めた確率で、レースごとに決まった乱数の種から引く）。</summary>
    Private Function FinishOrder(race As Race) As List(Of Integer)
        Dim p = WinChances(race)
        Dim random As New Random(CInt(RaceDay.Hash(race.Id) And &H7FFFFFFFUI))
        Dim left = Enumerable.Range(1, race.Cars.Count).ToList()
        Dim order As New List(Of Integer)
        While left.Count > 0
            Dim pick = random.NextDouble() * left.Sum(Function(c) p(c - 1))
            Dim chosen = left.Last()
            For Each c In left
                pick -= p(c - 1)
                If pick < 0 Then chosen = c : Exit For
            Next
            order.Add(chosen)
            left.Remove(chosen)
        End While
        Return order
    End Function

    Private Function Kimarite(race As Race, order As List(Of Integer), place As Integer) As String
        Dim car = order(place - 1)
        If place = 2 AndAlso race.Cars(car - 1).Leg = "追" AndAlso race.Lines.Any(Function(l) l.Contains(car) AndAlso l.Contains(order(0))) Then Return "マーク"
        If place > 2 Then Return ""
        Select Case race.Cars(car - 1).Leg
            Case "逃" : Return "逃げ"
            Case "両" : Return "捲り"
            Case Else : Return "差し"
        End Select
    End Function

    Private Function Result(race As Race) As Dictionary(Of String, Object)
        Dim answer = Ok()
        If RaceDay.NowJst() < race.ResultAt Then
            answer("haraiGakuDispFlg") = "0"
            Return answer
        End If
        Dim order = FinishOrder(race)
        Dim n = race.Cars.Count
        Dim top = order.Take(3).ToArray()
        Dim payouts As New Dictionary(Of String, Object)
        For kake = 1 To 7
            If Not IsSold(race, kake) Then Continue For
            Dim winners As New List(Of String)
            Select Case kake
                Case 1 : winners.Add(String.Concat(top.Take(2).Select(Function(c) BracketOf(c, n)).OrderBy(Function(b) b)))
                Case 2 : winners.Add($"{top(0)}{top(1)}")
                Case 3 : winners.Add($"{BracketOf(top(0), n)}{BracketOf(top(1), n)}")
                Case 4 : winners.Add(String.Concat(top.Take(2).OrderBy(Function(c) c)))
                Case 5
                    For Each pair In {New Integer() {top(0), top(1)}, New Integer() {top(0), top(2)}, New Integer() {top(1), top(2)}}
                        winners.Add(String.Concat(pair.OrderBy(Function(c) c)))
                    Next
                Case 6 : winners.Add(String.Concat(top))
                Case 7 : winners.Add(String.Concat(top.OrderBy(Function(c) c)))
            End Select
            Dim table = OddsTable(race, kake, "final")
            Dim joint = If(kake = 2 OrElse kake = 3 OrElse kake = 6, "-", "=")
            payouts(PayoutNames(kake)) = winners.Select(
                Function(w)
                    Dim odds = table.First(Function(t) t.Digits = w).Low
                    Return New Dictionary(Of String, Object) From {
                        {"kumiBan", String.Join(joint, w.ToCharArray())},
                        {"haraiGaku", (Math.Round(odds * 10) * 10).ToString("#,0", CultureInfo.InvariantCulture)},
                        {"ninki", (1 + table.Where(Function(t) t.Low < odds).Count()).ToString()}}
                End Function).ToList()
        Next
        answer("haraiGakuDispFlg") = "1"
        answer("haraiGakuSubData") = payouts
        answer("tyakujyunItemSubData") = Enumerable.Range(1, n).Select(Function(place) New Dictionary(Of String, Object) From {
            {"tyaku", place.ToString()}, {"syaban", order(place - 1).ToString()},
            {"sensyuRegistNo", race.Cars(order(place - 1) - 1).Code}, {"sensyuName", race.Cars(order(place - 1) - 1).Name},
            {"tyakusa", If(place = 1, "", Margins(CInt(Math.Floor(RaceDay.Unit(race.Id & "margin" & place) * Margins.Length))))},
            {"agari", (11 + Math.Floor(RaceDay.Unit(race.Id & "agari" & place) * 15) / 10).ToString("0.0", CultureInfo.InvariantCulture)},
            {"kimarite", Kimarite(race, order, place)}}).ToList()
        answer("tenki") = Weathers(CInt(RaceDay.Hash(race.Id & "tenki") Mod 3UI))
        answer("husoku") = (Math.Floor(RaceDay.Unit(race.Id & "wind") * 40) / 10).ToString("0.0", CultureInfo.InvariantCulture)
        Return answer
    End Function

#End Region

End Module
