Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Racers

''' <summary>The test's own race data: one card, a photo for c1 only, and a count of each request.</summary>
Friend NotInheritable Class FakeRacerData
    Implements IRacerDataSource

    ''' <summary>
    ''' Counts requests per key, "card" for race cards and the player code for photos; concurrent
    ''' because the service fetches off the test thread while the test reads the counts.
    ''' </summary>
    Public ReadOnly Asked As New ConcurrentDictionary(Of String, Integer)
    ''' <summary>
    ''' When set, every card request throws an HTTP error.
    ''' </summary>
    Public CardFails As Boolean

    Public Function GetRaceCardAsync(race As RaceKey, ct As CancellationToken) As Task(Of IReadOnlyList(Of RacerEntry)) Implements IRacerDataSource.GetRaceCardAsync
        Asked.AddOrUpdate("card", 1, Function(k, n) n + 1)
        If CardFails Then Throw New Net.Http.HttpRequestException("HTTP 500")
        Return Task.FromResult(Of IReadOnlyList(Of RacerEntry))({New RacerEntry With {.Car = 1, .Name = "山田", .PlayerCode = "c1"}})
    End Function

    Public Function GetRacerPhotoAsync(playerCode As String, ct As CancellationToken) As Task(Of Byte()) Implements IRacerDataSource.GetRacerPhotoAsync
        Asked.AddOrUpdate(playerCode, 1, Function(k, n) n + 1)
        ' Only c1 has a photo; any other code gets Nothing.
        Return Task.FromResult(If(playerCode = "c1", New Byte() {1, 2, 3}, Nothing))
    End Function

    ''' <summary>
    ''' Zero for anything never requested.
    ''' </summary>
    Public Function Count(what As String) As Integer
        Dim n As Integer
        Return If(Asked.TryGetValue(what, n), n, 0)
    End Function
End Class

Public Class RacerInfoServiceTests
    Implements IDisposable

    Private Shared ReadOnly Race As New RaceKey(New Date(2026, 12, 15), 22, 1)
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "brisanix-photos-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Shared by both services within a test, so its counts cover both.
    ''' </summary>
    Private ReadOnly _data As New FakeRacerData

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub

    <Fact>
    Public Sub CardAndPhotosAreFetchedOnceAndPhotosKeptInTheFolder()
        ' Photos are downloaded only when PhotosEnabled is set.
        Dim service As New RacerInfoService(_data, _dir) With {.PhotosEnabled = True}
        Dim updates = 0
        AddHandler service.Updated, Sub(s, e) Interlocked.Increment(updates)
        ' Nothing is loaded before Request.
        Assert.Null(service.GetRaceCard(Race))
        service.Request(Race, {"c1", "c2"})
        ' Waits until the card, c1's photo and the attempt for c2 have all happened.
        OddsMonitorTests.WaitFor(Function() service.GetRaceCard(Race) IsNot Nothing AndAlso service.GetPhoto("c1") IsNot Nothing AndAlso _data.Count("c2") = 1)
        Assert.Equal("山田", service.GetRaceCard(Race)(0).Name)
        ' At least two updates, from the card and from c1's photo.
        Assert.True(updates >= 2)
        Assert.Null(service.GetPhoto("c2"))
        ' The downloaded photo is saved as c1.jpg in the folder.
        Assert.Equal({1, 2, 3}, File.ReadAllBytes(Path.Combine(_dir, "c1.jpg")))

        service.Request(Race, {"c1", "c2"})
        ' Gives any repeat fetch time to start; the counts stay at 1, so neither the card nor
        ' either photo, the missing c2 included, is asked for again.
        Thread.Sleep(100)
        Assert.Equal((1, 1, 1), (_data.Count("card"), _data.Count("c1"), _data.Count("c2")))

        ' Another run reads the kept photo from the folder; with photos off nothing is downloaded.
        Dim later As New RacerInfoService(_data, _dir)
        ' Read from the saved file, without a download.
        Assert.Equal({1, 2, 3}, later.GetPhoto("c1"))
        later.Request(Race, {"c3"})
        OddsMonitorTests.WaitFor(Function() later.GetRaceCard(Race) IsNot Nothing)
        ' Photos are off, so c3 is never requested even though the card loads.
        Assert.Equal(0, _data.Count("c3"))
    End Sub

    <Fact>
    Public Sub AFailedCardIsReportedAndAskedAgain()
        Dim service As New RacerInfoService(_data, _dir)
        Dim failure As String = Nothing
        AddHandler service.LoadFailed, Sub(s, message) failure = message
        _data.CardFails = True
        service.Request(Race, Enumerable.Empty(Of String)())
        OddsMonitorTests.WaitFor(Function() failure IsNot Nothing)
        ' The failure names the race's place and race number, then the exception message.
        Assert.Equal("前橋 1R: HTTP 500", failure)
        ' A failed card is not stored.
        Assert.Null(service.GetRaceCard(Race))

        _data.CardFails = False
        service.Request(Race, Enumerable.Empty(Of String)())
        OddsMonitorTests.WaitFor(Function() service.GetRaceCard(Race) IsNot Nothing)
        ' The second request fetched the card again instead of remembering the failure.
        Assert.Equal(2, _data.Count("card"))
    End Sub

End Class
