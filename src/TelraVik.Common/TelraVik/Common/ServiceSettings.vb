' Chooses where the licensing code sends requests and keeps its cache. Normally that is a fixed
' HTTPS licensing host and a folder under local application data. When TELRAVIK_TEST_MODE is 1,
' the root comes from TELRAVIK_TEST_ROOT and the server from TELRAVIK_TEST_SERVER. Every test-mode
' path or endpoint first validates the test root and throws InvalidOperationException when it is
' unusable.
Imports System.IO

Namespace TelraVik.Common
Public NotInheritable Class ServiceSettings
    ''' <summary>
    ''' Appends a line with a round-trip UTC timestamp to the test log. It does nothing outside test
    ''' mode and ignores write errors.
    ''' </summary>
    Public Shared Sub RecordTestEvent(message$)
        If Not IsTestMode Then Return
        Try
            Dim testDirectory = GetTestDirectory()
            Directory.CreateDirectory(testDirectory)
            File.AppendAllText(Path.Combine(testDirectory, "excel-validation.log"), DateTime.UtcNow.ToString("o") & " " & message & Environment.NewLine)
        Catch
        End Try
    End Sub
    Public Shared ReadOnly Property IsTestMode As Boolean
        Get
            Return Environment.GetEnvironmentVariable("TELRAVIK_TEST_MODE") = "1"
        End Get
    End Property
    Public Shared Function GetTestDirectory$()
        Dim rootSetting = Environment.GetEnvironmentVariable("TELRAVIK_TEST_ROOT")
        If String.IsNullOrWhiteSpace(rootSetting) OrElse Not Path.IsPathRooted(rootSetting) Then Throw New InvalidOperationException("테스트 모드에는 별도의 절대 경로 TELRAVIK_TEST_ROOT가 필요합니다.")
        ' Trailing separators are removed so the comparison below treats a path with and without a
        ' final separator alike.
        Dim full = Path.GetFullPath(rootSetting).TrimEnd(Path.DirectorySeparatorChar)
        Dim production = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TelraVik")
        ' The separator check makes a sibling folder such as "TelraVik2" acceptable while the real
        ' folder and its subfolders are refused.
        If full.Equals(production, StringComparison.OrdinalIgnoreCase) OrElse full.StartsWith(production & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("실제 라이선스 폴더를 테스트 경로로 사용할 수 없습니다.")
        Return full
    End Function
    Public Shared Function Endpoint$(relativePath$)
        ' Leading slashes are stripped, so "/verify" and "verify" give the same URL.
        If Not IsTestMode Then Return "https://licensing.example/" & relativePath.TrimStart("/"c)
        ' Called only for its check: an invalid or production test root throws before any test
        ' server address is used.
        GetTestDirectory()
        Dim rawUrl = Environment.GetEnvironmentVariable("TELRAVIK_TEST_SERVER")
        Dim server As Uri = Nothing
        ' Accepts any https URL, or http only to a loopback host. URLs carrying user info, a query
        ' or a fragment are refused.
        If Not Uri.TryCreate(rawUrl, UriKind.Absolute, server) OrElse (server.Scheme <> "https" AndAlso (server.Scheme <> "http" OrElse Not server.IsLoopback)) OrElse Not String.IsNullOrEmpty(server.UserInfo) OrElse Not String.IsNullOrEmpty(server.Query) OrElse Not String.IsNullOrEmpty(server.Fragment) Then Throw New InvalidOperationException("테스트 서버는 HTTPS 또는 로컬 HTTP 주소여야 합니다.")
        Return server.AbsoluteUri.TrimEnd("/"c) & "/" & relativePath.TrimStart("/"c)
    End Function
    Public Shared Function CacheDirectory$()
        ' Test-mode caches live in a "cache" subfolder of the validated test root.
        If IsTestMode Then Return Path.Combine(GetTestDirectory(), "cache")
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TelraVik")
    End Function
End Class
End Namespace
