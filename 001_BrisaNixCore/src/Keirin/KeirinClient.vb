' Fetches venue lists, venue headers, bet types, odds, race cards, results and racer photos over
' HTTP, parsing each JSON body through Parsed. Every request goes through SendAsync, which caps
' concurrency with a semaphore, spaces request starts by MinInterval, retries up to three times
' and feeds response Date headers to Clock. Lookups resolve in a fixed order: the venue list gives
' a venue key per day and place, the venue header gives a site key per race number, and race-level
' URLs are built from that key. Those keys are cached under _cacheLock. When a keyed fetch fails
' with a parse error or a permanent 4xx, KeyedAsync drops the cached keys for that day and venue
' so the next call rebuilds them.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports BrisaNix.Core.Infrastructure
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Racers
Imports BrisaNix.Core.Results

Namespace Keirin
Public NotInheritable Class KeirinClient
    Implements IDisposable, IKeirinSource, IRacerDataSource, IResultsSource

    Private ReadOnly _http As HttpClient
    ''' <summary>
    ''' Limits how many requests are between acquire and release at once; it is sized in the
    ''' constructor and taken once per attempt in SendAsync.
    ''' </summary>
    Private ReadOnly _inflight As SemaphoreSlim
    Private ReadOnly _spacingLock As New Object()
    ''' <summary>
    ''' Earliest UTC time the next request may start, guarded by _spacingLock; MinValue lets the
    ''' first request start at once.
    ''' </summary>
    Private _nextStartUtc As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Both counters are changed with Interlocked and read with Volatile, so the properties can be
    ''' read from any thread.
    ''' </summary>
    Private _requestCount As Integer
    Private _errorCount As Integer
    ''' <summary>
    ''' Guards all five cache dictionaries below; it is held only for short synchronous lookups and
    ''' updates, never across an await.
    ''' </summary>
    Private ReadOnly _cacheLock As New Object()
    ''' <summary>
    ''' Serializes venue-list fetches; a caller that waits here finds the list the first caller
    ''' stored and skips its own request.
    ''' </summary>
    Private ReadOnly _venueGate As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Keyed by the date part only; holds the UTC fetch time with the list and is reused for
    ''' VenuesCacheTime.
    ''' </summary>
    Private ReadOnly _venues As New Dictionary(Of DateTime, (DateTime, IReadOnlyList(Of VenueListEntry)))()
    ''' <summary>
    ''' Venue key per day and place, filled from the venue list; it has no time limit and goes only
    ''' through ForgetKeys.
    ''' </summary>
    Private ReadOnly _venueKeys As New Dictionary(Of (DateTime, Integer), String)()
    Private ReadOnly _headers As New Dictionary(Of (DateTime, Integer), (DateTime, VenueHeader))()
    ''' <summary>
    ''' Site key per race, filled from each fetched header; like venue keys it leaves only through
    ''' ForgetKeys.
    ''' </summary>
    Private ReadOnly _raceKeys As New Dictionary(Of RaceKey, String)()
    ''' <summary>
    ''' Bet types per race with no time limit; ForgetKeys does not touch this cache.
    ''' </summary>
    Private ReadOnly _sold As New Dictionary(Of RaceKey, IReadOnlyList(Of BetType))()

    Public ReadOnly Property Clock As ServerClock
    ''' <summary>
    ''' Gap between request starts; with 500 ms, three requests queued at the same moment start at
    ''' 0, 0.5 and 1 second.
    ''' </summary>
    Public Property MinInterval As TimeSpan = TimeSpan.FromMilliseconds(500)

    ''' <summary>
    ''' Per-kind caps on dump files for the life of this client: two sample files and ten error
    ''' files.
    ''' </summary>
    Private Const MaxSampleDumps = 2
    Private Const MaxErrorDumps = 10
    Private ReadOnly _dumpCounts As New Dictionary(Of String, Integer)()

    ''' <summary>
    ''' 429 is kept out of the permanent 4xx group in SendAsync and is retried with a longer delay.
    ''' </summary>
    Private Const TooManyRequests As HttpStatusCode = CType(429, HttpStatusCode)

    ''' <summary>
    ''' Venue lists are reused for 30 seconds and headers for 20; after that the next call fetches
    ''' again.
    ''' </summary>
    Private Shared ReadOnly VenuesCacheTime As TimeSpan = TimeSpan.FromSeconds(30)
    Private Shared ReadOnly HeaderCacheTime As TimeSpan = TimeSpan.FromSeconds(20)

    ''' <summary>始発の間隔を空け、同時実行数を絞るための HttpClient（HttpClientHandler）。</summary>
    ''' <param name="clock">サーバーの時刻を記録する時計。</param>
    ''' <param name="maxConcurrency">同時実行数（始発の間隔をあけ同時実行数を制限）。</param>
    ''' <param name="handler">通信ハンドラー（検証用の差し替え）</param>
    Sub New(clock As ServerClock,
            Optional maxConcurrency As Integer = 2,
            Optional handler As HttpMessageHandler = Nothing)
        Me.Clock = clock
        ' Math.Max turns zero or negative values into one slot, so the semaphore always admits at
        ' least one request.
        _inflight = New SemaphoreSlim(Math.Max(1, maxConcurrency), Math.Max(1, maxConcurrency))

        ' ハンドラー（通信設定）の初期化
        If handler Is Nothing Then
            ' The default handler decompresses gzip and deflate bodies and keeps cookies in one
            ' container shared by every request of this client.
            handler = New HttpClientHandler With {
                .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate,
                .UseCookies = True,
                .CookieContainer = New CookieContainer()
            }
        End If

        ' The timeout applies to each attempt; when it fires, HttpClient raises
        ' TaskCanceledException, which SendAsync turns into TimeoutException.
        _http = New HttpClient(handler) With {
            .Timeout = TimeSpan.FromSeconds(20)
        }
        _http.DefaultRequestHeaders.UserAgent.ParseAdd(
            "Mozilla/5.0 (Windows NT 10.0; Win64; x64) BrisaNix/0.1")
        _http.DefaultRequestHeaders.AcceptLanguage.ParseAdd("ja")
    End Sub

    Public ReadOnly Property RequestCount As Integer
        Get
            Return Volatile.Read(_requestCount)
        End Get
    End Property

    Public ReadOnly Property ErrorCount As Integer
        Get
            Return Volatile.Read(_errorCount)
        End Get
    End Property

    ''' <summary>
    ''' A null URL returns a finished null task without any request; photos pass False for syncClock
    ''' so their responses never adjust Clock.
    ''' </summary>
    Public Function GetRacerPhotoAsync(playerCode As String, ct As CancellationToken) As Task(Of Byte()) Implements IRacerDataSource.GetRacerPhotoAsync
        Dim url = KeirinUrls.RacerPhotoUrl(playerCode)
        If url Is Nothing Then
            Return Task.FromResult(Of Byte())(Nothing)
        End If
        Return SendAsync(Of Byte())(Function() New HttpRequestMessage(HttpMethod.Get, url),
                                    Function(c, t) c.ReadAsByteArrayAsync(),
                                    ct, False)
    End Function

    Public Function GetRaceSiteKeyAsync(race As RaceKey, ct As CancellationToken) As Task(Of String)
        Return RaceKeyAsync(race, ct)
    End Function

    ''' <summary>
    ''' Removes the whole day's venue list (all venues, not just this one), plus this venue's key,
    ''' header and race keys, so the next lookup refetches them; ToList takes a snapshot because
    ''' removing entries while enumerating Keys would throw.
    ''' </summary>
    Private Sub ForgetKeys(day As DateTime, placeCode As Integer)
        SyncLock _cacheLock
            _venues.Remove(day)
            _venueKeys.Remove((day, placeCode))
            _headers.Remove((day, placeCode))
            For Each k In _raceKeys.Keys.Where(Function(r) r.RaceDate = day AndAlso r.PlaceCode = placeCode).ToList()
                _raceKeys.Remove(k)
            Next
        End SyncLock
    End Sub

    Public Property DumpDirectory As String
    Public Property DumpSamples As Boolean
    Public Property ResponseSink As Action(Of String, RaceKey?, String)

    ''' <summary>
    ''' Runs the parser and, only on KeirinParseException, writes an error dump and rethrows; on
    ''' success it may write a sample dump and passes the raw JSON to ResponseSink.
    ''' </summary>
    Private Function Parsed(Of T)(kind As String, race As RaceKey?, json As String, parse As Func(Of T)) As T
        Dim result As T
        Try
            result = parse()
        Catch ex As KeirinParseException
            Dump(kind, race, json, True)
            Throw
        End Try
        If DumpSamples Then
            Dump(kind, race, json, False)
        End If
        ' The sink is copied to a local so it cannot become Nothing between the check and the
        ' call; only IO and access errors from it are swallowed, and any other exception reaches
        ' the caller after a good parse.
        Dim sink = ResponseSink
        If sink IsNot Nothing Then
            Try
                sink(kind, race, json)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Nothing is written when DumpDirectory is empty or the body is null.
    ''' </summary>
    Private Sub Dump(kind As String, race As RaceKey?, json As String, isError As Boolean)
        Dim dumpDir = DumpDirectory
        If String.IsNullOrEmpty(dumpDir) OrElse json Is Nothing Then
            Return
        End If
        Dim key = kind & If(isError, "_error", "")
        ' The count is reserved under the lock before writing, so concurrent failures cannot pass
        ' the cap; a write that then fails still uses up its slot.
        SyncLock _dumpCounts
            Dim count As Integer = 0
            _dumpCounts.TryGetValue(key, count)
            If count >= If(isError, MaxErrorDumps, MaxSampleDumps) Then
                Return
            End If
            _dumpCounts(key) = count + 1
        End SyncLock
        Try
            Directory.CreateDirectory(dumpDir)
            ' Name is local time, the key and, when a race is given, its text; a venue-list parse
            ' failure gives a name ending in _venues_error.json.
            Dim fileName = String.Format("{0:yyyyMMdd_HHmmss_fff}_{1}{2}.json",
                                         DateTime.Now, key,
                                         If(race.HasValue, "_" & race.Value.ToString(), ""))
            File.WriteAllText(Path.Combine(dumpDir, fileName), json, New UTF8Encoding(False))
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
        End Try
    End Sub

    Public Function GetStringAsync(url As String, ct As CancellationToken) As Task(Of String)
        ' A factory is passed because an HttpRequestMessage cannot be sent twice, so each retry
        ' builds a new request with the same headers.
        Return SendAsync(Of String)(Function()
                                        Dim request As New HttpRequestMessage(HttpMethod.Get, url)
                                        request.Headers.Accept.ParseAdd("application/json, text/javascript, */*;q=0.01")
                                        request.Headers.TryAddWithoutValidation("X-Requested-With", "XMLHttpRequest")
                                        request.Headers.Referrer = New Uri(KeirinUrls.RacePage)
                                        Return request
                                    End Function,
                                    Function(c, t) c.ReadAsStringAsync(),
                                    ct, True)
    End Function

    ''' <summary>
    ''' Cuts the URL at "&amp;encp=" for error messages; an index of 0 or -1 returns the URL
    ''' unchanged.
    ''' </summary>
    Private Shared Function ShortUrl(url As String) As String
        Dim index = url.IndexOf("&encp=", StringComparison.Ordinal)
        If index <= 0 Then
            Return url
        End If
        Return url.Substring(0, index)
    End Function

    ' 始発の枠を予約し、始発まで待つ時間を返す
    Private Function ReserveStart() As TimeSpan
        ' Example with MinInterval 500 ms: if _nextStartUtc is now+200 ms, startAt is now+200, the
        ' next slot becomes now+700 and the wait is 200 ms; if _nextStartUtc is already past, the
        ' wait is zero.
        Dim wait As TimeSpan
        SyncLock _spacingLock
            Dim now = DateTime.UtcNow
            ' 既に前の要求の間隔が空いていれば、開始時刻を現在にする
            Dim startAt = If(_nextStartUtc > now, _nextStartUtc, now)
            ' 予約した枠の後が次の始発時刻になる
            _nextStartUtc = startAt + MinInterval
            wait = startAt - now  ' 始発までの時間
        End SyncLock
        Return wait
    End Function

    ' 過負荷などでスタートを遅らせたい時、遅らせる
    Private Sub PushBackStarts(backoff As TimeSpan)
        ' Only moves the next start later, never earlier; starts already reserved keep their
        ' times, and only later reservations are delayed.
        SyncLock _spacingLock
            Dim resumeAt = DateTime.UtcNow + backoff
            If resumeAt > _nextStartUtc Then
                _nextStartUtc = resumeAt
            End If
        End SyncLock
    End Sub

#Region "リソース管理"

    ''' <summary>
    ''' Disposes the HttpClient, which also disposes the handler given to its constructor.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _http.Dispose()
        _inflight.Dispose()
        _venueGate.Dispose()
    End Sub

#End Region

    ''' <summary>再試行しても結果が変わらない HTTP エラー。</summary>
    ''' <param name="message">エラーメッセージ。</param>
    Private NotInheritable Class PermanentHttpException
        Inherits HttpRequestException

        ''' <summary>
        ''' SendAsync throws this for 4xx codes other than 429; its catch filter lets it pass
        ''' without retry, and KeyedAsync clears the venue's keys when it sees it.
        ''' </summary>
        Public Sub New(message As String, status As HttpStatusCode)
            MyBase.New(message)
            Me.StatusCode = status
        End Sub

        Public ReadOnly Property StatusCode As HttpStatusCode
    End Class

    Public Async Function GetVenuesAsync(raceDate As DateTime, ct As CancellationToken) As Task(Of IReadOnlyList(Of VenueDay)) Implements IKeirinSource.GetVenuesAsync
        Dim entries = Await GetVenueEntriesAsync(raceDate, ct).ConfigureAwait(False)
        Return entries.Select(Function(e) e.Venue).ToList()
    End Function

    ''' <summary>
    ''' Takes the gate first and then checks the cache, so callers queued behind a fetch reuse its
    ''' result; on failure nothing is cached and Finally still frees the gate.
    ''' </summary>
    Private Async Function GetVenueEntriesAsync(raceDate As DateTime, ct As CancellationToken) As Task(Of IReadOnlyList(Of VenueListEntry))
        Dim day = raceDate.Date
        Await _venueGate.WaitAsync(ct).ConfigureAwait(False)
        Try
            SyncLock _cacheLock
                Dim cached As (DateTime, IReadOnlyList(Of VenueListEntry)) = Nothing
                If _venues.TryGetValue(day, cached) AndAlso DateTime.UtcNow - cached.Item1 < VenuesCacheTime Then
                    Return cached.Item2
                End If
            End SyncLock
            Dim json = Await GetStringAsync(KeirinUrls.VenuesUrl(day), ct).ConfigureAwait(False)
            Dim list = Parsed(Of IReadOnlyList(Of VenueListEntry))("venues", Nothing, json,
                                                                   Function() KeirinParsers.ParseVenues(json, day))
            SyncLock _cacheLock
                _venues(day) = (DateTime.UtcNow, list)
                ' Every entry records its venue key; if a place code appears twice, the later
                ' entry's key wins.
                For Each entry In list
                    _venueKeys((day, entry.Venue.PlaceCode)) = entry.Key
                Next
            End SyncLock
            Return list
        Finally
            _venueGate.Release()
        End Try
    End Function

    Public Async Function GetVenueRacesAsync(raceDate As DateTime, placeCode As Integer, ct As CancellationToken) As Task(Of IReadOnlyList(Of RaceInfo)) Implements IKeirinSource.GetVenueRacesAsync
        Dim day = raceDate.Date
        ' The venue key is resolved outside KeyedAsync, so a venue missing from the list raises
        ' KeirinParseException without clearing any cache.
        Dim venueKey = Await VenueKeyAsync(day, placeCode, ct).ConfigureAwait(False)
        Return Await KeyedAsync(Of IReadOnlyList(Of RaceInfo))(day, placeCode,
            Async Function()
                Dim json = Await GetStringAsync(KeirinUrls.VenueRacesUrl(venueKey), ct).ConfigureAwait(False)
                ' Race number 0 only labels the dump file and sink call for this venue-level
                ' response.
                Return Parsed(Of IReadOnlyList(Of RaceInfo))("races", New RaceKey(day, placeCode, 0), json,
                                                             Function() KeirinParsers.ParseVenueRaces(json, day, placeCode))
            End Function).ConfigureAwait(False)
    End Function

    Public Async Function GetVenueProgressAsync(raceDate As DateTime, placeCode As Integer, ct As CancellationToken) As Task(Of VenueProgress) Implements IKeirinSource.GetVenueProgressAsync
        Dim header = Await GetHeaderAsync(raceDate.Date, placeCode, ct).ConfigureAwait(False)
        Return header.Progress
    End Function

    ''' <summary>
    ''' No gate here, so two callers that both miss the 20-second cache may each fetch the header.
    ''' </summary>
    Private Async Function GetHeaderAsync(day As DateTime, placeCode As Integer, ct As CancellationToken) As Task(Of VenueHeader)
        SyncLock _cacheLock
            Dim cached As (DateTime, VenueHeader) = Nothing
            If _headers.TryGetValue((day, placeCode), cached) AndAlso DateTime.UtcNow - cached.Item1 < HeaderCacheTime Then
                Return cached.Item2
            End If
        End SyncLock
        Dim venueKey = Await VenueKeyAsync(day, placeCode, ct).ConfigureAwait(False)
        Dim header = Await KeyedAsync(Of VenueHeader)(day, placeCode,
            Async Function()
                Dim json = Await GetStringAsync(KeirinUrls.VenueHeaderUrl(venueKey), ct).ConfigureAwait(False)
                Return Parsed(Of VenueHeader)("header", New RaceKey(day, placeCode, 0), json,
                                              Function() KeirinParsers.ParseVenueHeader(json, day, placeCode))
            End Function).ConfigureAwait(False)
        SyncLock _cacheLock
            _headers((day, placeCode)) = (DateTime.UtcNow, header)
            ' Race keys are added or overwritten but never cleared first, so a race number that
            ' drops out of a newer header keeps its old key until ForgetKeys.
            For Each pair In header.RaceKeys
                _raceKeys(New RaceKey(day, placeCode, pair.Key)) = pair.Value
            Next
        End SyncLock
        Return header
    End Function

    ''' <summary>
    ''' Only a non-empty list is cached, and then for good; an empty result is fetched again on
    ''' every call.
    ''' </summary>
    Public Async Function GetSoldBetTypesAsync(race As RaceKey, ct As CancellationToken) As Task(Of IReadOnlyList(Of BetType)) Implements IKeirinSource.GetSoldBetTypesAsync
        SyncLock _cacheLock
            Dim cached As IReadOnlyList(Of BetType) = Nothing
            If _sold.TryGetValue(race, cached) Then
                Return cached
            End If
        End SyncLock
        Dim raceSiteKey = Await RaceKeyAsync(race, ct).ConfigureAwait(False)
        Dim types = Await KeyedAsync(Of IReadOnlyList(Of BetType))(race.RaceDate, race.PlaceCode,
            Async Function()
                Dim json = Await GetStringAsync(KeirinUrls.SoldBetTypesUrl(raceSiteKey), ct).ConfigureAwait(False)
                Return Parsed(Of IReadOnlyList(Of BetType))("sold", race, json,
                                                            Function() KeirinParsers.ParseSoldBetTypes(json))
            End Function).ConfigureAwait(False)
        If types.Count > 0 Then
            SyncLock _cacheLock
                _sold(race) = types
            End SyncLock
        End If
        Return types
    End Function

    ''' <summary>
    ''' Odds are never cached; Clock.Now is read when the parser runs and passed in as the
    ''' timestamp.
    ''' </summary>
    Public Async Function GetOddsAsync(race As RaceKey, bt As BetType, ct As CancellationToken) As Task(Of OddsFetchResult) Implements IKeirinSource.GetOddsAsync
        Dim raceSiteKey = Await RaceKeyAsync(race, ct).ConfigureAwait(False)
        Return Await KeyedAsync(Of OddsFetchResult)(race.RaceDate, race.PlaceCode,
            Async Function()
                Dim json = Await GetStringAsync(KeirinUrls.OddsUrl(raceSiteKey, bt), ct).ConfigureAwait(False)
                Return Parsed(Of OddsFetchResult)("odds_" & bt.ToString(), race, json,
                                                  Function() KeirinParsers.ParseOdds(json, race, bt, Clock.Now))
            End Function).ConfigureAwait(False)
    End Function

    Public Async Function GetRaceCardAsync(race As RaceKey, ct As CancellationToken) As Task(Of IReadOnlyList(Of RacerEntry)) Implements IRacerDataSource.GetRaceCardAsync
        Dim raceSiteKey = Await RaceKeyAsync(race, ct).ConfigureAwait(False)
        Return Await KeyedAsync(Of IReadOnlyList(Of RacerEntry))(race.RaceDate, race.PlaceCode,
            Async Function()
                Dim json = Await GetStringAsync(KeirinUrls.RaceCardUrl(raceSiteKey), ct).ConfigureAwait(False)
                Return Parsed(Of IReadOnlyList(Of RacerEntry))("card", race, json,
                                                               Function() KeirinParsers.ParseRaceCard(json))
            End Function).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Lists the refund races of each venue that reports results, building RaceResult values that
    ''' carry only date, place and race number.
    ''' </summary>
    Public Async Function GetFinishedRacesAsync(raceDate As DateTime, ct As CancellationToken) As Task(Of IReadOnlyList(Of RaceResult)) Implements IResultsSource.GetFinishedRacesAsync
        Dim day = raceDate.Date
        Dim results As New List(Of RaceResult)()
        Dim entries = Await GetVenueEntriesAsync(day, ct).ConfigureAwait(False)
        Dim lastError As Exception = Nothing
        For Each entry In entries
            If Not entry.HasResults Then
                Continue For
            End If
            Dim header As VenueHeader
            ' Per-venue failures of these three kinds are skipped so one bad venue does not hide
            ' the others; cancellation and other errors still propagate.
            Try
                header = Await GetHeaderAsync(day, entry.Venue.PlaceCode, ct).ConfigureAwait(False)
            Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is KeirinParseException OrElse TypeOf ex Is TimeoutException
                lastError = ex
                Continue For
            End Try
            ' Races go in ascending order within a venue, and venues follow the venue list order.
            For Each raceNo In header.Progress.RefundRaces.OrderBy(Function(x) x)
                results.Add(New RaceResult With {.RaceDate = day, .PlaceCode = entry.Venue.PlaceCode, .RaceNo = raceNo})
            Next
        Next
        ' The last failure is thrown only when nothing was collected; with three venues, two
        ' failing and one giving races 1 to 3, three results return without an error.
        If results.Count = 0 AndAlso lastError IsNot Nothing Then
            Throw lastError
        End If
        Return results
    End Function

    Public Async Function GetRaceResultAsync(race As RaceKey, ct As CancellationToken) As Task(Of RaceResult) Implements IResultsSource.GetRaceResultAsync
        Dim raceSiteKey = Await RaceKeyAsync(race, ct).ConfigureAwait(False)
        Return Await KeyedAsync(Of RaceResult)(race.RaceDate, race.PlaceCode,
            Async Function()
                Dim json = Await GetStringAsync(KeirinUrls.RaceResultUrl(raceSiteKey), ct).ConfigureAwait(False)
                Return Parsed(Of RaceResult)("result", race, json,
                                             Function() KeirinParsers.ParseRaceResult(json, race))
            End Function).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Checks the cache, then loads the venue list (which may itself come from the 30-second cache)
    ''' and checks again before reporting the venue as absent.
    ''' </summary>
    Private Async Function VenueKeyAsync(day As DateTime, placeCode As Integer, ct As CancellationToken) As Task(Of String)
        SyncLock _cacheLock
            Dim key As String = Nothing
            If _venueKeys.TryGetValue((day, placeCode), key) Then
                Return key
            End If
        End SyncLock
        Await GetVenueEntriesAsync(day, ct).ConfigureAwait(False)
        SyncLock _cacheLock
            Dim key As String = Nothing
            If _venueKeys.TryGetValue((day, placeCode), key) Then
                Return key
            End If
        End SyncLock
        Throw New KeirinParseException(String.Format("{0:M/d} の{1}は、開催情報にありません。", day, VenueCatalog.VenueName(placeCode)))
    End Function

    Private Async Function RaceKeyAsync(race As RaceKey, ct As CancellationToken) As Task(Of String)
        SyncLock _cacheLock
            Dim key As String = Nothing
            If _raceKeys.TryGetValue(race, key) Then
                Return key
            End If
        End SyncLock
        ' Reads the key from the header just returned rather than from _raceKeys, giving the same
        ' answer once GetHeaderAsync has stored it.
        Dim header = Await GetHeaderAsync(race.RaceDate, race.PlaceCode, ct).ConfigureAwait(False)
        Dim siteKey As String = Nothing
        If header.RaceKeys.TryGetValue(race.RaceNo, siteKey) Then
            Return siteKey
        End If
        Throw New KeirinParseException(String.Format("{0} は、公式サイトのレース一覧にありません。", race.DisplayName))
    End Function

    ''' <summary>
    ''' Only parse errors and permanent HTTP errors clear keys; timeouts, 5xx and 429 keep them so a
    ''' transient fault does not force the venue list and header to be fetched again.
    ''' </summary>
    Private Async Function KeyedAsync(Of T)(day As DateTime, placeCode As Integer, fetch As Func(Of Task(Of T))) As Task(Of T)
        Try
            Return Await fetch().ConfigureAwait(False)
        Catch ex As Exception When TypeOf ex Is KeirinParseException OrElse TypeOf ex Is PermanentHttpException
            ForgetKeys(day, placeCode)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Makes up to three attempts; a failed attempt adds to _errorCount and, before the next one,
    ''' waits 1 or 2 seconds after network errors or 5 and 10 seconds after 429 or 5xx.
    ''' </summary>
    Private Async Function SendAsync(Of T)(makeRequest As Func(Of HttpRequestMessage),
                                          read As Func(Of HttpContent, CancellationToken, Task(Of T)),
                                          ct As CancellationToken,
                                          Optional syncClock As Boolean = True) As Task(Of T)
        Dim lastError As Exception = Nothing
        Dim url = ""
        For attempt = 1 To 3
            Dim retryDelay = TimeSpan.FromSeconds(attempt)
            ' The slot is held through the spacing wait and the request but freed in Finally
            ' before the retry delay, so backoff does not block other requests.
            Await _inflight.WaitAsync(ct).ConfigureAwait(False)
            Try
                Dim wait = ReserveStart()
                If wait > TimeSpan.Zero Then
                    Await Task.Delay(wait, ct).ConfigureAwait(False)
                End If
                ' Counts every attempt, retries included.
                Interlocked.Increment(_requestCount)
                Dim sentAt = DateTime.UtcNow
                Using request = makeRequest()
                    url = request.RequestUri.ToString()
                    Using response = Await _http.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, ct).ConfigureAwait(False)
                        If syncClock Then
                            ' A response with an Age header came from a cache, so its Date is not
                            ' current and is not passed to Clock.
                            If Not response.Headers.Age.HasValue Then
                                Clock.Observe(response.Headers.Date, sentAt, DateTime.UtcNow)
                            End If
                        End If
                        ' 4xx other than 429 is final: it skips the retry loop and the error count
                        ' below, and 404 is not counted at all.
                        If CInt(response.StatusCode) >= 400 AndAlso CInt(response.StatusCode) < 500 AndAlso response.StatusCode <> TooManyRequests Then
                            If response.StatusCode <> HttpStatusCode.NotFound Then
                                Interlocked.Increment(_errorCount)
                            End If
                            Throw New PermanentHttpException(String.Format("取得に失敗しました: {0}（HTTP {1}）", ShortUrl(url), CInt(response.StatusCode)), response.StatusCode)
                        End If
                        If response.StatusCode = TooManyRequests OrElse CInt(response.StatusCode) >= 500 Then
                            ' 429 and 5xx push back the start of every later request by the same
                            ' delay, 5 seconds after the first attempt and 10 after the second.
                            retryDelay = TimeSpan.FromSeconds(5 * attempt)
                            PushBackStarts(retryDelay)
                            Throw New HttpRequestException(String.Format("HTTP {0}", CInt(response.StatusCode)))
                        End If
                        ' Any other non-2xx code, such as 3xx, raises HttpRequestException here
                        ' and is retried.
                        response.EnsureSuccessStatusCode()
                        ' The body is read inside the Using blocks because ResponseHeadersRead
                        ' leaves it unread until now; a failure while reading is caught and
                        ' retried like any other transient error.
                        Return Await read(response.Content, ct).ConfigureAwait(False)
                    End Using
                End Using
            Catch ex As HttpRequestException When Not TypeOf ex Is PermanentHttpException
                lastError = ex
            Catch ex As TaskCanceledException When Not ct.IsCancellationRequested
                lastError = New TimeoutException(String.Format("タイムアウト: {0}", ShortUrl(url)), ex)
            Finally
                _inflight.Release()
            End Try
            ' Reached only after one of the two catches above, so each transient failure is
            ' counted once.
            Interlocked.Increment(_errorCount)
            If attempt < 3 Then
                Await Task.Delay(retryDelay, ct).ConfigureAwait(False)
            End If
        Next
        ' The final error wraps the last failure and names the URL through ShortUrl.
        Throw New HttpRequestException(String.Format("取得に失敗しました: {0}（{1}）", ShortUrl(url), lastError?.Message), lastError)
    End Function

End Class
End Namespace
