Imports System.Text
Imports TelraVik.Common.TelraVik.Common
Imports TelraVik.Common.TelraVik.Licensing

''' <summary>
''' Tests in one xUnit collection never run in parallel, so the values that TestMode sets are not
''' seen by another test of the collection.
''' </summary>
<Collection("process")>
Public Class CommonLicenseTests
    <Fact>
    Public Sub LocalLicenseRefusesMissingEmptyAndUndecryptableFiles()
        Using mode As New TestMode()
            ' The license path must fall under the TestMode root, so the files written below never
            ' touch a real license folder.
            Dim licensePath = LicenseHelper.GetLicenseFilePath()
            Assert.StartsWith(mode.Root, licensePath)

            Assert.False(LicenseValidator.VerifyLocalLicense())
            ' With no file at all, only the start of the error text is fixed here.
            Assert.StartsWith("라이선스 파일이 없습니다.", LicenseValidator.LastError)

            ' Blank content (two spaces and a line break) is a separate case from a missing file,
            ' with its own message.
            File.WriteAllText(licensePath, "  " & Environment.NewLine)
            Assert.False(LicenseValidator.VerifyLocalLicense())
            Assert.Equal("라이선스 파일 내용이 비어 있습니다.", LicenseValidator.LastError)

            ' The token is valid Base64 of 48 'x' bytes, so the refusal comes after decoding, and
            ' the license type then reads as an empty string.
            LicenseWriter.SaveTrialLicenseToken(Convert.ToBase64String(Encoding.UTF8.GetBytes(New String("x"c, 48))))
            Assert.False(LicenseValidator.VerifyLocalLicense())
            Assert.Equal("라이선스 포맷 오류", LicenseValidator.LastError)
            Assert.Equal("", LicenseValidator.GetCurrentLicenseType())
        End Using
    End Sub

    <Fact>
    Public Sub HardwareIdIsStable()
        Dim first = LicenseHelper.GetHardwareId()
        Assert.False(String.IsNullOrWhiteSpace(first))
        Assert.Equal(first, LicenseHelper.GetHardwareId())
    End Sub

    <Fact>
    Public Sub TestSettingsRefuseRelativeRootRealFolderAndRemoteHttp()
        Using mode As New TestMode()
            ' Under TestMode the endpoint is the loopback test server on port 9 with the path
            ' appended; a plain-http remote server is refused when used.
            Assert.Equal("http://127.0.0.1:9/api/update", ServiceSettings.Endpoint("/api/update"))

            mode.SetVariable("TELRAVIK_TEST_SERVER", "http://example.org/")
            Assert.Throws(Of InvalidOperationException)(Function() ServiceSettings.Endpoint("verify"))

            ' A relative root is refused, and so is any folder under the real
            ' CommonApplicationData TelraVik folder, which has its own message.
            mode.SetVariable("TELRAVIK_TEST_ROOT", "relative/root")
            Assert.Throws(Of InvalidOperationException)(Function() ServiceSettings.GetTestDirectory())

            Dim real = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TelraVik")
            mode.SetVariable("TELRAVIK_TEST_ROOT", Path.Combine(real, "sub"))
            Dim refused = Assert.Throws(Of InvalidOperationException)(Function() ServiceSettings.GetTestDirectory())
            Assert.Equal("실제 라이선스 폴더를 테스트 경로로 사용할 수 없습니다.", refused.Message)
        End Using
    End Sub

    <Fact>
    Public Sub TrialPolicyNeverBlocksHelpAndMapsAliases()
        ' The padded help name is not blocked, and aliases map to upper-case canonical names, with
        ' Nothing giving an empty string.
        Assert.False(TrialFeaturePolicy.IsBlocked(" openManual "))
        Assert.True(TrialFeaturePolicy.IsBlocked("MASS"))
        Assert.Equal("CREATEHEC1TEMPLATE", TrialFeaturePolicy.CanonicalFeature("hecBuildTemplate"))
        Assert.Equal("DESIGNFTP", TrialFeaturePolicy.CanonicalFeature(" wsDesignRun "))
        Assert.Equal("", TrialFeaturePolicy.CanonicalFeature(Nothing))
    End Sub

    <Fact>
    Public Sub CanUseFeatureFollowsTheLicenceKind()
        ' An empty kind (LicenseType converts from a String) allows GOTOMAIN but no other tested
        ' feature.
        Dim none As LicenseType = ""
        Assert.True(LicenseClient.CanUseFeature("GOTOMAIN", none))
        Assert.False(LicenseClient.CanUseFeature("SOMETHINGELSE", none))
        Assert.False(LicenseClient.CanUseFeature("MASS", none))

        Assert.True(LicenseClient.CanUseFeature("MASS", "paid_monthly"))
        Assert.True(LicenseClient.CanUseFeature("LANDLOT", "FREE_USER"))

        ' TRIAL follows TrialFeaturePolicy; BasicEngineering refuses RESERVOIRINPUT but allows
        ' unlisted features, and an unknown kind allows nothing tested.
        Assert.False(LicenseClient.CanUseFeature("MASS", "TRIAL"))
        Assert.True(LicenseClient.CanUseFeature("TOGGLERIBBON", "TRIAL"))

        Assert.False(LicenseClient.CanUseFeature("RESERVOIRINPUT", LicenseType.BasicEngineering))
        Assert.True(LicenseClient.CanUseFeature("SOMETHINGELSE", LicenseType.BasicEngineering))
        Assert.False(LicenseClient.CanUseFeature("SOMETHINGELSE", "UNKNOWN"))
    End Sub
End Class
