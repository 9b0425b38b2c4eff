' Finds, downloads and unpacks a newer installer from the service endpoint. CheckAsync fetches
' JSON from "api/update", and ParseRelease turns it into an UpdateRelease only when its version is
' strictly newer and its download link passes TrustedUri and names that version. DownloadAsync
' then gets a SHA-256, either from the release or from a ".sha256.txt" file beside the package. It
' streams the zip to "download.zip" under a size cap, checks the hash, extracts the version's exe
' with ExtractInstaller and deletes the zip. Any failure in that chain deletes the zip before
' rethrowing.
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Namespace TelraVik.Common
Public NotInheritable Class UpdateService
    ''' <summary>
    ''' 2,147,483,648 bytes is 2 × 1024³, or 2 GiB. It caps both the downloaded zip and the
    ''' installer entry inside it.
    ''' </summary>
    Private Const MaxPackageBytes As Long = 2147483648
    ''' <summary>
    ''' Only the candidate must be exactly three digit groups, while current just has to parse as a
    ''' Version. Comparison is numeric, so "3.2.10" beats "3.2.4". Equal versions, "v3.2.5" or a
    ''' null candidate all give False.
    ''' </summary>
    Public Shared Function IsNewer(candidate As String, current As String) As Boolean
        Dim left As Version = Nothing
        Dim right As Version = Nothing
        Return Regex.IsMatch(If(candidate, ""), "\A[0-9]+\.[0-9]+\.[0-9]+\z") AndAlso Version.TryParse(candidate, left) AndAlso Version.TryParse(current, right) AndAlso left > right
    End Function
    ''' <summary>
    ''' A relative value such as "/files/a.zip" is resolved against the endpoint root. An absolute
    ''' one is kept only with the root's scheme, host and port and no user info, query or fragment.
    ''' The path itself is not restricted.
    ''' </summary>
    Public Shared Function TrustedUri(value As String) As Uri
        Dim root As New Uri(ServiceSettings.Endpoint("/"))
        Dim uri As Uri = Nothing
        If Not Uri.TryCreate(root, value, uri) OrElse uri.Scheme <> root.Scheme OrElse uri.Host <> root.Host OrElse uri.Port <> root.Port OrElse uri.UserInfo <> "" OrElse uri.Fragment <> "" OrElse uri.Query <> "" Then Throw New IO.InvalidDataException("공식 업데이트 주소가 아닙니다.")
        Return uri
    End Function
    ''' <summary>
    ''' With redirects off, a 3xx reply is not followed and makes EnsureSuccessStatusCode throw, so
    ''' requests never leave the host TrustedUri checked. The 1 MiB buffer limit bounds buffered
    ''' reads such as ReadAsStringAsync.
    ''' </summary>
    Private Shared Function Client(seconds As Integer) As HttpClient
        Dim handler As New HttpClientHandler With {.AllowAutoRedirect = False}
        Return New HttpClient(handler) With {.Timeout = TimeSpan.FromSeconds(seconds), .MaxResponseContentBufferSize = 1048576}
    End Function
    ''' <summary>
    ''' Nothing means there is no newer release, including when "version" is missing. A newer
    ''' release with a missing or mismatched link throws instead, and malformed JSON throws from
    ''' JObject.Parse.
    ''' </summary>
    Public Shared Function ParseRelease(json As String, current As String) As UpdateRelease
        Dim item = JObject.Parse(json)
        Dim version = CStr(item("version"))
        If Not IsNewer(version, current) Then Return Nothing
        Dim link As String = CStr(item("download_url"))
        If String.IsNullOrWhiteSpace(link) Then Throw New IO.InvalidDataException("설치파일 주소가 없습니다.")
        Dim uri = TrustedUri(link)
        ' For version "3.2.5" the URL must end in "TelraVik_Setup_v3.2.5.zip".
        If IO.Path.GetFileName(uri.AbsolutePath) <> "TelraVik_Setup_v" & version & ".zip" Then Throw New IO.InvalidDataException("설치파일 이름과 버전이 일치하지 않습니다.")
        Dim summary As String = CStr(item("summary"))
        ' Each array under "changes" adds one bullet line per string item, so {"fixed":["a","b"]}
        ' appends "• a" and "• b" on new lines. Non-array values, non-string items and the
        ' property names are ignored.
        Dim changes = TryCast(item("changes"), JObject)
        If changes IsNot Nothing Then
            For Each [property] In changes.Properties()
                Dim values = TryCast([property].Value, JArray)
                If values Is Nothing Then Continue For
                For Each value In values
                    If value.Type = JTokenType.String Then summary &= Environment.NewLine & "• " & CStr(value)
                Next
            Next
        End If
        ' Summary is still Nothing only when neither "summary" nor any change line was present. It
        ' is then cut to 4,000 characters.
        summary = If(summary, "")
        If summary.Length > 4000 Then summary = summary.Substring(0, 4000)
        ' Sha256 may be empty here, in which case DownloadAsync fetches it separately.
        Return New UpdateRelease With {.Version = version, .Summary = summary, .DownloadUri = uri, .Sha256 = CStr(item("sha256"))}
    End Function
    Public Shared Sub VerifyHash(path As String, expected As String)
        ' BitConverter yields "AB-CD-…", so the dashes are stripped before the case-insensitive
        ' comparison with the 64 hex digits expected.
        If Not Regex.IsMatch(If(expected, ""), "\A[a-fA-F0-9]{64}\z") Then Throw New IO.InvalidDataException("설치파일 검증 정보가 없습니다.")
        Using stream = IO.File.OpenRead(path)
            Using algorithm = SHA256.Create()
                If Not BitConverter.ToString(algorithm.ComputeHash(stream)).Replace("-", "").Equals(expected, StringComparison.OrdinalIgnoreCase) Then Throw New IO.InvalidDataException("설치파일 검증에 실패했습니다. 다시 다운로드해 주세요.")
            End Using
        End Using
    End Sub
    Public Shared Function ExtractInstaller(package As String, folder As String, version As String) As String
        ' The version is checked again because it becomes part of a file name on disk.
        If Not Regex.IsMatch(version, "\A[0-9]+\.[0-9]+\.[0-9]+\z") Then Throw New IO.InvalidDataException("버전 형식 오류")
        Dim installerName = "TelraVik_Setup_v" & version & ".exe"
        Dim path = IO.Path.Combine(folder, installerName)
        Using archive = ZipFile.OpenRead(package)
            Dim entry As ZipArchiveEntry = Nothing
            For Each item In archive.Entries
                ' Only an entry at the archive root whose name matches exactly counts. A second
                ' match is rejected rather than picked between.
                If item.FullName = installerName Then
                    If entry IsNot Nothing Then Throw New IO.InvalidDataException("중복 설치파일입니다.")
                    entry = item
                End If
            Next
            ' A minimum of 2 bytes guarantees that the "MZ" check below can read both bytes.
            If entry Is Nothing OrElse entry.Length < 2 OrElse entry.Length > MaxPackageBytes Then Throw New IO.InvalidDataException("올바른 설치파일이 없습니다.")
            ' CreateNew throws if an installer of that name already exists in the folder.
            Using source = entry.Open(), target = New IO.FileStream(path, IO.FileMode.CreateNew, IO.FileAccess.Write)
                source.CopyTo(target)
            End Using
        End Using
        Using stream = IO.File.OpenRead(path)
            ' An executable must start with "MZ" (77, 90).
            ' A refused installer is removed, so it cannot block the next extraction.
            If stream.ReadByte() <> 77 OrElse stream.ReadByte() <> 90 Then stream.Close() : IO.File.Delete(path) : Throw New IO.InvalidDataException("실행 가능한 설치파일이 아닙니다.")
        End Using
        Return path
    End Function
    ''' <summary>
    ''' Returns Nothing when no newer release exists and throws on any non-success status.
    ''' </summary>
    Public Shared Async Function CheckAsync(current As String, cancellation As Threading.CancellationToken) As Task(Of UpdateRelease)
        Using http = Client(8), response = Await http.GetAsync(ServiceSettings.Endpoint("api/update"), cancellation).ConfigureAwait(False)
            response.EnsureSuccessStatusCode()
            Return ParseRelease(Await response.Content.ReadAsStringAsync().ConfigureAwait(False), current)
        End Using
    End Function
    Public Shared Async Function DownloadAsync(release As UpdateRelease, folder As String, progress As IProgress(Of Integer), cancellation As Threading.CancellationToken) As Task(Of String)
        ' The link is re-checked against the endpoint root here, so the host rules hold whichever
        ' code built the release.
        Dim download = TrustedUri(release.DownloadUri.AbsoluteUri)
        IO.Directory.CreateDirectory(folder)
        Dim package = IO.Path.Combine(folder, "download.zip")
        Dim expected = release.Sha256
        Try
            Using http = Client(1800)
                ' For ".../TelraVik_Setup_v3.2.5.zip" this fetches
                ' ".../TelraVik_Setup_v3.2.5.zip.sha256.txt" and trims the text.
                If String.IsNullOrWhiteSpace(expected) Then
                    Using shaHttp = Client(8), response = Await shaHttp.GetAsync(TrustedUri(download.AbsoluteUri & ".sha256.txt"), cancellation).ConfigureAwait(False)
                        response.EnsureSuccessStatusCode()
                        expected = (Await response.Content.ReadAsStringAsync().ConfigureAwait(False)).Trim()
                    End Using
                End If
                ' The hash format is checked before the large transfer starts, so no package is
                ' fetched without a usable digest.
                If Not Regex.IsMatch(If(expected, ""), "\A[a-fA-F0-9]{64}\z") Then Throw New IO.InvalidDataException("배포 파일의 SHA-256 정보가 올바르지 않습니다.")
                Using response = Await http.GetAsync(download, HttpCompletionOption.ResponseHeadersRead, cancellation).ConfigureAwait(False)
                    response.EnsureSuccessStatusCode()
                    Dim size = response.Content.Headers.ContentLength
                    ' The header gives an early refusal, but the loop also counts real bytes
                    ' because Content-Length may be missing or differ.
                    If size.HasValue AndAlso size.Value > MaxPackageBytes Then Throw New IO.InvalidDataException("설치파일 용량 제한을 초과했습니다.")
                    Using stream = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False), target = New IO.FileStream(package, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None, 81920, True)
                        Dim buffer(81919) As Byte, total As Long = 0, count = Await stream.ReadAsync(buffer, 0, buffer.Length, cancellation).ConfigureAwait(False)
                        Do While count > 0
                            total += count
                            If total > MaxPackageBytes Then Throw New IO.InvalidDataException("설치파일 용량 제한을 초과했습니다.")
                            Await target.WriteAsync(buffer, 0, count, cancellation).ConfigureAwait(False)
                            ' Progress is reported only for a known, positive length. For example,
                            ' 40,960 of 81,920 bytes reports 50, capped at 100.
                            If size.HasValue AndAlso size.Value > 0 Then progress?.Report(CInt(Math.Min(100, total * 100 \ size.Value)))
                            count = Await stream.ReadAsync(buffer, 0, buffer.Length, cancellation).ConfigureAwait(False)
                        Loop
                        ' A body shorter or longer than the announced length counts as an
                        ' incomplete download.
                        If size.HasValue AndAlso total <> size.Value Then Throw New IO.InvalidDataException("설치파일 다운로드가 완료되지 않았습니다.")
                    End Using
                End Using
            End Using
            cancellation.ThrowIfCancellationRequested()
            VerifyHash(package, expected)
            Dim installer = ExtractInstaller(package, folder, release.Version)
            cancellation.ThrowIfCancellationRequested()
            ' On success only the extracted installer remains, and its path is returned.
            IO.File.Delete(package)
            Return installer
        Catch
            ' A cancelled, cut short or refused download leaves no package behind to block the next
            ' CreateNew.
            IO.File.Delete(package)
            Throw
        End Try
    End Function
End Class

End Namespace
