Imports System.Net.Http
Imports System.Threading
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Keirin
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Settings

''' <summary>The test's own official site: fixed venues and races, odds that the test can change, a log of requests.</summary>
Friend NotInheritable Class FakeKeirinSource
    Implements IKeirinSource

    ''' <summary>
    ''' Lock taken around every read and change of the fields below, both by the monitor's requests
    ''' and by the test's Change and Count.
    ''' </summary>
    Public ReadOnly Gate As New Object
    ''' <summary>
    ''' Venue place codes by date. Progress and race cards are keyed by place code.
    ''' </summary>
    Public ReadOnly Venues As New Dictionary(Of Date, List(Of Integer))
    Public ReadOnly Progress As New Dictionary(Of Integer, VenueProgress)
    Public ReadOnly Races As New Dictionary(Of Integer, List(Of RaceInfo))
    ''' <summary>
    ''' Per race and bet type, a value for the single combination the fake answers with.
    ''' </summary>
    Public ReadOnly OddsOf As New Dictionary(Of (RaceKey, BetType), Double)
    ''' <summary>
    ''' Log of request names such as "venues", "races:22" or "odds:{race}:{bet type}". Failing holds
    ''' exact names that throw.
    ''' </summary>
    Public ReadOnly Requests As New List(Of String)
    Public ReadOnly Failing As New HashSet(Of String)
    ''' <summary>
    ''' The same bet types are reported as sold for every race.
    ''' </summary>
    Public Sold As BetType() = {BetType.Trifecta, BetType.Wide}
    Public OddsState As OddsPageState = OddsPageState.Live
    Public ReadOnly Clock As ManualClock

    Public Sub New(clock As ManualClock)
        Me.Clock = clock
    End Sub

    Public Sub AddRace(day As Date, pc As Integer, no As Integer, deadline As Date)
        If Not Races.ContainsKey(pc) Then Races(pc) = New List(Of RaceInfo)
        ' The start time is five minutes after the deadline, and each race added here begins on
        ' sale.
        Races(pc).Add(New RaceInfo With {.Key = New RaceKey(day, pc, no), .Deadline = deadline, .StartTime = deadline.AddMinutes(5), .Status = RaceSaleStatus.OnSale})
    End Sub

    ''' <summary>Changes what the site answers, between two of the monitor's requests.</summary>
    Public Sub Change(action As Action)
        SyncLock Gate
            action()
        End SyncLock
    End Sub

    Public Function Count(prefix As String) As Integer
        SyncLock Gate
            ' Every string starts with the empty prefix, so Count("") gives the total number of
            ' requests.
            Return Requests.Where(Function(r) r.StartsWith(prefix)).Count()
        End SyncLock
    End Function

    ''' <summary>
    ''' The request is logged before the failure check, so failed requests are counted too. The
    ''' exception escapes the call itself rather than a faulted task.
    ''' </summary>
    Private Function Answer(Of T)(request As String, value As Func(Of T)) As Task(Of T)
        SyncLock Gate
            Requests.Add(request)
            If Failing.Contains(request) Then Throw New HttpRequestException("接続できません")
            Return Task.FromResult(value())
        End SyncLock
    End Function

    Public Function GetVenuesAsync(raceDate As Date, ct As CancellationToken) As Task(Of IReadOnlyList(Of VenueDay)) Implements IKeirinSource.GetVenuesAsync
        Return Answer(Of IReadOnlyList(Of VenueDay))("venues",
            Function() Venues(raceDate).Select(Function(pc) New VenueDay With {.PlaceCode = pc, .RaceDate = raceDate}).ToList())
    End Function

    Public Function GetVenueRacesAsync(raceDate As Date, placeCode As Integer, ct As CancellationToken) As Task(Of IReadOnlyList(Of RaceInfo)) Implements IKeirinSource.GetVenueRacesAsync
        Return Answer(Of IReadOnlyList(Of RaceInfo))($"races:{placeCode}", Function() Races(placeCode).ToList())
    End Function

    Public Function GetVenueProgressAsync(raceDate As Date, placeCode As Integer, ct As CancellationToken) As Task(Of VenueProgress) Implements IKeirinSource.GetVenueProgressAsync
        Return Answer($"progress:{placeCode}", Function() Progress(placeCode))
    End Function

    Public Function GetSoldBetTypesAsync(race As RaceKey, ct As CancellationToken) As Task(Of IReadOnlyList(Of BetType)) Implements IKeirinSource.GetSoldBetTypesAsync
        Return Answer(Of IReadOnlyList(Of BetType))($"sold:{race}", Function() Sold)
    End Function

    Public Function GetOddsAsync(race As RaceKey, bt As BetType, ct As CancellationToken) As Task(Of OddsFetchResult) Implements IKeirinSource.GetOddsAsync
        Return Answer($"odds:{race}:{bt}",
            Function()
                Dim v As Double = 10
                OddsOf.TryGetValue((race, bt), v)
                ' Each answer holds one combination, "1-2", in one snapshot stamped with the
                ' manual clock's time and the current page state.
                Dim values As New Dictionary(Of String, OddsValue) From {{"1-2", New OddsValue(v, v)}}
                Return New OddsFetchResult With {.Race = race, .BetType = bt, .State = OddsState,
                    .Snapshots = {New OddsSnapshot(race, bt, Clock.Now, OddsState, Nothing, values)}}
            End Function)
    End Function
End Class

Public Class OddsMonitorTests

    Private Shared ReadOnly Day As New Date(2026, 12, 15)
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own clock, site and
    ''' monitor. The clock starts at 10:00 on Day.
    ''' </summary>
    Private ReadOnly _clock As New ManualClock(Day.AddHours(10))
    Private ReadOnly _site As New FakeKeirinSource(_clock)
    Private ReadOnly _settings As New MonitorSettings
    Private ReadOnly _monitor As OddsMonitor
    Private ReadOnly _events As New List(Of String)

    ''' <summary>
    ''' Place codes 22 and 23 are the venues named in the constructor's comment.
    ''' </summary>
    Private Shared ReadOnly Maebashi1 As New RaceKey(Day, 22, 1)
    Private Shared ReadOnly Maebashi2 As New RaceKey(Day, 22, 2)
    Private Shared ReadOnly Toride1 As New RaceKey(Day, 23, 1)

    Public Sub New()
        ' 前橋: 1R is on sale, 2R's deadline has passed. 取手 is cancelled.
        _site.Venues(Day) = New List(Of Integer) From {22, 23}
        _site.Progress(22) = New VenueProgress With {.PlaceCode = 22, .Title = "前橋記念", .NowRaceNo = 1, .RaceCount = 2}
        _site.Progress(23) = New VenueProgress With {.PlaceCode = 23, .Cancelled = True}
        ' With the clock at 10:00, 1R (10:30) is open and 2R (9:30) has closed. The 11:00 race is
        ' at the cancelled venue.
        _site.AddRace(Day, 22, 1, Day.AddHours(10.5))
        _site.AddRace(Day, 22, 2, Day.AddHours(9.5))
        _site.AddRace(Day, 23, 1, Day.AddHours(11))
        _monitor = New OddsMonitor(_site, _clock, _settings)
        ' Each event is kept as a string: "schedule", the name of the odds update's kind, or
        ' "Level:Message".
        AddHandler _monitor.ScheduleUpdated, Sub(s, e) Record("schedule")
        AddHandler _monitor.OddsUpdated, Sub(s, e) Record(e.Kind.ToString())
        AddHandler _monitor.LogMessage, Sub(s, e) Record($"{e.Level}:{e.Message}")
    End Sub

    Private Sub Record(text As String)
        ' The monitor raises events from its own threads, so both the list and its copy are
        ' locked.
        SyncLock _events
            _events.Add(text)
        End SyncLock
    End Sub

    Private Function Events() As List(Of String)
        SyncLock _events
            Return _events.ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' Polls every 10 ms for up to five seconds of real time, not manual-clock time, then fails
    ''' naming what was awaited.
    ''' </summary>
    Friend Shared Sub WaitFor(condition As Func(Of Boolean), Optional what As String = "")
        Dim until = Date.UtcNow.AddSeconds(5)
        While Not condition()
            If Date.UtcNow > until Then Assert.Fail("Timed out waiting for " & what)
            Thread.Sleep(10)
        End While
    End Sub

    ' Lets the loop finish what is due now, then checks that nothing more is asked for.
    Private Sub Settle()
        ' Starting at -1 forces at least one pass. The loop ends once a 400 ms real pause adds no
        ' request.
        Dim before = -1
        While before <> _site.Count("")
            before = _site.Count("")
            Thread.Sleep(400)
        End While
    End Sub

    <Fact>
    Public Async Function GathersTheDayItsRacesAndOddsFocusedRaceFirst() As Task
        ' Both are set before Start, so the very first odds request is Wide for Maebashi1; the
        ' check after Settle confirms it.
        _monitor.FocusBetType = BetType.Wide
        _monitor.FocusRace = Maebashi1
        _monitor.Start(Day.AddHours(10))
        WaitFor(Function() _monitor.IsInitialLoadComplete, "initial load")
        Assert.True(_monitor.IsRunning)
        Assert.Equal(Day, _monitor.RaceDate)

        Dim venues = _monitor.GetVenues()
        Assert.Equal({22, 23}, venues.Select(Function(v) v.PlaceCode))
        ' The status text is built from the venue's current race number; a cancelled venue shows
        ' 中止.
        Assert.Equal(("前橋記念", "発売中 1R", False), (venues(0).Title, venues(0).StatusText, venues(0).Cancelled))
        Assert.Equal(("中止", True), (venues(1).StatusText, venues(1).Cancelled))
        ' In deadline order, with the status taken from the venue's progress and the clock.
        Assert.Equal({Maebashi2, Maebashi1, Toride1}, _monitor.GetRaces().Select(Function(r) r.Key))
        Assert.Equal(RaceSaleStatus.OnSale, _monitor.GetRace(Maebashi1).Status)
        Assert.Equal(RaceSaleStatus.Closed, _monitor.GetRace(Maebashi2).Status)
        Assert.Equal(RaceSaleStatus.Cancelled, _monitor.GetRace(Toride1).Status)

        WaitFor(Function() _monitor.History.Latest(Maebashi1, BetType.Trifecta) IsNot Nothing, "background odds")
        Assert.NotNull(_monitor.History.Latest(Maebashi1, BetType.Wide))
        Assert.Equal({BetType.Trifecta, BetType.Wide}, _monitor.GetSoldBetTypes(Maebashi1).ToArray())
        ' Same object, not just equal contents.
        Assert.Same(_monitor.GetSoldBetTypes(Maebashi1), _monitor.ConfirmedBets(Maebashi1))
        ' Closed and cancelled races are not asked for.
        Settle()
        Assert.Equal($"odds:{Maebashi1}:Wide", _site.Requests.First(Function(r) r.StartsWith("odds")))
        ' Closed and cancelled races never get a sold-types request.
        Assert.Equal(0, _site.Count($"sold:{Maebashi2}") + _site.Count($"sold:{Toride1}"))

        Dim bets = _monitor.GetBets(Maebashi1)
        Assert.True(bets.IsOpen)
        Assert.Equal(2, bets.SoldBetTypes.Count)
        Assert.False(_monitor.GetBets(Maebashi2).IsOpen)
        Assert.False(_monitor.GetBets(Toride1).IsOpen)
        ' A race that does not exist gives Nothing.
        Assert.Null(_monitor.GetBets(New RaceKey(Day, 22, 9)))
        Assert.Contains("schedule", Events())
        Assert.Contains("Odds", Events())
        Assert.Contains(Events(), Function(e) e.StartsWith("Info:") AndAlso e.Contains("3 レース"))

        Await _monitor.StopAsync()
        Assert.False(_monitor.IsRunning)
        ' Stopping keeps the races already read.
        Assert.Equal(3, _monitor.GetRaces().Count)
    End Function

    <Fact>
    Public Async Function FocusedOddsArePolledMostOftenUntilFinal() As Task
        _monitor.FocusRace = Maebashi1
        ' Midnight is passed here; the first test passes 10:00 and still gets Day, so only the
        ' date part is used.
        _monitor.Start(Day)
        WaitFor(Function() _monitor.History.Latest(Maebashi1, BetType.Wide) IsNot Nothing, "first odds")
        Settle()
        ' Once settled, each bet type has been read once. Nothing is asked again until the manual
        ' clock moves.
        Assert.Equal(1, _site.Count($"odds:{Maebashi1}:Trifecta"))

        ' Ten seconds on, only the focused race and bet type (Trifecta, the default) is due again.
        _site.Change(Sub() _site.OddsOf((Maebashi1, BetType.Trifecta)) = 8)
        ' Time is driven only by the manual clock. Ten seconds make the focused race and bet type
        ' due, while Wide stays at one request.
        _clock.Advance(TimeSpan.FromSeconds(10))
        ' The new value makes the store keep a second snapshot.
        WaitFor(Function() _monitor.History.Series(Maebashi1, BetType.Trifecta).Count = 2, "focused odds again")
        Settle()
        Assert.Equal(1, _site.Count($"odds:{Maebashi1}:Wide"))
        Assert.Equal(8.0, _monitor.History.Latest(Maebashi1, BetType.Trifecta).Values("1-2").Value)

        ' Final odds end the polling of that race and bet type, also past the deadline.
        _site.Change(Sub() _site.OddsState = OddsPageState.Final)
        _clock.Advance(TimeSpan.FromSeconds(10))
        WaitFor(Function() _monitor.History.Latest(Maebashi1, BetType.Trifecta).State = OddsPageState.Final, "final odds")
        Settle()
        Dim asked = _site.Count($"odds:{Maebashi1}:Trifecta")
        ' A further minute, and with it the 10:30 deadline, brings no new Trifecta request once
        ' the odds are final.
        _clock.Advance(TimeSpan.FromMinutes(1))
        Settle()
        Assert.Equal(asked, _site.Count($"odds:{Maebashi1}:Trifecta"))
        Await _monitor.StopAsync()
    End Function

    <Fact>
    Public Async Function ErrorsAreLoggedAndTheLoopGoesOn() As Task
        _site.Failing.Add("venues")
        _monitor.Start(Day)
        WaitFor(Function() Events().Any(Function(e) e.StartsWith("Warning:")), "a warning")
        ' Initial load stays incomplete while the venue list cannot be read.
        Assert.False(_monitor.IsInitialLoadComplete)
        Assert.Contains("開催一覧を取得できませんでした: 接続できません", Events().First(Function(e) e.StartsWith("Warning:")))

        ' The list is asked again after a short pause; a venue whose races fail does not stop the others.
        _site.Change(Sub()
                         _site.Failing.Remove("venues")
                         _site.Failing.Add("races:22")
                     End Sub)
        ' Five seconds on the manual clock are enough for the retry.
        _clock.Advance(TimeSpan.FromSeconds(5))
        WaitFor(Function() _monitor.IsInitialLoadComplete, "initial load")
        ' The failed card leaves 前橋's races out, while 取手's still load.
        Assert.Null(_monitor.GetRace(Maebashi1))
        Assert.NotNull(_monitor.GetRace(Toride1))
        Assert.Contains(Events(), Function(e) e.Contains("前橋の出走表を取得できませんでした"))

        _site.Change(Sub() _site.Failing.Clear())
        ' Thirty seconds later the failed card is asked for again.
        _clock.Advance(TimeSpan.FromSeconds(30))
        WaitFor(Function() _monitor.GetRace(Maebashi1) IsNot Nothing, "races after the error")
        Assert.True(_monitor.IsRunning)
        Await _monitor.StopAsync()
    End Function

    <Fact>
    Public Async Function OnlyEnabledVenuesAreFollowedAndChangesAreAnnounced() As Task
        ' Only place 22 is followed. Both venues are still listed, but 23 gets no card or progress
        ' request and an empty status.
        _settings.EnabledVenues.Add(22)
        _monitor.Start(Day)
        WaitFor(Function() _monitor.IsInitialLoadComplete, "initial load")
        Assert.Equal(2, _monitor.GetVenues().Count)
        Assert.Equal(0, _site.Count("races:23") + _site.Count("progress:23"))
        Assert.All(_monitor.GetRaces(), Sub(r) Assert.Equal(22, r.Key.PlaceCode))
        Assert.Equal("", _monitor.GetVenues()(1).StatusText)

        ' A new title, a race card that gains its lines, and a passed deadline on the next reading.
        _site.Change(Sub()
                         _site.Progress(22).Title = "前橋記念 決勝"
                         Dim old = _site.Races(22)(0)
                         _site.Races(22)(0) = New RaceInfo With {.Key = old.Key, .Deadline = old.Deadline, .StartTime = old.StartTime,
                             .Status = RaceSaleStatus.OnSale, .Lines = New List(Of List(Of Integer)) From {New List(Of Integer) From {1, 2}}}
                     End Sub)
        Dim before = Events()
        ' 10:31 is past 1R's 10:30 deadline, so the next reading marks it Closed.
        _clock.Advance(TimeSpan.FromMinutes(31))
        WaitFor(Function() _monitor.GetRace(Maebashi1).Status = RaceSaleStatus.Closed, "deadline passed")
        ' The card that gained its lines is announced exactly once.
        WaitFor(Function() Events().Where(Function(e) e = "Racers").Count() = 1, "racers event")
        Dim added = Events().Skip(before.Count).ToList()
        Assert.Contains("schedule", added)
        ' Both the ScheduleUpdated event ("schedule") and an odds update of kind Schedule are
        ' raised.
        Assert.Contains("Schedule", added)
        Assert.Equal("前橋記念 決勝", _monitor.GetVenues()(0).Title)

        ' A venue switched off leaves the race list at once.
        _settings.EnabledVenues.Clear()
        _settings.EnabledVenues.Add(23)
        Assert.Empty(_monitor.GetRaces())
        Assert.NotNull(_monitor.GetRace(Maebashi1))
        Await _monitor.StopAsync()
    End Function

    <Fact>
    Public Async Function StartOnANewDayStartsOver() As Task
        Dim nextDay = Day.AddDays(1)
        _site.Venues(nextDay) = New List(Of Integer) From {23}
        _monitor.Start(Day)
        WaitFor(Function() _monitor.IsInitialLoadComplete, "first day")
        Dim firstHistory = _monitor.History

        ' Start again on the same day keeps the loaded state, so the load stays complete.
        _monitor.Start(Day)
        Assert.True(_monitor.IsInitialLoadComplete)
        ' A new day starts over: the date moves, History is a new object and the venue list is
        ' read a second time.
        _monitor.Start(nextDay)
        Assert.Equal(nextDay, _monitor.RaceDate)
        Assert.NotSame(firstHistory, _monitor.History)
        WaitFor(Function() _monitor.IsInitialLoadComplete, "second day")
        Assert.Equal({23}, _monitor.GetVenues().Select(Function(v) v.PlaceCode))
        Assert.Equal(2, _site.Count("venues"))
        Await _monitor.StopAsync()
        Assert.False(_monitor.IsRunning)
    End Function

End Class
