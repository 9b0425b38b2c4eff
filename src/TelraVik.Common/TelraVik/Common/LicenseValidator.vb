' Checks whether the installed license may be used. The license file is decrypted into one of two
' forms: a five-field pipe-separated record or a JSON token payload. That result is checked
' against this machine's hardware ID and its expiry day, then confirmed by posting to the
' licensing server. If the server cannot be reached or answers with a 5xx status, a per-user
' DPAPI-protected record of the last successful server check allows offline use for up to 24
' hours, tied by a SHA-256 hash to the license file bytes. A server rejection deletes that record,
' ending offline use. LastError is shared state holding the latest failure message.
Imports System
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace TelraVik.Common
    Public Class LicenseValidator
        ''' <summary>
        ''' Held for the whole of ValidateServerLicenseAsync, so only one server validation runs at
        ''' a time in the process.
        ''' </summary>
        Private Shared ReadOnly validationGate As New SemaphoreSlim(1, 1)
        ''' <summary>
        ''' Fields read from the license file. IsTokenMode records which file format produced them,
        ''' and so which server request is sent.
        ''' </summary>
        Private Class LicenseInfo
            Public Property LicenseType As String = ""
            Public Property UserName As String = ""
            Public Property UserEmail As String = ""
            Public Property CdKey As String = ""
            Public Property Expires As String = ""
            Public Property MachineId As String = ""
            Public Property LicenseToken As String = ""
            Public Property IsTokenMode As Boolean = False
        End Class
        ''' <summary>
        ''' Each failing check sets a user-facing message here. Only ValidateServerLicenseAsync
        ''' resets it, so after other calls it may still hold an older message.
        ''' </summary>
        Public Shared Property LastError As String = ""

        ''' <summary>
        ''' Offline checks only, and all must pass. The file must parse, its expiry must be an exact
        ''' yyyy-MM-dd date, and its machine ID must equal the current hardware ID ignoring case.
        ''' Today's local date must not be after the expiry date, so the expiry day itself still
        ''' passes.
        ''' </summary>
        Public Shared Function VerifyLocalLicense() As Boolean
            Try
                Dim info = ReadLocalLicenseInfo()

                If info Is Nothing Then
                    Return False
                End If

                Dim expDate As Date
                ' The format is strict and culture-invariant, so single-digit months or other
                ' separators fail here.
                If Not Date.TryParseExact(info.Expires, "yyyy-MM-dd", CultureInfo.InvariantCulture,
                                      DateTimeStyles.None, expDate) Then
                    LastError = "만료일 형식 오류: '" & info.Expires & "'"
                    Return False
                End If

                Dim hardwareId$ = LicenseHelper.GetHardwareId()

                If String.IsNullOrWhiteSpace(hardwareId) Then
                    LastError = "현재 장치 ID를 가져올 수 없습니다."
                    Return False
                End If

                If Not String.Equals(info.MachineId, hardwareId, StringComparison.OrdinalIgnoreCase) Then
                    LastError = "Machine ID 불일치."
                    Return False
                End If

                If Date.Now.Date > expDate.Date Then
                    LastError = "라이선스 만료."
                    Return False
                End If

                Return True

            Catch ex As Exception
                LastError = "로컬 검증 오류: " & ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Fallback for an unreachable server. It needs both the local checks and a fresh offline
        ''' cache entry; otherwise it sets a message saying a connection is required.
        ''' </summary>
        Private Shared Function AllowOfflineUse() As Boolean
            If VerifyLocalLicense() AndAlso OfflineLicenseCache.IsAllowed() Then Return True
            LastError = "서버에 연결할 수 없습니다. 최초 인증 또는 마지막 인증 후 24시간이 지난 경우 인터넷 연결이 필요합니다."
            Return False
        End Function
        ''' <summary>
        ''' Returns Nothing with LastError set when the file is missing, blank, or unreadable in
        ''' both formats.
        ''' </summary>
        Private Shared Function ReadLocalLicenseInfo() As LicenseInfo

            Dim licensePath$ = LicenseHelper.GetLicenseFilePath()

            If Not File.Exists(licensePath) Then
                LastError = "라이선스 파일이 없습니다." & Environment.NewLine & licensePath
                Return Nothing
            End If

            ' The trimmed text is the ciphertext for both formats and is also kept as LicenseToken
            ' in token mode.
            Dim encrypted$ = File.ReadAllText(licensePath, Encoding.UTF8).Trim()

            If String.IsNullOrWhiteSpace(encrypted) Then
                LastError = "라이선스 파일 내용이 비어 있습니다."
                Return Nothing
            End If

            ' The legacy format is tried first. Decrypted text with exactly five pipe-separated
            ' fields (name, email, CD key, expiry, machine ID) becomes a PAID license. A
            ' decryption failure or any other field count falls through to the token parser.
            Try
                Dim legacyPlain$ = LicenseHelper.AESDecrypt(encrypted)
                Dim legacyParts$() = legacyPlain.Split("|"c)

                If legacyParts.Length = 5 Then
                    Return New LicenseInfo With {
                        .LicenseType = "PAID",
                        .UserName = legacyParts(0).Trim(),
                        .UserEmail = legacyParts(1).Trim(),
                        .CdKey = legacyParts(2).Trim(),
                        .Expires = legacyParts(3).Trim(),
                        .MachineId = legacyParts(4).Trim(),
                        .LicenseToken = "",
                        .IsTokenMode = False
                    }
                End If
            Catch
            End Try

            ' Decrypts the same text again, this time expecting a JSON object.
            Dim payload = ParseTokenPayload(encrypted)

            If payload Is Nothing Then
                LastError = "라이선스 포맷 오류"
                Return Nothing
            End If

            ' Missing or null keys become empty strings through GetDictString, so only expiry and
            ' machine ID are checked for presence below.
            Dim result As New LicenseInfo With {
                .LicenseType = GetDictString(payload, "license_type"),
                .UserName = GetDictString(payload, "name"),
                .UserEmail = GetDictString(payload, "email"),
                .CdKey = GetDictString(payload, "cdkey"),
                .Expires = GetDictString(payload, "expires"),
                .MachineId = GetDictString(payload, "machine_id"),
                .LicenseToken = encrypted,
                .IsTokenMode = True
            }

            If String.IsNullOrWhiteSpace(result.Expires) Then
                LastError = "토큰에 만료일이 없습니다."
                Return Nothing
            End If

            If String.IsNullOrWhiteSpace(result.MachineId) Then
                LastError = "토큰에 Machine ID가 없습니다."
                Return Nothing
            End If

            Return result

        End Function
        ''' <summary>
        ''' Returns Nothing on any decryption or JSON failure; a JSON literal null also yields
        ''' Nothing.
        ''' </summary>
        Private Shared Function ParseTokenPayload(tokenText$) As Dictionary(Of String, Object)

            Try
                Dim decrypted$ = LicenseHelper.AESDecrypt(tokenText)
                Dim obj = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(decrypted)
                Return obj
            Catch
                Return Nothing
            End Try

        End Function
        ''' <summary>
        ''' Values go through Convert.ToString, so a numeric or boolean JSON value becomes its text
        ''' form.
        ''' </summary>
        Private Shared Function GetDictString(dict As Dictionary(Of String, Object), key$) As String

            If dict Is Nothing Then Return ""

            If dict.ContainsKey(key) AndAlso dict(key) IsNot Nothing Then
                Return Convert.ToString(dict(key)).Trim()
            End If

            Return ""
        End Function

        ''' <summary>
        ''' Returns an empty string when no license can be read. Legacy files always give PAID,
        ''' while tokens give their license_type upper-cased.
        ''' </summary>
        Public Shared Function GetCurrentLicenseType$()
            Try
                Dim info = ReadLocalLicenseInfo()
                If info Is Nothing Then Return ""
                Return If(info.LicenseType, "").Trim().ToUpperInvariant()
            Catch
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Repeats the local checks before contacting the server, so a locally invalid license
        ''' never reaches the network. Returns True only after the server answers with success true.
        ''' Timeouts, network failures and 5xx answers defer to AllowOfflineUse.
        ''' </summary>
        Public Shared Async Function ValidateServerLicenseAsync() As Task(Of Boolean)
            Await validationGate.WaitAsync()
            Try
                LastError = ""

                Dim info = ReadLocalLicenseInfo()

                If info Is Nothing Then Return False
                If Not VerifyLocalLicense() Then Return False

                Dim response As HttpResponseMessage

                Using client As New HttpClient()
                    ' A timeout surfaces as TaskCanceledException, which is handled below as an
                    ' offline case.
                    client.Timeout = TimeSpan.FromSeconds(10)

                    Dim url$
                    Dim json$

                    ' Token licenses send the stored token; legacy licenses send their identity
                    ' fields to a different endpoint. Both send the machine ID and a fixed program
                    ' version string.
                    If info.IsTokenMode Then
                        url = ServiceSettings.Endpoint("license/verify")

                        json = JsonConvert.SerializeObject(New Dictionary(Of String, String) From {
                            {"machine_id", info.MachineId},
                            {"license_token", info.LicenseToken},
                            {"program_version", "3.2.4"}
                        })
                    Else
                        url = ServiceSettings.Endpoint("verify")

                        json = JsonConvert.SerializeObject(New Dictionary(Of String, String) From {
                            {"name", info.UserName},
                            {"email", info.UserEmail},
                            {"cdkey", info.CdKey},
                            {"machine_id", info.MachineId},
                            {"program_version", "3.2.4"}
                        })
                    End If

                    Dim content As New StringContent(json, Encoding.UTF8, "application/json")

                    response = Await client.PostAsync(url, content)

                    Dim body$ = Await response.Content.ReadAsStringAsync()

                    If response.IsSuccessStatusCode Then

                        Dim jo = JObject.Parse(body)

                        ' A missing or false success flag is a definite rejection, so the offline
                        ' cache is cleared and later offline use is refused.
                        If jo("success") Is Nothing OrElse Not jo("success").Value(Of Boolean)() Then
                            OfflineLicenseCache.Clear()
                            LastError = "서버에서 라이선스를 승인하지 않았습니다."
                            Return False
                        End If

                        ' RecordSuccess hashes the license file only after any returned token is
                        ' saved, so the cached hash matches the file as it stands afterwards.
                        Dim issuedToken$ = jo("license_token")?.ToString()
                        If Not String.IsNullOrWhiteSpace(issuedToken) Then
                            LicenseWriter.SaveTrialLicenseToken(issuedToken)
                        End If
                        OfflineLicenseCache.RecordSuccess()
                        Return True

                    Else

                        ' Statuses of 500 or above count as an unreachable server. Any other
                        ' non-success status, such as 401 or 404, clears the cache and reports the
                        ' response body.
                        If CInt(response.StatusCode) >= 500 Then
                            Return AllowOfflineUse()
                        End If
                        OfflineLicenseCache.Clear()

                        LastError = "서버 검증 실패: " & body
                        Return False

                    End If

                End Using

            Catch ex As TaskCanceledException
                ' Timeouts and network failures fall back to the offline cache. Any other
                ' exception, including a JSON parse error on the body, fails without it.
                Return AllowOfflineUse()
            Catch ex As HttpRequestException
                Return AllowOfflineUse()
            Catch ex As Exception

                LastError = "서버 검증 오류: " & ex.Message
                Return False
            Finally
                ' Runs on every path, including the early returns, so the gate is always released.
                validationGate.Release()
            End Try
        End Function

    End Class
    ''' <summary>
    ''' Stores when the server last approved the license, protected with DPAPI under the current
    ''' user scope. It grants offline use within 24 hours of that approval.
    ''' </summary>
    Public NotInheritable Class OfflineLicenseCache
        Private Class CacheEntry
            Public Property LicenseHash As String
            Public Property VerifiedUtc As DateTime
            Public Property LastSeenUtc As DateTime
        End Class

        Private Shared ReadOnly CachePath As String = Path.Combine(ServiceSettings.CacheDirectory(), "online-verification.dat")
        ''' <summary>
        ''' Hashes the raw license file bytes, so any change to the file invalidates the cache. It
        ''' throws if the file is missing; every caller here catches that.
        ''' </summary>
        Private Shared Function LicenseHash() As String
            Using algorithm As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                Return Convert.ToBase64String(algorithm.ComputeHash(File.ReadAllBytes(LicenseHelper.GetLicenseFilePath())))
            End Using
        End Function
        Private Shared Sub Save(entry As CacheEntry)
            Directory.CreateDirectory(Path.GetDirectoryName(CachePath))
            Dim protectedBytes = Security.Cryptography.ProtectedData.Protect(Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(entry)), Nothing, Security.Cryptography.DataProtectionScope.CurrentUser)
            File.WriteAllBytes(CachePath, protectedBytes)
        End Sub
        Public Shared Sub RecordSuccess()
            Try
                Dim now = DateTime.UtcNow
                ' VerifiedUtc and LastSeenUtc start equal. If saving fails, the cache is deleted
                ' rather than left in its earlier state.
                Save(New CacheEntry With {.LicenseHash = LicenseHash(), .VerifiedUtc = now, .LastSeenUtc = now})
            Catch
                Clear()
            End Try
        End Sub
        Public Shared Function IsAllowed() As Boolean
            Try
                Dim protectedBytes = File.ReadAllBytes(CachePath)
                Dim bytes = Security.Cryptography.ProtectedData.Unprotect(protectedBytes, Nothing, Security.Cryptography.DataProtectionScope.CurrentUser)
                Dim entry = JsonConvert.DeserializeObject(Of CacheEntry)(Encoding.UTF8.GetString(bytes))
                Dim now = DateTime.UtcNow
                ' Rejects when the file hash differs or the clock reads earlier than either stored
                ' time. It also rejects when more than 24 hours have passed since VerifiedUtc:
                ' verified at 10:00 UTC, a check at 09:00 the next day passes, and one at 10:01
                ' fails.
                If entry Is Nothing OrElse entry.LicenseHash <> LicenseHash() OrElse now < entry.VerifiedUtc OrElse now < entry.LastSeenUtc OrElse (now - entry.VerifiedUtc) > TimeSpan.FromHours(24) Then Return False
                ' LastSeenUtc does not extend the 24-hour window. It only raises the floor, so a
                ' clock set earlier than the latest allowed check is refused.
                entry.LastSeenUtc = now
                Save(entry)
                Return True
            Catch
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Delete errors are swallowed, so Clear never throws.
        ''' </summary>
        Public Shared Sub Clear()
            Try
                If File.Exists(CachePath) Then File.Delete(CachePath)
            Catch
            End Try
        End Sub
    End Class
End Namespace
