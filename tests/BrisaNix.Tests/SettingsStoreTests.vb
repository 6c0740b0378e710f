Imports System.IO
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Purchase
Imports BrisaNix.Core.Settings

Public Class SettingsStoreTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "brisanix-settings-" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub

    <Fact>
    Public Sub SavedSettingsComeBack()
        ' The sub folder doesn't exist yet, so Save must create it.
        Dim file = Path.Combine(_dir, "sub", "settings.json")
        Dim saved As New AppSettings With {.LogDirectory = Path.Combine(_dir, "logs")}
        saved.Monitor.EnabledVenues.Add(22)
        saved.Monitor.MinRequestIntervalMs = 800
        saved.Ui.WindowBounds = "10,20,1280,800"
        saved.Ui.SelectedBetType = BetType.Wide
        saved.Movers.TopBasis = TopMoverBasis.Previous
        saved.Purchase.Mode = VoteMode.Submit
        saved.License.Key = "ABCD-1234"
        SettingsStore.Save(saved, file)
        ' Saving over an existing file must also work.
        SettingsStore.Save(saved, file)

        Dim loaded = SettingsStore.Load(file)
        Assert.Equal({22}, loaded.Monitor.EnabledVenues)
        ' With a non-empty list, only listed venues are enabled.
        Assert.True(loaded.Monitor.IsVenueEnabled(22))
        Assert.False(loaded.Monitor.IsVenueEnabled(23))
        Assert.Equal(800, loaded.Monitor.MinRequestIntervalMs)
        Assert.Equal(("10,20,1280,800", BetType.Wide), (loaded.Ui.WindowBounds, loaded.Ui.SelectedBetType))
        Assert.Equal(TopMoverBasis.Previous, loaded.Movers.TopBasis)
        Assert.Equal(VoteMode.Submit, loaded.Purchase.CurrentMode())
        Assert.Equal("ABCD-1234", loaded.License.Key)
        Assert.Equal(saved.LogDirectory, loaded.LogDirectory)
        ' Only settings.json remains, so saving leaves no temporary or backup files beside it.
        Assert.Equal({"settings.json"}, Directory.GetFiles(Path.GetDirectoryName(file)).Select(AddressOf Path.GetFileName))
    End Sub

    <Fact>
    Public Sub MissingBrokenOrPartialFilesGiveDefaults()
        Directory.CreateDirectory(_dir)
        Dim file = Path.Combine(_dir, "settings.json")
        ' A missing file, invalid JSON and a literal null all give defaults.
        For Each loaded In {SettingsStore.Load(file), Broken(file, "{ not json"), Broken(file, "null")}
            Assert.Equal("", loaded.Ui.WindowBounds)
            Assert.Empty(loaded.Monitor.EnabledVenues)
            ' An empty venue list enables every venue.
            Assert.True(loaded.Monitor.IsVenueEnabled(87))
            Assert.Equal((2, 500), (loaded.Monitor.MaxConcurrentRequests, loaded.Monitor.MinRequestIntervalMs))
            Assert.Equal(VoteMode.PrepareOnly, loaded.Purchase.CurrentMode())
            Assert.False(String.IsNullOrEmpty(loaded.LogDirectory))
        Next

        ' Null sections and values fall back to their defaults; an unknown mode stops at the confirmation page.
        Dim patchy = Broken(file, "{""Ui"": null, ""Monitor"": {""EnabledVenues"": null}, ""Purchase"": {""Mode"": 99}, ""LogDirectory"": """"}")
        Assert.Equal("", patchy.Ui.WindowBounds)
        ' The null list becomes empty, which enables every venue.
        Assert.True(patchy.Monitor.IsVenueEnabled(22))
        ' 99 is no known VoteMode, so CurrentMode falls back to PrepareOnly.
        Assert.Equal(VoteMode.PrepareOnly, patchy.Purchase.CurrentMode())
        ' An empty log folder is replaced with the default one.
        Assert.Equal(New AppSettings().LogDirectory, patchy.LogDirectory)
    End Sub

    <Fact>
    Public Sub SaveFailsWithAnIoError()
        Directory.CreateDirectory(_dir)
        ' A plain file that the save path will try to use as a folder.
        Dim blocker = Path.Combine(_dir, "file")
        File.WriteAllText(blocker, "")
        ' No folder can be created under a file, so Save throws an IOException or a subtype.
        Assert.ThrowsAny(Of IOException)(Sub() SettingsStore.Save(New AppSettings(), Path.Combine(blocker, "settings.json")))
    End Sub

    Private Shared Function Broken(file As String, text As String) As AppSettings
        IO.File.WriteAllText(file, text)
        Return SettingsStore.Load(file)
    End Function

End Class
