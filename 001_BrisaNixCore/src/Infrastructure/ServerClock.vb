' Derives Now from Date.UtcNow plus a measured server offset plus a fixed nine-hour JST shift.
' Observe turns each server Date reading into a (latency, offset) sample, keeps the latest twenty,
' and adopts the offset of the lowest-latency one. Until the first accepted sample, Offset is zero
' and IsSynced is False; both are read and written under one lock.
Namespace Infrastructure

    ''' <summary>
    ''' Production IClock: corrects for local/server clock drift using the
    ''' server's Date observations. The offset is the minimum-latency sample
    ''' over a rolling window so one slow response doesn't yank it around.
    ''' </summary>
    Public NotInheritable Class ServerClock

        Implements IClock

        Private Shared ReadOnly Jst As TimeSpan = TimeSpan.FromHours(9)

        Private Const MaxSamples As Integer = 20

        Private ReadOnly _lock As New Object()

        ' (latency, offset) pairs.
        Private ReadOnly _samples As New Queue(Of (Latency As TimeSpan, Offset As TimeSpan))()

        Private _offset As TimeSpan = TimeSpan.Zero

        Private _synced As Boolean

        Public ReadOnly Property Offset As TimeSpan

            Get

                SyncLock _lock

                    Return _offset

                End SyncLock

            End Get

        End Property

        Public ReadOnly Property IsSynced As Boolean

            Get

                SyncLock _lock

                    Return _synced

                End SyncLock

            End Get

        End Property

        Public ReadOnly Property Now As Date Implements IClock.Now

            Get

                ' Offset is read once through the locked property; for example, a server 2 s ahead
                ' gives UTC + 2 s + 9 h.
                Dim offsetNow As Date = Date.UtcNow + Offset + Jst

                Return Date.SpecifyKind(offsetNow, DateTimeKind.Unspecified)

            End Get

        End Property


        ''' <summary>Record one server-time observation.</summary>
        Public Sub Observe(
            serverDate As DateTimeOffset?,
            sentUtc As Date,
            headersReceivedUtc As Date)

            If serverDate Is Nothing Then Return

            Dim latency As TimeSpan = headersReceivedUtc - sentUtc

            ' Drop anything pathological.
            If latency < TimeSpan.Zero OrElse latency > TimeSpan.FromSeconds(30) Then

                Return

            End If

            ' The HTTP Date header has whole-second precision, so adding 500 ms centres the
            ' estimate within that second.
            Dim serverUtc As Date = serverDate.Value.UtcDateTime.AddMilliseconds(500)
            ' A positive value means the server is ahead; for example, a header of 10:00:05 (+0.5
            ' s) received at 10:00:04.2 local gives +1.3 s.
            Dim sampleOffset As TimeSpan = serverUtc - headersReceivedUtc

            SyncLock _lock

                _samples.Enqueue((latency, sampleOffset))

                While _samples.Count > MaxSamples

                    _samples.Dequeue()

                End While

                ' OrderBy is stable, so among equal latencies the oldest sample wins; once the
                ' fastest sample is evicted, the offset can jump.
                _offset = _samples.OrderBy(Function(s) s.Latency).First().Offset

                _synced = True

            End SyncLock

        End Sub

    End Class

End Namespace
