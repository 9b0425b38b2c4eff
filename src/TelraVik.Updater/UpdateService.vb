' Checks for, downloads, verifies and unpacks installer updates from the service chosen by
' ServiceSettings. CheckAsync fetches the api/update JSON, and ParseRelease returns an
' UpdateRelease only for a strictly newer three-part version whose address passes TrustedUri.
' DownloadAsync streams that package to download.zip in the given folder and checks its SHA-256,
' taken from the release or from a sibling .sha256.txt file. It then extracts the matching .exe
' through ExtractInstaller and deletes the zip. Both written files use CreateNew, so neither may
' already exist in the folder.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json.Linq

Public NotInheritable Class UpdateService

    ''' <summary>
    ''' A 2 GiB cap (2,147,483,648 bytes), applied both to the downloaded stream and to the zip
    ''' entry's size.
    ''' </summary>
    Private Const MaxPackageBytes As Long = 2L * 1024 * 1024 * 1024

    ''' <summary>
    ''' Only plain "major.minor.patch" candidates count: "3.2.5" against "3.2.4" gives True, while
    ''' "3.2.5-beta" or "3.2" gives False. Comparison is numeric per part, so "3.10.0" is newer than
    ''' "3.9.0".
    ''' </summary>
    Public Shared Function IsNewer(candidate As String, current As String) As Boolean
        Dim candidateVersion As Version = Nothing, currentVersion As Version = Nothing
        Return Regex.IsMatch(If(candidate, ""), "\A[0-9]+\.[0-9]+\.[0-9]+\z") AndAlso
               Version.TryParse(candidate, candidateVersion) AndAlso
               Version.TryParse(current, currentVersion) AndAlso
               candidateVersion > currentVersion
    End Function

    ''' <summary>
    ''' Resolves value against the service root, so a relative path like "files/x.zip" inherits its
    ''' scheme, host and port. An absolute address must match all three, and any user info, fragment
    ''' or query is refused.
    ''' </summary>
    Public Shared Function TrustedUri(value As String) As Uri
        Dim serviceUri = New Uri(ServiceSettings.Endpoint("/")), result As Uri = Nothing
        If Not (Uri.TryCreate(serviceUri, value, result) AndAlso result.Scheme = serviceUri.Scheme AndAlso result.Host = serviceUri.Host AndAlso result.Port = serviceUri.Port AndAlso result.UserInfo = "" AndAlso result.Fragment = "") OrElse
           result.Query <> "" Then Throw New InvalidDataException("공식 업데이트 주소가 아닙니다.")
        Return result
    End Function

    Private Shared Function Client(seconds As Integer) As HttpClient
        ' With redirects off, a 3xx response fails EnsureSuccessStatusCode instead of moving the
        ' request to a host TrustedUri never checked.
        Dim result = New HttpClient(New HttpClientHandler() With {.AllowAutoRedirect = False})
        result.Timeout = TimeSpan.FromSeconds(seconds)
        ' Bounds bodies read whole (the JSON and the hash text) at 1 MiB; the package is read as a
        ' stream and is not held to this limit.
        result.MaxResponseContentBufferSize = 1024 * 1024
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing when the release is not newer, which callers read as no update. Malformed
    ''' JSON, or a newer release without a trusted address, throws.
    ''' </summary>
    Public Shared Function ParseRelease(json As String, current As String) As UpdateRelease
        Dim reply = JObject.Parse(json), releaseVersion = CType(reply("version"), String)
        If Not IsNewer(releaseVersion, current) Then Return Nothing

        Dim address = CType(reply("download_url"), String)
        If String.IsNullOrWhiteSpace(address) Then Throw New InvalidDataException("설치파일 주소가 없습니다.")
        Dim packageUri = TrustedUri(address)
        ' The package name must match the announced version, for example
        ' "TelraVik_Setup_v3.2.5.zip" for 3.2.5.
        If Path.GetFileName(packageUri.AbsolutePath) <> "TelraVik_Setup_v" & releaseVersion & ".zip" Then
            Throw New InvalidDataException("설치파일 이름과 버전이 일치하지 않습니다.")
        End If
        Dim summary = CType(reply("summary"), String)
        Dim changes = TryCast(reply("changes"), JObject)
        If changes IsNot Nothing Then
            ' Every string item of every array under "changes" becomes a bullet line, in property
            ' order; sections that are not arrays and items that are not strings are skipped.
            For Each section In changes.Properties()
                Dim items = TryCast(section.Value, JArray)
                If items Is Nothing Then Continue For
                For Each item In items
                    If item.Type = JTokenType.String Then summary &= Environment.NewLine & "• " & CType(item, String)
                Next
            Next
        End If
        summary = If(summary, "")
        ' The cap applies after bullets are appended, so a long change list is cut off mid-list.
        If summary.Length > 4000 Then summary = summary.Substring(0, 4000)
        ' Sha256 may be null here; DownloadAsync then fetches the hash file instead.
        Return New UpdateRelease() With {.Version = releaseVersion, .Summary = summary, .DownloadUri = packageUri, .Sha256 = CType(reply("sha256"), String)}
    End Function

    Public Shared Sub VerifyHash(path As String, expected As String)
        If Not Regex.IsMatch(If(expected, ""), "\A[a-fA-F0-9]{64}\z") Then Throw New InvalidDataException("설치파일 검증 정보가 없습니다.")
        Using stream = File.OpenRead(path), hasher = SHA256.Create()
            ' BitConverter gives "AB-12-…", so dashes are removed and the compare ignores case.
            Dim observed = BitConverter.ToString(hasher.ComputeHash(stream)).Replace("-", "")
            If Not observed.Equals(expected, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("설치파일 검증에 실패했습니다. 다시 다운로드해 주세요.")
        End Using
    End Sub

    Public Shared Function ExtractInstaller(package As String, folder As String, version As String) As String
        ' Rechecked because version builds a file path; only digits and dots can reach
        ' Path.Combine.
        If Not Regex.IsMatch(version, "\A[0-9]+\.[0-9]+\.[0-9]+\z") Then Throw New InvalidDataException("버전 형식 오류")
        Dim name = "TelraVik_Setup_v" & version & ".exe", target = Path.Combine(folder, name)
        Using archive = ZipFile.OpenRead(package)
            Dim entry As ZipArchiveEntry = Nothing
            For Each item In archive.Entries
                ' The exact full name must match, so "bin/TelraVik_Setup_v3.2.5.exe" in a
                ' subfolder is not taken.
                If item.FullName = name Then
                    ' Two entries with the same name are refused rather than picking one.
                    If entry IsNot Nothing Then Throw New InvalidDataException("중복 설치파일입니다.")
                    entry = item
                End If
            Next
            ' Uses the entry's declared uncompressed length; at least 2 bytes are required for the
            ' header check.
            If entry Is Nothing OrElse entry.Length < 2 OrElse entry.Length > MaxPackageBytes Then Throw New InvalidDataException("올바른 설치파일이 없습니다.")
            ' CreateNew throws if an installer of that name is already in the folder.
            Using source = entry.Open(), destination = New FileStream(target, FileMode.CreateNew, FileAccess.Write)
                source.CopyTo(destination)
            End Using
        End Using
        Using stream = File.OpenRead(target)
            ' The first two bytes must be "MZ", the executable header. The check on Length < 2
            ' above guarantees both bytes exist.
            ' A refused installer is removed, so it cannot block the next extraction.
            If stream.ReadByte() <> Asc("M"c) OrElse stream.ReadByte() <> Asc("Z"c) Then stream.Close() : File.Delete(target) : Throw New InvalidDataException("실행 가능한 설치파일이 아닙니다.")
        End Using
        Return target
    End Function

    ''' <summary>
    ''' Uses an 8-second timeout; a non-success status throws, and Nothing comes back when there is
    ''' no newer release.
    ''' </summary>
    Public Shared Async Function CheckAsync(current As String, cancellation As CancellationToken) As Task(Of UpdateRelease)
        Using connection = Client(8)
            Using response = Await connection.GetAsync(ServiceSettings.Endpoint("api/update"), cancellation).ConfigureAwait(False)
                response.EnsureSuccessStatusCode()
                Dim json = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                Return ParseRelease(json, current)
            End Using
        End Using
    End Function

    Public Shared Async Function DownloadAsync(release As UpdateRelease, folder As String, progress As IProgress(Of Integer), cancellation As CancellationToken) As Task(Of String)
        ' Revalidated here too, so a release built by any caller must still point at the service
        ' host.
        Dim source = TrustedUri(release.DownloadUri.AbsoluteUri)
        Directory.CreateDirectory(folder)
        ' A fixed name; a download.zip left in the folder makes CreateNew fail.
        Dim package = Path.Combine(folder, "download.zip"), hash = release.Sha256

        Try
            ' A 30-minute timeout covers the whole package transfer.
            Using downloader = Client(1800)
                If String.IsNullOrWhiteSpace(hash) Then
                    ' The hash URL is the package URL plus ".sha256.txt", e.g.
                    ' "…_v3.2.5.zip.sha256.txt"; the whole trimmed body must be the 64 hex digits.
                    Using hashClient = Client(8), response = Await hashClient.GetAsync(TrustedUri(source.AbsoluteUri & ".sha256.txt"), cancellation).ConfigureAwait(False)
                        response.EnsureSuccessStatusCode()
                        hash = (Await response.Content.ReadAsStringAsync().ConfigureAwait(False)).Trim()
                    End Using
                End If
                If Not Regex.IsMatch(If(hash, ""), "\A[a-fA-F0-9]{64}\z") Then Throw New InvalidDataException("배포 파일의 SHA-256 정보가 올바르지 않습니다.")

                Using response = Await downloader.GetAsync(source, HttpCompletionOption.ResponseHeadersRead, cancellation).ConfigureAwait(False)
                    response.EnsureSuccessStatusCode()
                    Dim total = response.Content.Headers.ContentLength
                    ' An early reject from Content-Length; the counting loop below still enforces
                    ' the cap when the header is absent or understated.
                    If total.HasValue AndAlso total.Value > MaxPackageBytes Then Throw New InvalidDataException("설치파일 용량 제한을 초과했습니다.")
                    Using input = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False)
                        Using output = New FileStream(package, FileMode.CreateNew, FileAccess.Write, FileShare.None, 81920, True)
                            Dim buffer(81919) As Byte, downloaded As Long = 0, count As Integer
                            Do
                                count = Await input.ReadAsync(buffer, 0, buffer.Length, cancellation).ConfigureAwait(False)
                                If count = 0 Then Exit Do
                                downloaded += count
                                If downloaded > MaxPackageBytes Then Throw New InvalidDataException("설치파일 용량 제한을 초과했습니다.")
                                Await output.WriteAsync(buffer, 0, count, cancellation).ConfigureAwait(False)
                                ' Integer percent: 40,960 of 81,920 bytes reports 50, and Min
                                ' keeps it at most 100 if more bytes arrive than announced.
                                If total.HasValue AndAlso total.Value > 0 AndAlso progress IsNot Nothing Then progress.Report(CInt(Math.Min(100, downloaded * 100 \ total.Value)))
                            Loop
                            ' A body shorter or longer than announced throws; without a length
                            ' header, only the hash catches truncation.
                            If total.HasValue AndAlso downloaded <> total.Value Then Throw New InvalidDataException("설치파일 다운로드가 완료되지 않았습니다.")
                        End Using
                    End Using
                End Using
            End Using
            cancellation.ThrowIfCancellationRequested()
            VerifyHash(package, hash)
            ' The installer is written beside the zip in the same folder and is not removed here.
            Dim installer = ExtractInstaller(package, folder, release.Version)
            cancellation.ThrowIfCancellationRequested()
            ' The zip goes only after extraction succeeds; the returned installer path stays
            ' valid.
            File.Delete(package)
            Return installer
        Catch
            ' A cancelled, cut short or refused download leaves no package behind to block the next
            ' CreateNew.
            File.Delete(package)
            ' The original exception is rethrown unchanged after cleanup.
            Throw
        End Try
    End Function

End Class
