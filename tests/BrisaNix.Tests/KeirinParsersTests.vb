Imports BrisaNix.Core.Keirin
Imports BrisaNix.Core.Models

''' <summary>
''' Tests of reading the official site's JSON replies: venue list, venue header, race lists with
''' lines, race card, sold bet types, odds and results, plus error messages and time reading.
''' </summary>
Public Class KeirinParsersTests
    ''' <summary>
    ''' Race day the parsers compare replies against.
    ''' </summary>
    Private Shared ReadOnly Day As Date = #2026-12-15#

    ''' <summary>一重引用符で書いた JSON を本物の JSON にする。</summary>
    Private Shared Function J(text As String) As String
        Return text.Replace("'", """")
    End Function

    <Fact>
    Public Sub ParsesVenueList()
        ' KeirinCd is read from a string or a number; the entries with an empty encPrm or a
        ' KeirinCd of 0 are dropped, leaving two.
        Dim list = KeirinParsers.ParseVenues(J("{'resultCd':0,'kInfo':[" &
            "{'KeirinCd':'22','encPrm':'p22','jyoName':'前橋','bKeirinCd':0,'gradeIconChar':'G3','nitijiIconChar':'初日','kaisaiIconChar':'3','zenjituFlg':1,'btnFlgResult':'1'}," &
            "{'KeirinCd':31,'encPrm':'','jyoName':'松戸'},{'KeirinCd':0,'encPrm':'x'}," &
            "{'KeirinCd':83,'encPrm':'p83','bKeirinCd':88,'kaisaiIconChar':'9'}]}"), #2026-12-15 13:00#)
        Assert.Equal(2, list.Count)
        Dim v = list(0).Venue
        ' encPrm becomes the key, btnFlgResult '1' sets HasResults, and RaceDate is the date part
        ' of the time passed in.
        Assert.Equal("p22", list(0).Key)
        Assert.True(list(0).HasResults)
        ' With bKeirinCd 0 the broadcast code is KeirinCd itself; the second entry's 88 wins over
        ' its 83.
        Assert.Equal(22, v.BroadcastCode)
        Assert.Equal(Day, v.RaceDate)
        ' The grade icon gives "G3" and kaisaiIconChar '3' gives "ナイター"; the second entry's '9'
        ' adds no tag.
        Assert.Equal({"G3", "ナイター"}, v.Tags)
        Assert.Equal(88, list(1).Venue.BroadcastCode)
        Assert.Empty(list(1).Venue.Tags)
        ' A reply without kInfo gives an empty list.
        Assert.Empty(KeirinParsers.ParseVenues(J("{'resultCd':0}"), Day))
    End Sub

    <Fact>
    Public Sub ParsesVenueHeaderAndRefusesAnotherVenueOrDay()
        ' %T is replaced per case to test the deadline field.
        Dim head = "{'resultCd':0,'C0201data':{'selKjyoCd':22,'selKaisai':'20261215','selRaceNo':3,'raceName':'前橋記念','flgSectionCancel':false," &
            "'C0201race':[{'encParaR':'k1','flgRaceEnd':true,'rcvRefund':'1'},{'encParaR':'','flgRaceEnd':'1'},{'encParaR':'k3'}],'C0201racedtl':{'aftBetTime':'%T'}}}"
        Dim h = KeirinParsers.ParseVenueHeader(J(head.Replace("%T", "15:40")), Day, 22)
        ' The race count is the number of C0201race entries, while RaceKeys holds only those with
        ' a non-empty encParaR, races 1 and 3.
        Assert.Equal(3, h.Progress.NowRaceNo)
        Assert.Equal(3, h.Progress.RaceCount)
        Assert.Equal({1, 3}, h.RaceKeys.Keys.OrderBy(Function(k) k))
        ' flgRaceEnd counts when true or '1'; rcvRefund '1' marks race 1 as refunded.
        Assert.Equal({1, 2}, h.Progress.EndedRaces.OrderBy(Function(k) k))
        Assert.Equal({1}, h.Progress.RefundRaces)
        ' aftBetTime is read as a time on the race day.
        Assert.Equal(#2026-12-15 15:40#, h.Progress.NowDeadline.Value)

        ' 読めない受付期限は無いものとし、場コード・日付のない応答は突き合わせない
        Assert.Null(KeirinParsers.ParseVenueHeader(J(head.Replace("%T", "99:99")), Day, 22).Progress.NowDeadline)
        ' An empty C0201data passes without an exception and yields a race count of 0.
        Assert.Equal(0, KeirinParsers.ParseVenueHeader(J("{'C0201data':{}}"), Day, 22).Progress.RaceCount)

        Dim other = Assert.Throws(Of KeirinParseException)(Function() KeirinParsers.ParseVenueHeader(J(head), Day, 31))
        ' The message quotes the venue code found in the reply; the next case likewise quotes the
        ' reply's date, not the one asked for.
        Assert.Equal("別の場の情報が返りました（22）。", other.Message)
        Dim otherDay = Assert.Throws(Of KeirinParseException)(Function() KeirinParsers.ParseVenueHeader(J(head), Day.AddDays(1), 22))
        Assert.Equal("別の日の情報が返りました（20261215）。", otherDay.Message)
        ' A reply without C0201data fails.
        Assert.Throws(Of KeirinParseException)(Function() KeirinParsers.ParseVenueHeader(J("{'resultCd':0}"), Day, 22))
    End Sub

    <Fact>
    Public Sub ParsesVenueRacesWithRacersAndLines()
        ' Car 9 is marked 欠車, and each name holds a full-width space followed by a half-width one.
        Dim players = String.Join(",", Enumerable.Range(1, 9).Select(
            Function(c) $"{{'syaban':{c},'senName':'選手　 {c}','assen':'{If(c = 9, "欠車", "")}'}}"))
        ' X runs 1, 2, 4, 4, 5, and the jump from 2 to 4 splits 1-2 from the rest; inside a line
        ' cars sort by X then Y, giving 5 (4,1), 3 (4,2), 4 (5,1), and car 6 at X 0 joins no line.
        Dim narabi = "{'syaban':1,'narabiX':1,'narabiY':1},{'syaban':2,'narabiX':2,'narabiY':1},{'syaban':4,'narabiX':5,'narabiY':1}," &
                     "{'syaban':3,'narabiX':4,'narabiY':2},{'syaban':5,'narabiX':4,'narabiY':1},{'syaban':6,'narabiX':0,'narabiY':1}"
        ' Race 2 has an unreadable deadline and is dropped; race 3 starts before its deadline, has
        ' narabiFlg 0, and lacks sInfo and ozzFlg.
        Dim json = J("{'resultCd':0,'keirinCd':22,'rInfo':[" &
            $"{{'raceNo':1,'denTime':'10:50','stTime':'10:55','seri':1,'ozzFlg':1,'narabiFlg':1,'sInfo':[{players}],'nInfo':[{narabi}]}}," &
            "{'raceNo':2,'denTime':'xx'},{'raceNo':3,'denTime':'11:20','stTime':'11:10','narabiFlg':0,'nInfo':[{'syaban':1,'narabiX':1}]}]}")
        Dim races = KeirinParsers.ParseVenueRaces(json, Day, 22)

        Assert.Equal(2, races.Count)
        Dim r1 = races(0)
        Assert.Equal(#2026-12-15 10:50#, r1.Deadline)
        Assert.Equal(#2026-12-15 10:55#, r1.StartTime)
        ' seri 1 becomes True and ozzFlg 1 gives OnSale.
        Assert.True(r1.Seri)
        Assert.Equal(RaceSaleStatus.OnSale, r1.Status)
        ' The run of spaces in the name shrinks to one half-width space.
        Assert.Equal("選手 1", r1.RacerName(1))
        ' Racers keeps the absent car, so index 8 is car 9.
        Assert.True(r1.Racers(8).Absent)
        ' 9車立て（欠車も数える）: 4・5 が4枠、8・9 が6枠
        Assert.Equal({1, 2, 3, 4, 4, 5, 5, 6, 6}, r1.Racers.Select(Function(x) x.Bracket))
        ' 横の座標が2以上離れたところでラインが分かれ、ライン内は縦の座標順
        Assert.Equal("1-2 / 5-3-4", r1.LineText)

        Dim r3 = races(1)
        ' A start time earlier than the deadline is replaced by the deadline.
        Assert.Equal(r3.Deadline, r3.StartTime)
        ' Without ozzFlg the race is before sale, and narabiFlg 0 leaves no lines even though
        ' nInfo has an entry.
        Assert.Equal(RaceSaleStatus.BeforeSale, r3.Status)
        Assert.Empty(r3.Lines)
        Assert.Empty(r3.Racers)

        Dim ex = Assert.Throws(Of KeirinParseException)(Function() KeirinParsers.ParseVenueRaces(json, Day, 31))
        Assert.Equal("別の場の出走表が返りました（22）。", ex.Message)
        ' With eight cars, 5 and 6 share bracket 5 and 7 and 8 bracket 6; with seven cars car 8
        ' maps to 7 and car 0 to 0.
        Assert.Equal({5, 5, 6, 6}, {5, 6, 7, 8}.Select(Function(c) KeirinParsers.BracketOf(c, 8)))
        Assert.Equal({7, 0}, {8, 0}.Select(Function(c) KeirinParsers.BracketOf(c, 7)))
    End Sub

    <Fact>
    Public Sub ParsesRaceCard()
        ' resultCd arrives as the string '0' here and is accepted.
        Dim card = KeirinParsers.ParseRaceCard(J("{'resultCd':'0','sensyuTypeInfo':[" &
            "{'syaban':1,'wakuban':0,'sensyuName':'山田　太郎','huKen':'東 京'," &
            "'ketujyouTuikaHojyu':'','kyuhan':'S1','heikinTokuten':'105.25','syouritu':'1,020.5','backCnt':3,'prevKyuhan':'A1'}," &
            "{'syaban':2,'wakuban':5,'heikinTokuten':'-','ketujyouTuikaHojyu':'欠場'},{'syaban':10}]}"))
        ' The entry for syaban 10 is dropped, leaving two.
        Assert.Equal(2, card.Count)
        Dim a = card(0)
        ' Full-width spaces in names become half-width, and the prefecture loses its space
        ' entirely.
        Assert.Equal("山田 太郎", a.Name)
        Assert.Equal("東京", a.Prefecture)
        Assert.Equal("S1", a.Rank)
        Assert.Equal("A1", a.PrevRank)
        Assert.Equal(105.25, a.Score)
        ' A thousands comma in syouritu is accepted.
        Assert.Equal(1020.5, a.WinRate)
        ' wakuban 0 still yields bracket 1 for car 1, while car 2's explicit 5 is kept.
        Assert.Equal(1, a.Bracket)
        ' '-' for the score gives NaN, and '欠場' marks the racer absent.
        Assert.True(Double.IsNaN(card(1).Score))
        Assert.True(card(1).Absent)
        Assert.Equal(5, card(1).Bracket)
    End Sub

    <Fact>
    Public Sub ParsesSoldBetTypes()
        Dim sold = KeirinParsers.ParseSoldBetTypes(J("{'data':{'hatubai3Rentan':'1','hatubai3Renhuku':true,'hatubai2Syatan':'0','hatubai2Syahuku':false,'hatubai2Wakuhuku':'1'}}"))
        ' Flags count when '1' or true, not when '0' or false, and the types come back in this
        ' order.
        Assert.Equal(New BetType() {BetType.Trifecta, BetType.Trio, BetType.BracketQuinella}, sold.ToArray())
        ' A reply without data fails.
        Assert.Throws(Of KeirinParseException)(Function() KeirinParsers.ParseSoldBetTypes("{}"))
    End Sub

    <Fact>
    Public Sub ParsesOddsWithUpperValues()
        Dim at = #2026-12-15 15:31#
        Dim race = New RaceKey(Day, 22, 5)
        Dim res = KeirinParsers.ParseOdds(J("{'data':{'endFlg':'0','ozzWideData':{'UP_DATE':'202612151530'," &
            "'OZZ14':'4.0','OZZ12':'1.5','TP_OZZ12':'2.3','DN_OZZ13':'3.0','TP_OZZ13':'2.0','OZZ23':'0','OZZ1':'3','XYZ12':'1'}}}"), race, BetType.Wide, at)
        ' endFlg '0' means live; UP_DATE gives the time of day 15:30.
        Assert.Equal(OddsPageState.Live, res.State)
        Dim snap = res.Snapshots.Single()
        Assert.Equal(New TimeSpan(15, 30, 0), snap.SiteUpdatedAt.Value)
        ' Keys come from the digits after OZZ, sorted; OZZ1 and XYZ12 add nothing.
        Assert.Equal({"1=2", "1=3", "1=4", "2=3"}, snap.Values.Keys)
        ' OZZ12 with TP_OZZ12 reads as 1.5 to 2.3; OZZ13 with only DN and TP values reads as 3.0
        ' to 3.0; OZZ14 alone reads as 4.0 to 4.0.
        Assert.Equal("1.5-2.3", snap.Values("1=2").ToString())
        Assert.Equal(New OddsValue(3.0, 3.0), snap.Values("1=3"))
        Assert.Equal(New OddsValue(4.0, 4.0), snap.Values("1=4"))
        ' '0' means no odds for 2=3.
        Assert.False(snap.Values("2=3").IsAvailable)

        ' 確定・空画面・上限だけの応答
        Dim final = KeirinParsers.ParseOdds(J("{'data':{'endFlg':'1','ozz3RentanData':{'OZZ123':'10.5'}}}"), race, BetType.Trifecta, at)
        ' endFlg '1' marks the odds final.
        Assert.Equal(OddsPageState.Final, final.State)
        Assert.Equal("1-2-3", final.Snapshots(0).Values.Keys.Single())
        Dim empty = KeirinParsers.ParseOdds(J("{'data':{'karaGamenFlg':'1','karaGamenMsg':'発売前です','ozz2SyatanData':{'OZZ12':'3'}}}"), race, BetType.Exacta, at)
        ' karaGamenFlg wins over the data present: no snapshots, and its message is passed on.
        Assert.Equal(OddsPageState.NoData, empty.State)
        Assert.Equal("発売前です", empty.Message)
        Assert.Empty(empty.Snapshots)
        ' A block holding only TP values also counts as no data.
        Assert.Equal(OddsPageState.NoData, KeirinParsers.ParseOdds(J("{'data':{'ozzWideData':{'TP_OZZ12':'3'}}}"), race, BetType.Wide, at).State)
        ' For the bracket exacta "16" reads as 1-6, while "17" and "1x" give Nothing.
        Assert.Equal({"1-6", Nothing, Nothing}, {"16", "17", "1x"}.Select(Function(d) KeirinParsers.CombinationFromDigits(BetType.BracketExacta, d)))
    End Sub

    <Fact>
    Public Sub ParsesRaceResult()
        Dim race = New RaceKey(Day, 22, 7)
        Dim res = KeirinParsers.ParseRaceResult(J("{'haraiGakuDispFlg':'1','haraiGakuSubData':{" &
            "'RT3HaraiGakuDispItemSubData':[{'kumiBan':'1-6-4','haraiGaku':'12,340円','ninki':'5'}]," &
            "'RH3HaraiGakuDispItemSubData':[{'kumiBan':'1=4=6','haraiGaku':'2,100'}]," &
            "'WHaraiGakuDispItemSubData':[{'kumiBan':'1=6','haraiGaku':'300'},{'kumiBan':'1=4','haraiGaku':'返還'},{'kumiBan':'1','haraiGaku':'500'}]}," &
            "'tyakujyunItemSubData':[{'tyaku':'2','syaban':6},{'tyaku':'1','syaban':1,'sensyuName':'甲　乙','kimarite':'逃げ'},{'tyaku':'3','syaban':4},{'tyaku':'落','syaban':2},{'tyaku':'4','syaban':0}]," &
            "'tenki':'晴','husoku':'3'}"), race)
        ' 12,340円 reads as 12340 despite the comma and suffix; 返還 and the one-car "1" are dropped
        ' from the wide payouts.
        Assert.True(res.IsDetailed)
        Assert.Equal({"1-6-4", "1=4=6", "1=6"}, res.Payouts.Select(Function(p) p.Combination))
        Assert.Equal(12340, res.PayoutOf(BetType.Trifecta).PayoutYen)
        Assert.Equal(5, res.PayoutOf(BetType.Trifecta).Popularity)
        ' The order is rebuilt from tyaku 1 to 3 whatever the list order.
        Assert.Equal("1-6-4", res.OrderText)
        Assert.Equal("甲 乙", res.Winner.Name)
        ' Weather and wind join as "晴 風速3m".
        Assert.Equal("晴 風速3m", res.Note)

        ' 払戻だけなら詳細でなく、どちらも無ければ Nothing
        Dim payOnly = KeirinParsers.ParseRaceResult(J("{'haraiGakuDispFlg':true,'haraiGakuSubData':{'RT3HaraiGakuDispItemSubData':[{'kumiBan':'2-1-3','haraiGaku':'900'}]},'tenki':'雨'}"), race)
        ' Without tyakujyunItemSubData the result is not detailed, and the order comes from the
        ' trifecta payout.
        Assert.False(payOnly.IsDetailed)
        Assert.Equal("2-1-3", payOnly.OrderText)
        Assert.Equal("雨", payOnly.Note)
        ' haraiGakuDispFlg 0 hides the payouts and there is no order, so nothing is returned.
        Assert.Null(KeirinParsers.ParseRaceResult(J("{'haraiGakuDispFlg':0,'haraiGakuSubData':{'RT3HaraiGakuDispItemSubData':[{'kumiBan':'2-1-3','haraiGaku':'900'}]}}"), race))
    End Sub

    <Fact>
    Public Sub BadRepliesRaiseParseErrors()
        Dim msg = Function(json As String) Assert.Throws(Of KeirinParseException)(Function() KeirinParsers.ParseRaceCard(json)).Message
        ' A blank reply, non-JSON text, an array root and a non-zero resultCd each get their own
        ' message; resultCd is quoted whether number or text.
        Assert.Equal("公式サイトの応答が空でした。", msg(" "))
        Assert.Equal("公式サイトの応答を読み取れませんでした（JSON ではありません）。", msg("<html>"))
        Assert.Equal("出走表を読み取れませんでした（応答の形が違います）。", msg("[1]"))
        Assert.Equal("出走表を取得できませんでした（resultCd=1）。", msg(J("{'resultCd':1}")))
        Assert.Equal("出走表を取得できませんでした（resultCd=E01）。", msg(J("{'resultCd':'E01'}")))
        Dim broken = Assert.Throws(Of KeirinParseException)(Function() KeirinParsers.ParseVenues("{", Day))
        ' Broken JSON keeps the JsonException as the inner exception.
        Assert.IsAssignableFrom(Of System.Text.Json.JsonException)(broken.InnerException)
        ' resultCd 0 without sensyuTypeInfo gives an empty card, not an error.
        Assert.Empty(KeirinParsers.ParseRaceCard(J("{'resultCd':0}")))
    End Sub

    <Fact>
    Public Sub ReadsTimesAcrossMidnight()
        ' Hours past 24 roll into the next day: 25:30 is 01:30 on the 16th.
        Assert.Equal(#2026-12-16 01:30#, KeirinParsers.ToTime(Day, "25:30").Value)
        ' An early hour such as 1:30 is also placed on the next day.
        Assert.Equal(#2026-12-16 01:30#, KeirinParsers.ToTime(Day, "1:30").Value)
        ' 5:00 stays on the 15th even though the base is already 20:00.
        Assert.Equal(#2026-12-15 05:00#, KeirinParsers.ToTime(Day.AddHours(20), "5:00").Value)
        ' Blank, padded, signed, out-of-range and wrongly shaped times all give Nothing.
        For Each bad In {"", " 9:00", "+9:00", "30:00", "9:60", "9", "9:00:00"}
            Assert.Null(KeirinParsers.ToTime(Day, bad))
        Next
    End Sub
End Class
