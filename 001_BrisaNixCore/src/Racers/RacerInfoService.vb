Imports System.IO
Imports System.Threading
Imports BrisaNix.Core.Models

Namespace Racers

    ''' <summary>
    ''' 出走表（選手の成績など）と選手写真を、要求されたときにバックグラウンドで取得して持っておく。
    ''' 写真は一度だけ取得し、写真フォルダに保存して次回からはそこから読む。イベントは UI 以外のスレッドから起きる。
    ''' </summary>
    Public NotInheritable Class RacerInfoService

        ''' <summary>
        ''' Source of both the race cards and the racer photos; every fetch through it runs on a
        ''' pool thread started by Request.
        ''' </summary>
        Private ReadOnly _source As IRacerDataSource
        Private ReadOnly _photoDirectory As String
        ''' <summary>
        ''' Guards all four collections below; events are always raised after the lock is released.
        ''' </summary>
        Private ReadOnly _gate As New Object
        ''' <summary>
        ''' Holds only cards that came back non-Nothing; once a race is here, Request never fetches
        ''' it again.
        ''' </summary>
        Private ReadOnly _cards As New Dictionary(Of RaceKey, IReadOnlyList(Of RacerEntry))
        ''' <summary>
        ''' Races whose card download is in flight; together with _cards this keeps each race to at
        ''' most one download at a time.
        ''' </summary>
        Private ReadOnly _cardsLoading As New HashSet(Of RaceKey)
        ''' <summary>
        ''' Photo bytes by player code, filled either from the photo folder by GetPhoto or from a
        ''' download.
        ''' </summary>
        Private ReadOnly _photos As New Dictionary(Of String, Byte())
        ' Codes already asked for (or being asked for) in this run; a failed download is forgotten so it is tried again.
        Private ReadOnly _photosAsked As New HashSet(Of String)

        ''' <summary>出走表か写真が届いた。</summary>
        Public Event Updated As EventHandler
        ''' <summary>出走表を取得できなかった（引数は理由）。</summary>
        Public Event LoadFailed As EventHandler(Of String)

        Public Sub New(source As IRacerDataSource, photoDirectory As String)
            _source = source
            _photoDirectory = photoDirectory
        End Sub

        ''' <summary>写真も取得するか（False なら出走表だけ）。</summary>
        Public Property PhotosEnabled As Boolean

        ''' <summary>レースの出走表と、指定した選手の写真を取得する（すぐ戻る）。</summary>
        Public Sub Request(race As RaceKey, playerCodes As IEnumerable(Of String))
            Dim loadCard As Boolean
            Dim photoCodes As New List(Of String)
            SyncLock _gate
                ' AndAlso means Add is tried only for a race not yet cached, and Add returns False
                ' if a load is already running, so a second Request for the same race starts
                ' nothing.
                loadCard = Not _cards.ContainsKey(race) AndAlso _cardsLoading.Add(race)
                If PhotosEnabled Then
                    ' Empty codes and repeats are dropped; while PhotosEnabled is False no code is
                    ' marked as asked, so turning it on later still fetches them.
                    For Each code In playerCodes.Where(Function(c) Not String.IsNullOrEmpty(c)).Distinct()
                        If Not _photos.ContainsKey(code) AndAlso _photosAsked.Add(code) Then photoCodes.Add(code)
                    Next
                End If
            End SyncLock
            ' The downloads start after the lock is released and are not awaited, so Request
            ' returns at once and results arrive only through Updated or LoadFailed.
            If loadCard Then Task.Run(Function() LoadCardAsync(race))
            If photoCodes.Count > 0 Then Task.Run(Function() LoadPhotosAsync(photoCodes))
        End Sub

        ''' <summary>取得済みの出走表。まだなければ Nothing。</summary>
        Public Function GetRaceCard(race As RaceKey) As IReadOnlyList(Of RacerEntry)
            SyncLock _gate
                Dim card As IReadOnlyList(Of RacerEntry) = Nothing
                Return If(_cards.TryGetValue(race, card), card, Nothing)
            End SyncLock
        End Function

        ''' <summary>選手写真（メモリか写真フォルダから）。まだなければ Nothing。</summary>
        Public Function GetPhoto(playerCode As String) As Byte()
            ' An empty code is never looked up in memory or on disk.
            If String.IsNullOrEmpty(playerCode) Then Return Nothing
            SyncLock _gate
                Dim bytes As Byte() = Nothing
                If _photos.TryGetValue(playerCode, bytes) Then Return bytes
            End SyncLock
            ' The disk read happens outside the lock so other callers are not held up; two callers
            ' may both read the file, and the later one's store replaces the earlier.
            Dim file = PhotoPath(playerCode)
            If Not IO.File.Exists(file) Then Return Nothing
            Try
                Dim bytes = IO.File.ReadAllBytes(file)
                SyncLock _gate
                    _photos(playerCode) = bytes
                End SyncLock
                Return bytes
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Return Nothing
            End Try
        End Function

        Private Function PhotoPath(playerCode As String) As String
            ' The code is used as the file name as it stands, with ".jpg" appended.
            Return Path.Combine(_photoDirectory, playerCode & ".jpg")
        End Function

        Private Async Function LoadCardAsync(race As RaceKey) As Task
            Try
                ' No cancellation is passed, so the download always runs until it ends or throws.
                Dim card = Await _source.GetRaceCardAsync(race, CancellationToken.None).ConfigureAwait(False)
                SyncLock _gate
                    ' A Nothing card is not cached but the loading mark is still cleared, so a
                    ' later Request tries again; Updated is raised either way.
                    If card IsNot Nothing Then _cards(race) = card
                    _cardsLoading.Remove(race)
                End SyncLock
                RaiseEvent Updated(Me, EventArgs.Empty)
            Catch ex As Exception
                ' Not kept as loaded, so the next Request for the race tries again.
                SyncLock _gate
                    _cardsLoading.Remove(race)
                End SyncLock
                ' The reason text is the race's display name followed by the exception message.
                RaiseEvent LoadFailed(Me, $"{race.DisplayName}: {ex.Message}")
            End Try
        End Function

        Private Async Function LoadPhotosAsync(playerCodes As List(Of String)) As Task
            ' Photos are fetched one after another on this single task, not in parallel.
            For Each code In playerCodes
                ' A photo saved by an earlier run is read from the folder instead of the site.
                If GetPhoto(code) IsNot Nothing Then
                    ' Updated is raised for each photo found, so listeners may see several events
                    ' per Request.
                    RaiseEvent Updated(Me, EventArgs.Empty)
                    Continue For
                End If
                Try
                    Dim bytes = Await _source.GetRacerPhotoAsync(code, CancellationToken.None).ConfigureAwait(False)
                    ' A racer without a photo is not asked for again in this run.
                    If bytes Is Nothing OrElse bytes.Length = 0 Then Continue For
                    SyncLock _gate
                        ' Stored in memory before saving, so GetPhoto returns it even if the
                        ' folder write below fails.
                        _photos(code) = bytes
                    End SyncLock
                    Try
                        Directory.CreateDirectory(_photoDirectory)
                        IO.File.WriteAllBytes(PhotoPath(code), bytes)
                    Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                        ' Kept in memory only; the next run downloads it again.
                    End Try
                    RaiseEvent Updated(Me, EventArgs.Empty)
                Catch ex As Exception
                    SyncLock _gate
                        ' Only a thrown download is forgotten; the code is removed from the asked
                        ' set so the next Request includes it again.
                        _photosAsked.Remove(code)
                    End SyncLock
                End Try
            Next
        End Function

    End Class

End Namespace
