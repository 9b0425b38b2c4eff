' Chooses between production and test locations from environment variables. Test mode is on only
' when TELRAVIK_TEST_MODE is exactly "1". In that mode the cache, the server endpoint and the
' validation log all resolve under TELRAVIK_TEST_ROOT or TELRAVIK_TEST_SERVER, and each of them
' validates the root first. A missing root, a relative root or one inside the production data
' folder therefore throws before any path is used. Outside test mode, endpoints use the fixed
' update host and the cache sits under local application data.
Imports System.IO
Imports System.Net

Public NotInheritable Class ServiceSettings

    ''' <summary>
    ''' Appends a line stamped with a round-trip UTC time. Outside test mode it does nothing, and
    ''' any failure is swallowed, including an invalid test root.
    ''' </summary>
    Public Shared Sub RecordTestEvent(message As String)
        If Not IsTestMode Then Return

        Try
            Dim testDirectory = GetTestDirectory()
            Directory.CreateDirectory(testDirectory)
            File.AppendAllText(Path.Combine(testDirectory, "excel-validation.log"),
                               Date.UtcNow.ToString("o") & " " & message & Environment.NewLine)
        Catch
        End Try
    End Sub

    Public Shared ReadOnly Property IsTestMode As Boolean
        Get
            Return Environment.GetEnvironmentVariable("TELRAVIK_TEST_MODE") = "1"
        End Get
    End Property

    Public Shared Function GetTestDirectory() As String
        Dim requested = Environment.GetEnvironmentVariable("TELRAVIK_TEST_ROOT")
        If String.IsNullOrWhiteSpace(requested) OrElse Not Path.IsPathRooted(requested) Then _
            Throw New InvalidOperationException("테스트 모드에는 별도의 절대 경로 TELRAVIK_TEST_ROOT가 필요합니다.")

        ' Trailing separators are trimmed so the prefix check below compares like forms, e.g.
        ' "D:\t\" becomes "D:\t".
        Dim root = Path.GetFullPath(requested).TrimEnd(Path.DirectorySeparatorChar)
        Dim production = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TelraVik")
        ' Rejects the production data folder and anything under it. The appended separator keeps a
        ' sibling such as "...\TelraVikTest" from matching.
        If root.Equals(production, StringComparison.OrdinalIgnoreCase) OrElse
           root.StartsWith(production & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then _
            Throw New InvalidOperationException("실제 라이선스 폴더를 테스트 경로로 사용할 수 없습니다.")
        Return root
    End Function

    Public Shared Function Endpoint(relativePath As String) As String
        If Not IsTestMode Then Return "https://updates.example/" & relativePath.TrimStart("/"c)
        ' Called only for its validation, so test endpoints throw unless the test root is valid.
        GetTestDirectory()

        Dim server = Environment.GetEnvironmentVariable("TELRAVIK_TEST_SERVER")
        Dim serverUri As Uri = Nothing
        If Not (Uri.TryCreate(server, UriKind.Absolute, serverUri) AndAlso
                (serverUri.Scheme = Uri.UriSchemeHttps OrElse (serverUri.Scheme = Uri.UriSchemeHttp AndAlso serverUri.IsLoopback)) AndAlso
                String.IsNullOrEmpty(serverUri.UserInfo) AndAlso String.IsNullOrEmpty(serverUri.Query)) OrElse
           Not String.IsNullOrEmpty(serverUri.Fragment) Then Throw New InvalidOperationException("테스트 서버는 HTTPS 또는 로컬 HTTP 주소여야 합니다.")
        Return serverUri.AbsoluteUri.TrimEnd("/"c) & "/" & relativePath.TrimStart("/"c)
    End Function

    Public Shared Function CacheDirectory() As String
        If IsTestMode Then Return Path.Combine(GetTestDirectory(), "cache")
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TelraVik")
    End Function

End Class
