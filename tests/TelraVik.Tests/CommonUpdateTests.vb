Imports TelraVik.Common.TelraVik.Common

<Collection("process")>
Public Class CommonUpdateTests
    <Fact>
    Public Sub IsNewerNeedsThreeNumericParts()
        ' Parts compare as numbers (10 is above 4), and anything but exactly three numeric parts,
        ' such as 3.3 or 3.2.5-beta, is never newer.
        Assert.True(UpdateService.IsNewer("3.2.10", "3.2.4"))
        Assert.False(UpdateService.IsNewer("3.2.4", "3.2.4"))
        Assert.False(UpdateService.IsNewer("3.3", "3.2.4"))
        Assert.False(UpdateService.IsNewer("3.2.5-beta", "3.2.4"))
    End Sub

    <Fact>
    Public Sub ParseReleaseChecksNameAndAppendsChanges()
        Using New TestMode()
            ' The relative download_url resolves against the test server, and only the string
            ' items under changes.added become bullet lines after the summary.
            Dim json = "{""version"":""3.2.5"",""download_url"":""/files/TelraVik_Setup_v3.2.5.zip"",""sha256"":""ab"",""summary"":""요약"",""changes"":{""added"":[""하나"",1]}}"
            Dim release = UpdateService.ParseRelease(json, "3.2.4")
            Assert.Equal("http://127.0.0.1:9/files/TelraVik_Setup_v3.2.5.zip", release.DownloadUri.AbsoluteUri)
            Assert.Equal("요약" & Environment.NewLine & "• 하나", release.Summary)

            ' A release no newer than the current version gives Nothing, and a file name whose
            ' version differs from the version field is refused.
            Assert.Null(UpdateService.ParseRelease(json, "3.2.5"))
            Dim mismatch = Assert.Throws(Of InvalidDataException)(Function() UpdateService.ParseRelease(json.Replace("v3.2.5.zip", "v3.2.6.zip"), "3.2.4"))
            Assert.Equal("설치파일 이름과 버전이 일치하지 않습니다.", mismatch.Message)
        End Using
    End Sub

    <Fact>
    Public Sub TrustedUriRefusesOtherHostsAndQueries()
        Using New TestMode()
            ' Bare names resolve against the test server; another host, another port or a query
            ' string is refused.
            Assert.Equal("http://127.0.0.1:9/a.zip", UpdateService.TrustedUri("a.zip").AbsoluteUri)
            Assert.Throws(Of InvalidDataException)(Function() UpdateService.TrustedUri("http://127.0.0.2:9/a.zip"))
            Assert.Throws(Of InvalidDataException)(Function() UpdateService.TrustedUri("http://127.0.0.1:10/a.zip"))
            Assert.Throws(Of InvalidDataException)(Function() UpdateService.TrustedUri("/a.zip?x=1"))
        End Using
    End Sub
End Class
