' Stand-in for the official keirin site (keirin.jp): the race day it serves, laid out from data.tsv and the clock.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>選手（data.tsv の racer 行）。</summary>
Public NotInheritable Class Racer
    Public Property Code As String
    Public Property Name As String
    Public Property Prefecture As String
    Public Property Rank As String
    Public Property Score As Double
    Public Property Leg As String
    Public Property BackCount As Integer
    Public Property Age As Integer
    Public Property Ki As Integer
End Class

''' <summary>開催場（data.tsv の venue 行）と、そこに出る選手。</summary>
Public NotInheritable Class Venue
    Public Property Index As Integer
    Public Property Code As Integer
    Public Property Name As String
    Public Property Title As String
    Public Property Grade As String
    Public Property TimeIcon As String
    Public Property RaceCount As Integer
    Public Property SevenCarRaces As Integer
    Public Property Racers As New List(Of Racer)
End Class

''' <summary>1レースの時刻と出走選手（車番 = Cars の位置 + 1）。</summary>
Public NotInheritable Class Race
    Public Property Day As Date
    Public Property Venue As Venue
    Public Property No As Integer
    Public Property SaleOpen As Date
    Public Property Deadline As Date
    Public Property Start As Date
    Public Property ResultAt As Date
    Public Property Cars As New List(Of Racer)
    Public Property Lines As New List(Of List(Of Integer))
    Public Property ClassName As String

    Public ReadOnly Property Id As String
        Get
            Return $"{Day:yyyyMMdd}{Venue.Code:00}{No:00}"
        End Get
    End Property
End Class

''' <summary>
''' 開催日ごとのレースの割り付け（30 分おき、その日の 5:30～29:00 に収める）。基準時刻は、その日の
''' 5:00 以降に初めて問われた時のサーバー時計で、以後は同じ日に同じ答えを返す。基準時刻には各場の
''' 何レース目かが発売中で、前のレースは締切済み（結果あり）、後のレースは発売前。
''' </summary>
Public Module RaceDay

    Public ReadOnly Venues As New List(Of Venue)
    Private ReadOnly Pivots As New ConcurrentDictionary(Of Date, Date)
    Private ReadOnly Interval As TimeSpan = TimeSpan.FromMinutes(30)

    Public Sub Load(file As String)
        For Each line In IO.File.ReadAllLines(file, Encoding.UTF8)
            If line.Trim().Length = 0 OrElse line.StartsWith("#") Then Continue For
            Dim f = line.Split(ControlChars.Tab)
            If f(0) = "venue" Then
                Venues.Add(New Venue With {.Index = Venues.Count, .Code = CInt(f(1)), .Name = f(2), .Title = f(3), .Grade = f(4),
                                           .TimeIcon = If(f(5) = "-", "", f(5)), .RaceCount = CInt(f(6)), .SevenCarRaces = CInt(f(7))})
            Else
                Venues.First(Function(v) v.Code = CInt(f(1))).Racers.Add(New Racer With {
                    .Code = f(2), .Name = f(3), .Prefecture = f(4), .Rank = f(5),
                    .Score = Double.Parse(f(6), CultureInfo.InvariantCulture), .Leg = f(7),
                    .BackCount = CInt(f(8)), .Age = CInt(f(9)), .Ki = CInt(f(10))})
            End If
        Next
    End Sub

    ''' <summary>サーバーの現在時刻（日本時間）。</summary>
    Public Function NowJst() As Date
        Return Date.SpecifyKind(Date.UtcNow.AddHours(9), DateTimeKind.Unspecified)
    End Function

    Public Function FindRacer(code As String) As Racer
        Return Venues.SelectMany(Function(v) v.Racers).FirstOrDefault(Function(r) r.Code = code)
    End Function

    ''' <summary>文字列から決まる 32 ビットの値（FNV-1a）。実行ごとに変わらない。</summary>
    Public Function Hash(text As String) As UInteger
        Dim h As ULong = 2166136261UL
        For Each b In Encoding.UTF8.GetBytes(text)
            h = ((h Xor b) * 16777619UL) And &HFFFFFFFFUL
        Next
        ' Final mixing, so texts that differ only in their last character still land far apart.
        h = ((h Xor (h >> 16)) * &H85EBCA6BUL) And &HFFFFFFFFUL
        h = ((h Xor (h >> 13)) * &HC2B2AE35UL) And &HFFFFFFFFUL
        Return CUInt(h Xor (h >> 16))
    End Function

    ''' <summary>文字列から決まる 0 以上 1 未満の値。</summary>
    Public Function Unit(text As String) As Double
        Return Hash(text) / 4294967296.0
    End Function

    Public Function Races(day As Date, venue As Venue) As List(Of Race)
        ' Before the day's 5:00 every pivot gives the same clamped layout, so none is kept yet.
        Dim now = NowJst()
        ' Race times here depend on the first request about the day made at or after 5:00, cut to
        ' the whole minute and kept for as long as the process runs. On keirin.jp, race times
        ' follow the published programme whatever the time of the request.
        Dim pivot = If(now < day.AddHours(5), now, Pivots.GetOrAdd(day, now.AddTicks(-(now.Ticks Mod TimeSpan.TicksPerMinute))))
        ' Race c of venue v closes 8 + 4v minutes after the pivot, so races 1 to c - 1 have results.
        Dim current = Math.Min(3 + venue.Index, venue.RaceCount)
        Dim first = pivot.AddMinutes(8 + 4 * venue.Index) - TimeSpan.FromTicks(Interval.Ticks * (current - 1))
        Dim latest = day.AddHours(29).AddMinutes(-10) - TimeSpan.FromTicks(Interval.Ticks * (venue.RaceCount - 1))
        If first > latest Then first = latest
        If first < day.AddHours(5.5) Then first = day.AddHours(5.5)
        Dim list As New List(Of Race)
        For no = 1 To venue.RaceCount
            Dim deadline = first + TimeSpan.FromTicks(Interval.Ticks * (no - 1))
            Dim race As New Race With {
                .Day = day, .Venue = venue, .No = no, .Deadline = deadline,
                .SaleOpen = If(no = 1, deadline.AddHours(-1), list(no - 2).Deadline),
                .Start = deadline.AddMinutes(5), .ResultAt = deadline.AddMinutes(9)}
            Dim cars = If(no <= venue.SevenCarRaces, 7, 9)
            ' The field is drawn by sorting the venue's racers on a hash of the race id and racer
            ' code, so the same race always gets the same riders. keirin.jp publishes the real
            ' entry list instead.
            race.Cars = venue.Racers.OrderBy(Function(r) Hash(race.Id & r.Code)).Take(cars).ToList()
            race.Lines = MakeLines(race)
            race.ClassName = ClassOf(race)
            list.Add(race)
        Next
        Return list
    End Function

    Public Function FindRace(day As Date, placeCode As Integer, no As Integer) As Race
        Dim venue = Venues.FirstOrDefault(Function(v) v.Code = placeCode)
        If venue Is Nothing OrElse no < 1 OrElse no > venue.RaceCount Then Return Nothing
        Return Races(day, venue)(no - 1)
    End Function

    ''' <summary>先行できる選手（逃・両、足りなければ得点順）を先頭に、残りを得点順に振り分けたライン。</summary>
    Private Function MakeLines(race As Race) As List(Of List(Of Integer))
        Dim count = If(race.Cars.Count = 9, 3 + race.No Mod 2, 3)
        Dim order = Enumerable.Range(1, race.Cars.Count).
            OrderBy(Function(c) If(race.Cars(c - 1).Leg = "追", 1, 0)).
            ThenByDescending(Function(c) race.Cars(c - 1).Score).ToList()
        Dim lines = order.Take(count).Select(Function(c) New List(Of Integer) From {c}).ToList()
        Dim rest = order.Skip(count).OrderByDescending(Function(c) race.Cars(c - 1).Score).ToList()
        For i = 0 To rest.Count - 1
            lines(i Mod count).Add(rest(i))
        Next
        Return lines
    End Function

    Private Function ClassOf(race As Race) As String
        Dim prefix As String
        If race.Cars.All(Function(r) r.Rank = "A3") Then
            prefix = "A級チャレンジ"
        ElseIf race.Cars.Where(Function(r) r.Rank.StartsWith("S")).Count() * 2 > race.Cars.Count Then
            prefix = "S級"
        Else
            prefix = "A級"
        End If
        If race.No = race.Venue.RaceCount Then Return prefix & "特選"
        Return prefix & If(race.No * 2 > race.Venue.RaceCount, "一般", "予選")
    End Function

End Module
