Option Strict On
Option Explicit On

Imports System.Text.Json.Serialization

Namespace Models

    ''' <summary>
    ''' Server-side view of one venue on race day — driven by the ranking RSS (race number / deadline /
    ''' betting-end / refund lists, i.e. "how far sales have come"), not by the wall clock. So during
    ''' afternoon racing the scheduler can fetch the fresh odds as soon as ranking detects the last
    ''' daily-double result, instead of waiting for the bot-driven cadence to bump the cached status.
    ''' </summary>
    Public NotInheritable Class VenueProgress
        Public Property PlaceCode As Integer
        ''' <summary>The announced current race number of this venue (latest |ct=N in ranking); 0 unknown.</summary>
        Public Property NowRaceNo As Integer
        ''' <summary>The announced deadline of NowRaceNo (latest to=N in ranking); null if unknown.</summary>
        Public Property NowDeadline As Date?
        ''' <summary>Race numbers already finished (result confirmed in the day's all-races view). 0 bets.</summary>
        Public Property EndedRaces As New HashSet(Of Integer)
        ''' <summary>Race numbers that had 不的中払戻 (carried forward to the next race) — sales late that round.</summary>
        Public Property RefundRaces As New HashSet(Of Integer)
        ''' <summary>Race-facts view race count for the venue; 12 = all-day card (12R daily program), already
        ''' announced even before the first 確定.</summary>
        Public Property RaceCount As Integer
        Public Property Cancelled As Boolean
        Public Property Title As String = ""
    End Class

    ''' <summary>
    ''' Venue names are scraped from the racing portal's race-menu cache (live covers every park,
    ''' season openers/closers included). The member table is only the offline / cold-start fallback:
    ''' a venue missing from it still works as long as the menu cache (or the all-races body) has been
    ''' read at least once.
    ''' </summary>
    Public Module VenueCatalog

        ''' <summary>Fallback mapping, used until the live menu cache supplies / overrides a name.</summary>
        Private ReadOnly Names As New Dictionary(Of Integer, String) From {
            {11, "函館"}, {12, "青森"}, {13, "いわき平"}, {21, "弥彦"}, {22, "前橋"}, {23, "取手"}, {24, "宇都宮"}, {25, "大宮"},
            {26, "西武園"}, {27, "京王閣"}, {28, "立川"}, {31, "松戸"}, {32, "千葉"}, {34, "川崎"}, {35, "平塚"}, {36, "小田原"},
            {37, "伊東"}, {38, "静岡"}, {42, "名古屋"}, {43, "岐阜"}, {44, "大垣"}, {45, "豊橋"}, {46, "富山"}, {47, "松阪"},
            {48, "四日市"}, {51, "福井"}, {53, "奈良"}, {54, "向日町"}, {55, "和歌山"}, {56, "岸和田"}, {61, "玉野"}, {62, "広島"},
            {63, "防府"}, {71, "高松"}, {73, "小松島"}, {74, "高知"}, {75, "松山"}, {81, "小倉"}, {83, "久留米"}, {84, "武雄"},
            {85, "佐世保"}, {86, "別府"}, {87, "熊本"}
        }

        ''' <summary>
        ''' Every read and write of Names goes through this lock, because Register can overwrite
        ''' entries while other threads look names up.
        ''' </summary>
        Private ReadOnly Gate As New Object

        ''' <returns>The venue name for the code; an unknown code gets a <c>場NN</c> placeholder
        ''' until the real name is registered.</returns>
        Public Function VenueName(placeCode As Integer) As String
            SyncLock Gate
                Dim n As String = Nothing
                ' An unknown code is not stored, so 99 gives "場99" and IsKnown(99) stays False
                ' until Register supplies a name.
                Return If(Names.TryGetValue(placeCode, n), n, $"場{placeCode}")
            End SyncLock
        End Function

        ''' <summary>Teaches / corrects a name (from the racing portal's race menu, etc.).</summary>
        Public Sub Register(placeCode As Integer, name As String)
            ' Codes of 0 or less and blank names are ignored, so 0 never becomes a key. A later
            ' call for the same code overwrites the earlier name.
            If placeCode <= 0 OrElse String.IsNullOrWhiteSpace(name) Then Return

            SyncLock Gate
                ' The name is stored trimmed. PlaceCodeFromName compares its argument without
                ' trimming, so callers must pass trimmed text to match.
                Names(placeCode) = name.Trim()
            End SyncLock
        End Sub

        ''' <returns>The place-code for the venue name; 0 if unknown (the live menu cache learns it).</returns>
        Public Function PlaceCodeFromName(name As String) As Integer
            ' Null or empty input gives 0, the same value as an unknown name.
            If String.IsNullOrEmpty(name) Then Return 0

            SyncLock Gate
                For Each kv As KeyValuePair(Of Integer, String) In Names
                    ' The match is exact. If two codes share a name, the first one found in
                    ' dictionary order wins.
                    If kv.Value = name Then Return kv.Key
                Next
            End SyncLock

            Return 0
        End Function

        ''' <returns>Whether the code's name is already known.</returns>
        Public Function IsKnown(placeCode As Integer) As Boolean
            SyncLock Gate
                Return Names.ContainsKey(placeCode)
            End SyncLock
        End Function

        Public Function AllPlaceCodes() As IEnumerable(Of Integer)
            SyncLock Gate
                ' The keys are copied into a list while the lock is held. Returning the live Keys
                ' view would be enumerated after the lock is released.
                Return Names.Keys.OrderBy(Function(k) k).ToList()
            End SyncLock
        End Function

    End Module

    ''' <summary>One line of the winning dividends (OddsPark color, percent removed).</summary>
    Public NotInheritable Class PayoutEntry
        Public Property BetType As BetType
        ''' <summary>
        ''' OrderText returns this text unchanged when it falls back to the trifecta line.
        ''' </summary>
        Public Property Combination As String = ""  ' "1", "1-6-4"; for a class-wide exacta: "S1-A2-A1"
        Public Property PayoutYen As Integer       ' amount per 100 yen
        Public Property Popularity As Integer       ' popularity order; 0 when unknown
    End Class

    ''' <summary>One line of the finish list.</summary>
    Public NotInheritable Class FinisherEntry
        ''' <summary>
        ''' OrderText and Winner only recognise the exact strings "1", "2" and "3"; any other mark
        ''' is left out of the top three.
        ''' </summary>
        Public Property Position As String = ""        ' "1"/"2"/"3" or "変"(voluntary retirement)/"落"(fallen)
        Public Property Car As Integer                 ' car number 1..9
        Public Property PlayerCode As String = ""      ' e.g. "c0001"
        Public Property Name As String = ""            ' name; rider class is read from the case (A1/A2/S1/S2)
        Public Property Margin As String = ""          ' difference from the leader; the winner's time is written in m:ss:f format
        Public Property Agari As String = ""           ' 4th-corner position / head number pattern / final lap time(m:ss:f), etc.
        Public Property Technique As String = ""       ' intercepting / blocked in
    End Class

    ''' <summary>
    ''' A race's final confirmed result. The final result combines the finish list (needed for
    ''' exacta / quinella and for evaluating bets by order) and the dividend table (the actual
    ''' payouts). It is parsed separately from either page (finish list → _race_info.xml, dividends →
    ''' _pay_info.xml) rather than a detailed table like the odds page, so it is a small, dedicated
    ''' type. Cancelled races / voided bets are represented here too.
    ''' </summary>
    Public NotInheritable Class RaceResult
        Public Property RaceDate As Date
        Public Property PlaceCode As Integer
        Public Property RaceNo As Integer
        ''' <summary>Whether the finish list was read. False means detailed data was unavailable (foreign official data / old year / cancelled) and Payouts only holds the win-share ryousho.</summary>
        Public Property IsDetailed As Boolean
        Public Property Finishers As New List(Of FinisherEntry)
        ''' <summary>Dividend table. If detailed, includes 2車単 / 3連単 (individual entries per popular order). If approximate, only includes the win-share ryousho.</summary>
        Public Property Payouts As New List(Of PayoutEntry)
        ''' <summary>Cars whose selection was voided for investment.</summary>
        Public Property ReturnedCars As New List(Of Integer)
        Public Property Note As String = ""

        ''' <summary>The race key (for direct digest lookup).</summary>
        <JsonIgnore>
        Public ReadOnly Property Race As RaceKey
            Get
                ' This is rebuilt on every access and is not serialized; it is derived only from
                ' RaceDate, PlaceCode and RaceNo.
                Return New RaceKey(RaceDate, PlaceCode, RaceNo)
            End Get
        End Property

        Public Function PayoutOf(bt As BetType) As PayoutEntry
            ' Returns only the first line of the type in table order, or Nothing if there is none.
            ' Use PayoutsOf when a type can have several lines.
            Return Payouts.FirstOrDefault(Function(p) p.BetType = bt)
        End Function

        ''' <summary>
        ''' All dividend lines of one bet type, in table order (a bet type can have several lines,
        ''' e.g. when several combinations pay out).
        ''' </summary>
        Public Function PayoutsOf(bt As BetType) As IReadOnlyList(Of PayoutEntry)
            ' The result is a copied list, so it is empty rather than Nothing when no line
            ' matches.
            Return Payouts.Where(Function(p) p.BetType = bt).ToList()
        End Function

        ''' <returns>The finishing order of the TOP 3 (cars) joined by hyphens. Falls back to the dividend-table trifecta combination when the finish list was not read.</returns>
        <JsonIgnore>
        Public ReadOnly Property OrderText As String
            Get
                ' Positions here are the single characters "1".."3", so sorting them as strings
                ' gives numeric order.
                Dim top As List(Of Integer) = Finishers.Where(Function(f) f.Position = "1" OrElse f.Position = "2" OrElse f.Position = "3") _
                    .OrderBy(Function(f) f.Position) _
                    .Select(Function(f) f.Car) _
                    .ToList()

                ' The finish list is used only when it gives exactly three cars. Cars 1, 6 and 4
                ' placing first to third give "1-6-4". A tie or a missing place falls through to
                ' the dividend table.
                If top.Count = 3 Then Return String.Join("-", top)

                Dim tri As PayoutEntry = PayoutOf(BetType.Trifecta)
                ' Gives an empty string when neither the finish list nor a trifecta line is
                ' available.
                Return If(tri Is Nothing, "", tri.Combination)
            End Get
        End Property

        ''' <returns>The winner = the rider in slot 1 (null if the finish list was not read).</returns>
        <JsonIgnore>
        Public ReadOnly Property Winner As FinisherEntry
            Get
                ' Nothing when no finisher holds position "1", including when the finish list was
                ' not read.
                Return Finishers.FirstOrDefault(Function(f) f.Position = "1")
            End Get
        End Property
    End Class

End Namespace
