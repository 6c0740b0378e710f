Imports BrisaNix.Core.Keirin

''' <summary>環境変数を書き換えるので、他のテストと並行させない。</summary>
<CollectionDefinition("KeirinSiteVariable", DisableParallelization:=True)>
Public Class KeirinSiteVariableCollection
End Class

''' <summary>
''' The collection attribute puts this class in the definition above, which turns off parallel runs.
''' The test sets a process-wide environment variable that other tests would otherwise see.
''' </summary>
<Collection("KeirinSiteVariable")>
Public Class KeirinUrlsTests
    <Fact>
    Public Sub EveryUrlStartsFromTheSiteVariableAndBlankMeansTheOfficialSite()
        Dim saved = Environment.GetEnvironmentVariable(KeirinUrls.BaseUrlVariable)
        Try
            ' The base is set with a trailing slash, and each expected URL has exactly one slash
            ' after the port.
            Environment.SetEnvironmentVariable(KeirinUrls.BaseUrlVariable, "http://127.0.0.1:8080/")
            Assert.Equal("http://127.0.0.1:8080/pc/json?type=JSJ057&kday=20250102", KeirinUrls.VenuesUrl(New Date(2025, 1, 2)))
            Assert.Equal("http://127.0.0.1:8080/pc/dfw/portal/picture/sen01/sen0151/015101_00.jpg", KeirinUrls.RacerPhotoUrl("015101"))
            Assert.Equal("http://127.0.0.1:8080/pc/racestream?kday=20250102&bkcd=07", KeirinUrls.StreamPage(New Date(2025, 1, 2), 7))
            Assert.Equal("http://127.0.0.1:8080/pc/top", KeirinUrls.TopPage)
            ' A value of only a space counts as blank, so the page falls back to the official site
            ' address.
            Environment.SetEnvironmentVariable(KeirinUrls.BaseUrlVariable, " ")
            Assert.Equal("https://keirin.jp/pc/racelive", KeirinUrls.RacePage)
        Finally
            ' Puts the earlier value back; when it was Nothing, this removes the variable again.
            Environment.SetEnvironmentVariable(KeirinUrls.BaseUrlVariable, saved)
        End Try
    End Sub
End Class
