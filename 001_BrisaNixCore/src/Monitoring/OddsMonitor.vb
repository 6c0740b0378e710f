Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Keirin
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Settings

Namespace Monitoring

    ''' <summary>
    ''' 1日分の開催・レース・オッズをバックグラウンドで取得し続ける。注目のレース・券種を最優先で
    ''' いちばん頻繁に、次に監視する場のこれからのレースを取得する。イベントは UI 以外のスレッドから起きる。
    ''' </summary>
    Public NotInheritable Class OddsMonitor

        ''' <summary>開催一覧・出走表・発売状況を読み直す間隔。</summary>
        Private Shared ReadOnly ScheduleInterval As TimeSpan = TimeSpan.FromSeconds(30)
        ''' <summary>開催一覧を読めなかったとき、読み直すまでの間隔。</summary>
        Private Shared ReadOnly RetryInterval As TimeSpan = TimeSpan.FromSeconds(5)
        ''' <summary>注目のレース・券種のオッズを読む間隔。</summary>
        Private Shared ReadOnly FocusInterval As TimeSpan = TimeSpan.FromSeconds(10)
        ''' <summary>ほかのレースのオッズ・発売券種を読む間隔。</summary>
        Private Shared ReadOnly BackgroundInterval As TimeSpan = TimeSpan.FromSeconds(60)
        ''' <summary>注目のレースで、締切のあと確定オッズを待つ長さ。</summary>
        Private Shared ReadOnly FinalWait As TimeSpan = TimeSpan.FromMinutes(60)
        ''' <summary>取得するものがないとき、次を確かめるまでの実時間。</summary>
        Private Const IdleMs As Integer = 250

        ''' <summary>開催日1日分の状態。Start のたびに作り直し、前のループは前の状態にしか書かない。</summary>
        Private NotInheritable Class DayState
            ''' <summary>
            ''' Date part only, since Start passes day.Date; RaceDate reports this value.
            ''' </summary>
            Public ReadOnly Day As Date
            ''' <summary>
            ''' A new store per day, so a restart for another day begins with empty history, while a
            ''' caller still holding the old store keeps the old series.
            ''' </summary>
            Public ReadOnly History As New OddsHistoryStore
            ''' <summary>
            ''' Replaced as a whole list on each successful refresh; GetVenues hands out this list
            ''' itself.
            ''' </summary>
            Public Venues As IReadOnlyList(Of VenueDay) = Array.Empty(Of VenueDay)()
            ''' <summary>
            ''' Place code, title, status text and cancel flag of every venue joined together;
            ''' comparing it decides whether ScheduleUpdated fires.
            ''' </summary>
            Public VenueSignature As String = ""
            Public ReadOnly Races As New Dictionary(Of RaceKey, RaceInfo)
            ''' <summary>
            ''' Races sorted by deadline, place and race number, rebuilt on each refresh; the
            ''' background jobs walk it in this order.
            ''' </summary>
            Public RaceList As IReadOnlyList(Of RaceInfo) = Array.Empty(Of RaceInfo)()
            ''' <summary>
            ''' Deadline, start time and status per race; a difference, or a race seen for the first
            ''' time, raises a Schedule change.
            ''' </summary>
            Public ReadOnly RaceSignatures As New Dictionary(Of RaceKey, String)
            ''' <summary>
            ''' Cars, names, absence and line text per race; a difference raises a Racers change,
            ''' but a first sighting does not.
            ''' </summary>
            Public ReadOnly RacerSignatures As New Dictionary(Of RaceKey, String)
            ''' <summary>
            ''' Keyed by place code; a failed read leaves the previous progress in place.
            ''' </summary>
            Public ReadOnly Progress As New Dictionary(Of Integer, VenueProgress)
            ''' <summary>
            ''' A missing key means the sold types are not known yet; an empty list is never stored,
            ''' so an empty answer leaves the key missing and the request repeats.
            ''' </summary>
            Public ReadOnly Sold As New Dictionary(Of RaceKey, IReadOnlyList(Of BetType))
            ''' <summary>
            ''' Pairs whose odds page reported Final; DueJob never schedules them again for this
            ''' day.
            ''' </summary>
            Public ReadOnly Final As New HashSet(Of (RaceKey, BetType))
            ' Time of the last request per job; a BetType of Nothing is the sold-types request.
            Public ReadOnly Attempted As New Dictionary(Of (RaceKey, BetType?), Date)
            ''' <summary>
            ''' Set by the first refresh that read the venue list, even when some venue reads in it
            ''' failed.
            ''' </summary>
            Public InitialLoadComplete As Boolean

            Public Sub New(day As Date)
                Me.Day = day
            End Sub
        End Class

        Private ReadOnly _source As IKeirinSource
        Private ReadOnly _clock As IClock
        Private ReadOnly _settings As MonitorSettings
        Private ReadOnly _gate As New Object
        ''' <summary>
        ''' Maximum count 1, so any number of Wake calls while the loop is busy collapse into one
        ''' early wake-up.
        ''' </summary>
        Private ReadOnly _wake As New SemaphoreSlim(0, 1)
        ''' <summary>
        ''' A placeholder day so the getters return empty data before the first Start.
        ''' </summary>
        Private _state As New DayState(Date.MinValue)
        Private _cts As CancellationTokenSource
        Private _loop As Task
        Private _focusRace As RaceKey?
        ''' <summary>
        ''' Holds the enum's default value until the screen sets it.
        ''' </summary>
        Private _focusBetType As BetType

        ''' <summary>開催一覧（場の見出し・発売状況）が変わった。</summary>
        Public Event ScheduleUpdated As EventHandler
        Public Event OddsUpdated As EventHandler(Of OddsUpdatedEventArgs)
        Public Event LogMessage As EventHandler(Of MonitorLogEventArgs)

        ''' <param name="settings">監視する場（EnabledVenues）は取得のたびに読み直す。</param>
        Public Sub New(source As IKeirinSource, clock As IClock, settings As MonitorSettings)
            _source = source
            _clock = clock
            _settings = settings
        End Sub

#Region "開始・停止"

        ''' <summary>その日の監視を始める。別の日を監視中なら、その日からやり直す。</summary>
        Public Sub Start(day As Date)
            SyncLock _gate
                ' A call for the day a live loop is already monitoring is ignored, keeping its
                ' loaded data.
                If _loop IsNot Nothing AndAlso Not _loop.IsCompleted AndAlso _state.Day = day.Date Then Return
                ' The old loop may still finish a request, but it writes only to its own DayState,
                ' and Raise and Log drop its events once _state has moved on.
                _cts?.Cancel()
                Dim state As New DayState(day.Date)
                Dim cts As New CancellationTokenSource()
                ' _state is switched before the task starts, so the new loop passes IsCurrent from
                ' its first event.
                _state = state
                _cts = cts
                ' The loop runs on the thread pool, which is why all events arrive off the UI
                ' thread.
                _loop = Task.Run(Function() RunAsync(state, cts.Token))
            End SyncLock
        End Sub

        ''' <summary>監視を止め、ループが終わるのを待つ。読み込んだ内容は次の Start まで残る。</summary>
        Public Async Function StopAsync() As Task
            Dim running As Task
            SyncLock _gate
                _cts?.Cancel()
                running = _loop
            End SyncLock
            ' Awaited outside the lock because the loop takes _gate itself and could not finish
            ' otherwise; cancellation ends RunAsync normally, so only an unexpected fault surfaces
            ' here.
            If running IsNot Nothing Then Await running.ConfigureAwait(False)
        End Function

        Public ReadOnly Property IsRunning As Boolean
            Get
                SyncLock _gate
                    ' Reports False as soon as cancellation is requested, even while the loop is
                    ' still winding down.
                    Return _loop IsNot Nothing AndAlso Not _loop.IsCompleted AndAlso Not _cts.IsCancellationRequested
                End SyncLock
            End Get
        End Property

        ''' <summary>監視している開催日。</summary>
        Public ReadOnly Property RaceDate As Date
            Get
                SyncLock _gate
                    Return _state.Day
                End SyncLock
            End Get
        End Property

        ''' <summary>Start のあと、開催一覧と監視する場の出走表を一通り読んだら True。</summary>
        Public ReadOnly Property IsInitialLoadComplete As Boolean
            Get
                SyncLock _gate
                    Return _state.InitialLoadComplete
                End SyncLock
            End Get
        End Property

#End Region

#Region "注目"

        ''' <summary>画面で選んでいるレース。そのオッズを最優先で取得する。</summary>
        Public Property FocusRace As RaceKey?
            Get
                SyncLock _gate
                    Return _focusRace
                End SyncLock
            End Get
            Set(value As RaceKey?)
                SyncLock _gate
                    _focusRace = value
                End SyncLock
                ' Wakes the loop so the new focus is fetched at once instead of after the idle
                ' wait.
                Wake()
            End Set
        End Property

        ''' <summary>画面で選んでいる券種。</summary>
        Public Property FocusBetType As BetType
            Get
                SyncLock _gate
                    Return _focusBetType
                End SyncLock
            End Get
            Set(value As BetType)
                SyncLock _gate
                    _focusBetType = value
                End SyncLock
                Wake()
            End Set
        End Property

        Private Sub Wake()
            Try
                ' Checking the count keeps the semaphore at one; if two setters pass the check
                ' together, the second Release throws SemaphoreFullException, which is ignored
                ' because one wake is enough.
                If _wake.CurrentCount = 0 Then _wake.Release()
            Catch ex As SemaphoreFullException
            End Try
        End Sub

#End Region

#Region "読み取り"

        ''' <summary>取得したオッズの推移。</summary>
        Public ReadOnly Property History As OddsHistoryStore
            Get
                ' Returns the current day's store; after a Start for another day it must be read
                ' again to see the new one.
                SyncLock _gate
                    Return _state.History
                End SyncLock
            End Get
        End Property

        ''' <summary>その日のすべての開催（監視していない場も）。</summary>
        Public Function GetVenues() As IReadOnlyList(Of VenueDay)
            SyncLock _gate
                Return _state.Venues
            End SyncLock
        End Function

        ''' <summary>監視する場のレース（締切順）。場の選択はいまの設定で絞る。</summary>
        Public Function GetRaces() As IReadOnlyList(Of RaceInfo)
            Dim all As IReadOnlyList(Of RaceInfo)
            SyncLock _gate
                all = _state.RaceList
            End SyncLock
            ' The venue filter uses the settings at each call, so turning a venue off hides its
            ' races at once even though they stay loaded.
            Return all.Where(Function(r) _settings.IsVenueEnabled(r.Key.PlaceCode)).ToList()
        End Function

        ''' <summary>読み込んだレース。知らないレースは Nothing。</summary>
        Public Function GetRace(key As RaceKey) As RaceInfo
            SyncLock _gate
                Dim race As RaceInfo = Nothing
                Return If(_state.Races.TryGetValue(key, race), race, Nothing)
            End SyncLock
        End Function

        ''' <summary>そのレースで発売している券種。まだ分からなければ Nothing。</summary>
        Public Function GetSoldBetTypes(key As RaceKey) As IReadOnlyList(Of BetType)
            SyncLock _gate
                Dim sold As IReadOnlyList(Of BetType) = Nothing
                Return If(_state.Sold.TryGetValue(key, sold), sold, Nothing)
            End SyncLock
        End Function

        ''' <summary>発売が確かめられた券種（GetSoldBetTypes と同じ）。</summary>
        Public Function ConfirmedBets(key As RaceKey) As IReadOnlyList(Of BetType)
            Return GetSoldBetTypes(key)
        End Function

        ''' <summary>発売券種と、いま買えるか。知らないレースは Nothing。</summary>
        Public Function GetBets(key As RaceKey) As RaceBets
            Dim race = GetRace(key)
            If race Is Nothing Then Return Nothing
            ' IsOpen compares with the clock at the time of the call, so a race reads as not open
            ' from its deadline even before the next refresh marks it Closed.
            Return New RaceBets With {
                .SoldBetTypes = GetSoldBetTypes(key),
                .IsOpen = race.Status <> RaceSaleStatus.Cancelled AndAlso race.Deadline > _clock.Now}
        End Function

#End Region

#Region "取得ループ"

        Private Async Function RunAsync(state As DayState, ct As CancellationToken) As Task
            ' MinValue makes the first pass read the schedule before any job.
            Dim nextSchedule = Date.MinValue
            Try
                Do
                    ct.ThrowIfCancellationRequested()
                    If _clock.Now >= nextSchedule Then
                        ' The refresh runs inline, so no odds are fetched while it is in progress.
                        Dim loaded = Await RefreshScheduleAsync(state, ct).ConfigureAwait(False)
                        ' 30 seconds after a successful read, 5 seconds after the venue list could
                        ' not be read; a failed read at 10:00:00 is retried at 10:00:05.
                        nextSchedule = _clock.Now + If(loaded, ScheduleInterval, RetryInterval)
                    End If
                    ' At most one request runs per pass, so the schedule time and the focus are
                    ' checked again between any two requests.
                    Dim job = NextJob(state)
                    If job.HasValue Then
                        Await RunJobAsync(state, job.Value.Item1, job.Value.Item2, ct).ConfigureAwait(False)
                    Else
                        ' Sleeps up to 250 ms and returns early when Wake releases the semaphore;
                        ' cancellation throws here and leaves through the catch below.
                        Await _wake.WaitAsync(IdleMs, ct).ConfigureAwait(False)
                    End If
                Loop
            Catch ex As Exception When ct.IsCancellationRequested
                ' StopAsync or a new Start ends the loop here.
            End Try
        End Function

        ''' <summary>開催一覧、監視する場の発売状況と出走表を読み、場とレースの状態を埋める。</summary>
        ''' <returns>開催一覧を読めたら True。</returns>
        Private Async Function RefreshScheduleAsync(state As DayState, ct As CancellationToken) As Task(Of Boolean)
            ' Nothing from TryGetAsync means the read failed and was logged; the caller then uses
            ' the short retry interval.
            Dim fetched = Await TryGetAsync(state, Function() _source.GetVenuesAsync(state.Day, ct),
                                            $"{state.Day:M/d} の開催一覧", ct).ConfigureAwait(False)
            If fetched Is Nothing Then Return False
            Dim venues = fetched.ToList()
            Dim racesChanged = False
            Dim racersChanged = False
            For Each venue In venues
                Dim pc = venue.PlaceCode
                ' Disabled venues are not read, but races already loaded for them stay in state
                ' and are only filtered out by the readers.
                If Not _settings.IsVenueEnabled(pc) Then Continue For
                ' The progress and race reads fail independently; a failure of one does not stop
                ' the other.
                Dim progress = Await TryGetAsync(state, Function() _source.GetVenueProgressAsync(state.Day, pc, ct),
                                                 $"{venue.Name}の発売状況", ct).ConfigureAwait(False)
                Dim races = Await TryGetAsync(state, Function() _source.GetVenueRacesAsync(state.Day, pc, ct),
                                              $"{venue.Name}の出走表", ct).ConfigureAwait(False)
                SyncLock _gate
                    If progress IsNot Nothing Then state.Progress(pc) = progress
                    ' Without a race list the venue's earlier races are kept as they were;
                    ' Continue For leaves the SyncLock block and releases the lock.
                    If races Is Nothing Then Continue For
                    ' Races the venue no longer lists are dropped.
                    For Each gone In state.Races.Keys.Where(Function(k) k.PlaceCode = pc AndAlso Not races.Any(Function(r) r.Key = k)).ToList()
                        state.Races.Remove(gone)
                        state.RaceSignatures.Remove(gone)
                        racesChanged = True
                    Next
                    For Each race In races
                        ' The newly read RaceInfo replaces the old object; a Cancelled or Closed
                        ' status is put back on it by ApplyStatus below.
                        state.Races(race.Key) = race
                        ' For example "1:NameA:False,2:NameB:True|lineText"; any change in a
                        ' racer, an absence flag or the line text alters it.
                        Dim racers = String.Join(",", race.Racers.Select(Function(r) $"{r.Car}:{r.Name}:{r.Absent}")) & "|" & race.LineText
                        Dim old As String = Nothing
                        If state.RacerSignatures.TryGetValue(race.Key, old) AndAlso old <> racers Then racersChanged = True
                        state.RacerSignatures(race.Key) = racers
                    Next
                End SyncLock
            Next

            Dim now = _clock.Now
            Dim venuesChanged, firstLoad As Boolean
            SyncLock _gate
                ' Status is recomputed for every loaded race, including races of venues not read
                ' this time, using the latest progress known for its place.
                For Each race In state.Races.Values
                    Dim progress As VenueProgress = Nothing
                    state.Progress.TryGetValue(race.Key.PlaceCode, progress)
                    ApplyStatus(race, progress, now)
                    ' The round-trip format makes any change of deadline or start time, down to
                    ' fractions of a second, count as a change.
                    Dim signature = $"{race.Deadline:o}|{race.StartTime:o}|{race.Status}"
                    Dim old As String = Nothing
                    If Not state.RaceSignatures.TryGetValue(race.Key, old) OrElse old <> signature Then racesChanged = True
                    state.RaceSignatures(race.Key) = signature
                Next
                state.RaceList = state.Races.Values.OrderBy(Function(r) r.Deadline).
                    ThenBy(Function(r) r.Key.PlaceCode).ThenBy(Function(r) r.Key.RaceNo).ToList()
                For Each venue In venues
                    Dim progress As VenueProgress = Nothing
                    ' Venues without progress, disabled or never read, keep the title and status
                    ' the source gave them.
                    If state.Progress.TryGetValue(venue.PlaceCode, progress) Then Fill(venue, progress)
                Next
                Dim venueSignature = String.Join(",", venues.Select(Function(v) $"{v.PlaceCode}:{v.Title}:{v.StatusText}:{v.Cancelled}"))
                venuesChanged = venueSignature <> state.VenueSignature
                state.VenueSignature = venueSignature
                state.Venues = venues
                ' True only on the first successful refresh of this DayState, which writes the one
                ' load log line.
                firstLoad = Not state.InitialLoadComplete
                state.InitialLoadComplete = True
            End SyncLock

            ' Events are raised after the lock is released, so a handler can call the getters,
            ' even through another thread, without blocking the loop.
            If venuesChanged AndAlso IsCurrent(state) Then RaiseEvent ScheduleUpdated(Me, EventArgs.Empty)
            If racesChanged Then Raise(state, OddsChangeKind.Schedule)
            If racersChanged Then Raise(state, OddsChangeKind.Racers)
            If firstLoad Then Log(state, MonitorLogLevel.Info, $"{state.Day:M/d} の開催 {venues.Count} 場、{state.RaceList.Count} レースを読み込みました。")
            Return True
        End Function

        ''' <summary>場の発売状況からレースの状態を決める（中止・締切）。</summary>
        Private Shared Sub ApplyStatus(race As RaceInfo, progress As VenueProgress, now As Date)
            ' Cancellation wins over closing; otherwise a race is closed once the clock reaches
            ' its deadline (deadline 10:00, now 10:00 counts) or the venue lists its number among
            ' ended races, and any other status is left as the source set it.
            If progress IsNot Nothing AndAlso progress.Cancelled Then
                race.Status = RaceSaleStatus.Cancelled
                race.StatusText = "中止"
            ElseIf race.Deadline <= now OrElse (progress IsNot Nothing AndAlso progress.EndedRaces.Contains(race.Key.RaceNo)) Then
                race.Status = RaceSaleStatus.Closed
                race.StatusText = "締切"
            End If
        End Sub

        ''' <summary>開催一覧の行に、発売状況から見出し・状態・中止を入れる。</summary>
        Private Shared Sub Fill(venue As VenueDay, progress As VenueProgress)
            ' A null title from the source becomes an empty string.
            venue.Title = If(progress.Title, "")
            ' The status text below is chosen in order: 中止 when cancelled, 本日終了 once ended races
            ' reach RaceCount (12 of 12), 発売中 5R when NowRaceNo is 5, otherwise empty.
            venue.Cancelled = progress.Cancelled
            ' Kept coarse: the screen rebuilds the venue buttons whenever this text changes.
            venue.StatusText =
                If(progress.Cancelled, "中止",
                If(progress.RaceCount > 0 AndAlso progress.EndedRaces.Count >= progress.RaceCount, "本日終了",
                If(progress.NowRaceNo > 0, $"発売中 {progress.NowRaceNo}R", "")))
        End Sub

        ''' <summary>次に取得するもの（レースと券種。券種が Nothing なら発売券種）。なければ Nothing。</summary>
        Private Function NextJob(state As DayState) As (RaceKey, BetType?)?
            ' The clock is read once, so every due check in this pass uses the same instant.
            Dim now = _clock.Now
            SyncLock _gate
                Dim race As RaceInfo = Nothing
                ' The focused race and bet type first, until its odds are final; long past the deadline only until some are read.
                If _focusRace.HasValue AndAlso state.Races.TryGetValue(_focusRace.Value, race) AndAlso
                   race.Status <> RaceSaleStatus.Cancelled AndAlso
                   (now < race.Deadline + FinalWait OrElse state.History.Latest(race.Key, _focusBetType) Is Nothing) Then
                    ' The focus uses the 10-second interval and only its own bet type, and while
                    ' sold types are unknown this yields the sold-types request instead; with
                    ' deadline D the focus race keeps priority until D+60 min, later only while no
                    ' snapshot exists.
                    Dim job = DueJob(state, race.Key, {_focusBetType}, FocusInterval, now)
                    If job.HasValue Then Return job
                End If
                ' Then the upcoming races of the monitored venues, nearest deadline first.
                Dim order = {_focusBetType}.Concat(BetTypeInfo.AllBetTypes).Distinct().ToList()
                For Each r In state.RaceList
                    ' Background work covers only races still on sale at enabled venues; closed,
                    ' cancelled or past-deadline races get no more background requests.
                    If r.Status = RaceSaleStatus.Cancelled OrElse r.Status = RaceSaleStatus.Closed OrElse
                       r.Deadline <= now OrElse Not _settings.IsVenueEnabled(r.Key.PlaceCode) Then Continue For
                    ' RaceList is sorted by deadline, so the nearest race with a due job wins, at
                    ' most one request per job every 60 seconds.
                    Dim job = DueJob(state, r.Key, order, BackgroundInterval, now)
                    If job.HasValue Then Return job
                Next
                ' Nothing here sends the loop into its idle wait.
                Return Nothing
            End SyncLock
        End Function

        ''' <summary>発売券種が分からなければその取得、分かっていれば発売中でまだ確定していない券種のオッズ。</summary>
        Private Shared Function DueJob(state As DayState, key As RaceKey, betTypes As IEnumerable(Of BetType),
                                       interval As TimeSpan, now As Date) As (RaceKey, BetType?)?
            Dim sold As IReadOnlyList(Of BetType) = Nothing
            If Not state.Sold.TryGetValue(key, sold) Then
                ' The sold-types job is keyed with a BetType of Nothing in Attempted; no odds job
                ' is offered for a race until its sold types are known.
                If IsDue(state, (key, Nothing), interval, now) Then Return (key, CType(Nothing, BetType?))
                Return Nothing
            End If
            For Each bt In betTypes
                ' Bet types not sold, already final, or requested within the interval are skipped.
                If sold.Contains(bt) AndAlso Not state.Final.Contains((key, bt)) AndAlso IsDue(state, (key, bt), interval, now) Then
                    Return (key, CType(bt, BetType?))
                End If
            Next
            Return Nothing
        End Function

        Private Shared Function IsDue(state As DayState, job As (RaceKey, BetType?), interval As TimeSpan, now As Date) As Boolean
            Dim last As Date
            ' Measured from the last attempt, not the last success: attempted at 10:00:00 with the
            ' 10-second interval, the job is due again at 10:00:10 whatever the outcome.
            Return Not state.Attempted.TryGetValue(job, last) OrElse now >= last + interval
        End Function

        Private Async Function RunJobAsync(state As DayState, key As RaceKey, bt As BetType?, ct As CancellationToken) As Task
            SyncLock _gate
                ' Recorded before the request, so a failing job waits its interval instead of
                ' being retried on the very next pass.
                state.Attempted((key, bt)) = _clock.Now
            End SyncLock
            If Not bt.HasValue Then
                Dim sold = Await TryGetAsync(state, Function() _source.GetSoldBetTypesAsync(key, ct),
                                             $"{key.DisplayName}の発売券種", ct).ConfigureAwait(False)
                ' An empty answer means the site does not know yet; it is asked again later.
                If sold Is Nothing OrElse sold.Count = 0 Then Return
                SyncLock _gate
                    ' Stored as a list of its own under the lock, so NextJob offers odds jobs for
                    ' this race from its next pass.
                    state.Sold(key) = sold.ToList()
                End SyncLock
                ' Announced as an Odds change so the screen can show which bet types are on sale.
                Raise(state, OddsChangeKind.Odds)
                Return
            End If

            Dim result = Await TryGetAsync(state, Function() _source.GetOddsAsync(key, bt.Value, ct),
                                           $"{key.DisplayName}の{BetTypeInfo.DisplayName(bt.Value)}オッズ", ct).ConfigureAwait(False)
            ' A failed read changes nothing; the job becomes due again after its interval.
            If result Is Nothing Then Return
            Dim changed = False
            For Each snapshot In result.Snapshots
                ' Add sits on the left of OrElse so every snapshot is recorded even after an
                ' earlier one already changed the history.
                changed = state.History.Add(snapshot) OrElse changed
            Next
            Dim focused As Boolean
            SyncLock _gate
                ' A Final page stops further requests for this race and bet type for the rest of
                ' the day.
                If result.State = OddsPageState.Final Then state.Final.Add((key, bt.Value))
                ' Read under the lock because the focus may be changed from another thread during
                ' the request.
                focused = _focusRace.HasValue AndAlso _focusRace.Value = key AndAlso _focusBetType = bt.Value
            End SyncLock
            ' The focused odds are announced after every check, so the screen's last-checked time moves on.
            If changed OrElse (focused AndAlso result.Snapshots.Count > 0) Then Raise(state, OddsChangeKind.Odds)
        End Function

        ''' <summary>取得を1回行う。失敗はログに出して Nothing を返し、ループは続ける。</summary>
        Private Async Function TryGetAsync(Of T As Class)(state As DayState, fetch As Func(Of Task(Of T)), what As String,
                                                         ct As CancellationToken) As Task(Of T)
            ' During cancellation the filter below does not match, so the exception reaches the
            ' catch in RunAsync and ends the loop without a log line.
            Try
                Return Await fetch().ConfigureAwait(False)
            Catch ex As Exception When Not ct.IsCancellationRequested
                ' Network, timeout, parse and IO failures are logged as warnings, anything else as
                ' an error; either way Nothing is returned and the loop goes on.
                Dim expected = TypeOf ex Is HttpRequestException OrElse TypeOf ex Is TimeoutException OrElse
                               TypeOf ex Is KeirinParseException OrElse TypeOf ex Is IOException
                Log(state, If(expected, MonitorLogLevel.Warning, MonitorLogLevel.Error), $"{what}を取得できませんでした: {ex.Message}")
                Return Nothing
            End Try
        End Function

        Private Function IsCurrent(state As DayState) As Boolean
            SyncLock _gate
                ' Reference comparison: only the loop whose DayState is still the one in _state
                ' may raise events.
                Return state Is _state
            End SyncLock
        End Function

        Private Sub Raise(state As DayState, kind As OddsChangeKind)
            ' Events from a loop replaced by a later Start are dropped here.
            If IsCurrent(state) Then RaiseEvent OddsUpdated(Me, New OddsUpdatedEventArgs(kind))
        End Sub

        Private Sub Log(state As DayState, level As MonitorLogLevel, message As String)
            ' Log lines from a replaced loop are dropped the same way.
            If IsCurrent(state) Then RaiseEvent LogMessage(Me, New MonitorLogEventArgs(level, message))
        End Sub

#End Region

    End Class

End Namespace
