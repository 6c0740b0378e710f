Imports System.Windows.Forms
Imports BrisaNix.App
Imports BrisaNix.Core.Models
Imports BrisaNix.Core.Monitoring
Imports BrisaNix.Core.Settings

Public Class AppHelperTests

    ''' <summary>
    ''' Builds an on-sale race, or one with the given status, whose RaceKey takes its day from the
    ''' deadline. A race therefore belongs to its deadline's day, and only the deadline, venue and
    ''' status vary between the cases below.
    ''' </summary>
    Private Shared Function Race(placeCode As Integer, raceNo As Integer, deadline As Date,
                                 Optional status As RaceSaleStatus = RaceSaleStatus.OnSale) As RaceInfo
        Return New RaceInfo With {.Key = New RaceKey(deadline, placeCode, raceNo), .Deadline = deadline, .Status = status}
    End Function

    ''' <summary>
    ''' Popularity follows argument order from 1, and odds are 5 plus the index. For example, the
    ''' third combination gets popularity 3 and odds 7, so rows differ only in combination and rank.
    ''' </summary>
    Private Shared Function OddsRows(ParamArray combos As String()) As List(Of OddsRow)
        Return combos.Select(Function(c, i) New OddsRow With {
            .Popularity = i + 1, .Combination = c, .Odds = New OddsValue(5 + i, 5 + i)}).ToList()
    End Function

    <Fact>
    Public Sub RaceListHonoursEnabledVenuesAndHideFinished()
        Dim now As New Date(2025, 1, 10, 12, 0, 0)
        Dim settings As New AppSettings()
        Dim past = Race(22, 1, now.AddMinutes(-1))
        Dim otherVenue = Race(23, 3, now.AddMinutes(5))
        ' RaceDisplay reads one shared settings object. The Finally puts it back to Nothing so
        ' that no later test sees this test's venues or flags.
        RaceDisplay.CurrentSettings = settings
        Try
            ' Defaults: every venue, finished races kept.
            Assert.True(RaceDisplay.ShowsInRaceList(past, now))
            Assert.True(RaceDisplay.ShowsInRaceList(otherVenue, now))

            ' The venue strip stores only the checked venues.
            settings.Monitor.EnabledVenues.UnionWith({22})
            ' Once any venue is stored, venue 23 drops out while 22 stays. An empty venue set lets
            ' every venue through.
            Assert.False(RaceDisplay.ShowsInRaceList(otherVenue, now))
            Assert.True(RaceDisplay.ShowsInRaceList(past, now))

            ' 「終了したレースを隠す」: past or at the deadline, closed or cancelled races go.
            settings.Ui.HideFinishedRaces = True
            Assert.False(RaceDisplay.ShowsInRaceList(past, now))
            ' A deadline equal to now counts as finished and one a second later does not. The cut
            ' is therefore at deadline not after now.
            Assert.False(RaceDisplay.ShowsInRaceList(Race(22, 2, now), now))
            Assert.True(RaceDisplay.ShowsInRaceList(Race(22, 3, now.AddSeconds(1)), now))
            ' Closed or cancelled races are hidden even with nine minutes left, so status is
            ' checked as well as the deadline.
            Assert.False(RaceDisplay.ShowsInRaceList(Race(22, 4, now.AddMinutes(9), RaceSaleStatus.Closed), now))
            Assert.False(RaceDisplay.ShowsInRaceList(Race(22, 5, now.AddMinutes(9), RaceSaleStatus.Cancelled), now))
        Finally
            RaceDisplay.CurrentSettings = Nothing
        End Try
        ' A race the monitor does not know is never followed.
        Assert.False(RaceDisplay.ShownToFollow(Nothing))
    End Sub

    <Fact>
    Public Sub RemainingTimeTextAndColourThresholds()
        ' 299.6 seconds reads as 4:59, so the seconds are cut off rather than rounded up to 5:00.
        Assert.Equal("あと 4:59", Theme.FormatRemaining(TimeSpan.FromSeconds(299.6)))
        Assert.Equal("あと 1:05:30", Theme.FormatRemaining(New TimeSpan(1, 5, 30)))
        ' Zero and negative times both read as closed.
        Assert.Equal("締切済み", Theme.FormatRemaining(TimeSpan.Zero))
        Assert.Equal("締切済み", Theme.FormatRemaining(TimeSpan.FromSeconds(-30)))

        ' Red holds up to and including 60 seconds, amber from 61 through 300, and the normal text
        ' colour above that.
        Assert.Equal(Theme.RedColor, Theme.RemainingColor(TimeSpan.FromSeconds(60)))
        Assert.Equal(Theme.AmberColor, Theme.RemainingColor(TimeSpan.FromSeconds(61)))
        Assert.Equal(Theme.AmberColor, Theme.RemainingColor(TimeSpan.FromSeconds(300)))
        Assert.Equal(Theme.TextColor, Theme.RemainingColor(TimeSpan.FromSeconds(301)))
    End Sub

    <Fact>
    Public Sub OddsGridKeepsSelectedCombinationsWhenRowsAreReplaced()
        ' The grid sits docked in a shown form before any rows are set, as it sits in the main
        ' window.
        Using form As New Form(), grid As New OddsGrid() With {.Dock = DockStyle.Fill}
            form.Controls.Add(grid)
            form.Show()
            grid.SetRows(OddsRows("1-2-3", "1-3-2", "2-1-3"))
            grid.ClearSelection()
            grid.Rows(0).Selected = True
            grid.Rows(2).Selected = True
            Assert.Equal({"1-2-3", "2-1-3"}, grid.SelectedCombinations())

            ' New odds reorder the rows and drop one; the selection follows the combinations.
            grid.SetRows(OddsRows("2-1-3", "3-1-2", "1-2-3"))
            Assert.Equal({"2-1-3", "1-2-3"}, grid.SelectedCombinations())

            ' When none of the selected combinations remain, or no rows are left at all, nothing
            ' stays selected.
            grid.SetRows(OddsRows("3-1-2"))
            Assert.Empty(grid.SelectedCombinations())
            grid.SetRows(New List(Of OddsRow)())
            Assert.Empty(grid.SelectedCombinations())
        End Using
    End Sub

End Class
