Imports System.Text.Json
Imports BrisaNix.Core.Updates

Public Class UpdateTests
    Private Shared ReadOnly Sha As String = New String("a"c, 63) & "F"

    Private Shared Function Manifest(version As String, Optional min As String = "", Optional url As String = "https://example.test/u.zip",
                                     Optional sha As String = Nothing) As UpdateManifest
        ' VB names ignore case, so the parameter sha hides the shared field and the field must be
        ' written as UpdateTests.Sha. An optional default must be a constant, so Nothing stands
        ' for "use the valid digest", while an explicit value such as 64 'g' characters replaces
        ' it.
        Return New UpdateManifest With {.Version = version, .MinVersion = min, .UpdateZipUrl = url, .UpdateZipSha256 = If(sha, UpdateTests.Sha)}
    End Function

    <Fact>
    Public Sub VersionsParseAndDisplayNormalized()
        ' Surrounding spaces are trimmed and missing parts become 0, so " 1.2 " equals 1.2.0.0.
        Assert.Equal(New Version(1, 2, 0, 0), AppVersion.Parse(" 1.2 "))
        ' A single part, a letter prefix or a non-numeric part gives Nothing instead of an
        ' exception.
        For Each bad In {Nothing, "", "  ", "1", "v1.2", "1.2.x"}
            Assert.Null(AppVersion.Parse(bad))
        Next
        ' The display form always has at least three parts and shows a fourth only when it is
        ' nonzero.
        Assert.Equal("1.2.3", AppVersion.ToDisplay(New Version(1, 2, 3, 0)))
        Assert.Equal("1.2.0", AppVersion.ToDisplay(New Version(1, 2)))
        Assert.Equal("1.2.3.4", AppVersion.ToDisplay(New Version(1, 2, 3, 4)))
        Assert.Equal("", AppVersion.ToDisplay(Nothing))
    End Sub

    <Fact>
    Public Sub ParsesManifest()
        ' Key names match regardless of case, and unknown keys such as "extra" are ignored.
        Dim m = UpdateManifest.Parse("{""Version"":""1.3"",""minVersion"":""1.0"",""updateZipUrl"":""https://x.test/u.zip"",""UPDATEZIPSHA256"":""" & Sha & """,""extra"":1}")
        Assert.Equal("1.3", m.Version)
        Assert.Equal("1.0", m.MinVersion)
        Assert.Equal("https://x.test/u.zip", m.UpdateZipUrl)
        Assert.Equal(Sha, m.UpdateZipSha256)
        ' A JSON null, and also an absent key, comes back as an empty string rather than Nothing.
        m = UpdateManifest.Parse("{""version"":null}")
        Assert.Equal("", m.Version)
        Assert.Equal("", m.UpdateZipSha256)
        ' Input that is not a JSON object, including the literal null, must raise a JsonException
        ' or a subtype, which is why ThrowsAny is used.
        For Each bad In {"null", "not json", "[1]"}
            Assert.ThrowsAny(Of JsonException)(Function() UpdateManifest.Parse(bad))
        Next
    End Sub

    <Fact>
    Public Sub CheckResultDecidesNewerAndAutoUpdate()
        Dim current = New Version(1, 2)
        Dim ok = New UpdateCheckResult(Manifest("1.3", "1.0"), current)
        Assert.True(ok.IsNewer)
        Assert.True(ok.CanAutoUpdate)
        ' 同じ版（省略された桁は0）・読めない版は新しくない
        Assert.False(New UpdateCheckResult(Manifest("1.2.0"), current).IsNewer)
        Assert.False(New UpdateCheckResult(Manifest("junk"), current).IsNewer)
        ' 自動更新には http(s) の URL と SHA-256、最低版以上が要る
        Assert.False(New UpdateCheckResult(Manifest("1.3", url:="ftp://x.test/u.zip"), current).CanAutoUpdate)
        Assert.False(New UpdateCheckResult(Manifest("1.3", sha:=New String("g"c, 64)), current).CanAutoUpdate)
        ' The minimum 1.2.1 is above the current 1.2, so auto-update is refused even though 1.3 is
        ' newer.
        Assert.False(New UpdateCheckResult(Manifest("1.3", "1.2.1"), current).CanAutoUpdate)
        ' A minimum equal to the current version passes, and plain http is allowed.
        Assert.True(New UpdateCheckResult(Manifest("1.3", "1.2.0.0", url:="http://x.test/u.zip"), current).CanAutoUpdate)
        ' An unreadable minimum version does not block auto-update.
        Assert.True(New UpdateCheckResult(Manifest("1.3", "junk"), current).CanAutoUpdate)
    End Sub
End Class
