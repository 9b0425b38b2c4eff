' Decides which features a trial build blocks. The policy starts from the built-in defaults, can
' be replaced once per process from an encrypted cache file, and can be replaced again by a JSON
' document fetched from the service. Every public member except CanonicalFeature and IsHelpFeature
' runs EnsureInitialized before it reads shared state. TryParse validates both cached and
' downloaded documents. RefreshAsync swaps the set under the same lock that readers take, then
' writes the document back to the cache, protected for the current user.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Management
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Tasks
Imports Newtonsoft.Json.Linq

Namespace TelraVik.Common
Public NotInheritable Class UpdateRelease
    Public Property Version As String
    Public Property Summary As String
    Public Property DownloadUri As Uri
    Public Property Sha256 As String
End Class

Public NotInheritable Class TrialFeaturePolicy
    ''' <summary>
    ''' gate guards blocked, revisionValue, sourceValue and initialized. refreshGate lets only one
    ''' RefreshAsync run at a time without blocking a thread while it waits.
    ''' </summary>
    Private Shared ReadOnly gate As New Object()
    Private Shared ReadOnly refreshGate As New SemaphoreSlim(1, 1)
    Private Shared initialized As Boolean
    Private Shared blocked As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Shared revisionValue As String = "built-in-3.2.0"
    Private Shared sourceValue As String = "built-in"

    Public Shared Function CanonicalFeature(value As String) As String
        Return FeatureCatalogGenerated.CanonicalFeature(value)
    End Function

    Public Shared Function IsHelpFeature(value As String) As Boolean
        Return FeatureCatalogGenerated.HelpFeatures.Contains(CanonicalFeature(value))
    End Function

    Private Shared Function DefaultFeatures() As HashSet(Of String)
        Return New HashSet(Of String)(FeatureCatalogGenerated.DefaultBlocked, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns False on any failure, including parse exceptions. Revision may already be assigned
    ''' when a later check fails, so callers read the outputs only after a True result.
    ''' </summary>
    Private Shared Function TryParse(document As String, ByRef features As HashSet(Of String), ByRef revision As String) As Boolean
        Try
            If document Is Nothing OrElse document.Length > 65536 Then Return False
            ' Strips a leading U+FEFF byte-order mark so that documents saved with one still
            ' parse.
            Dim root = JObject.Parse(document.TrimStart(Convert.ToChar(65279)))
            If root("schemaVersion") Is Nothing OrElse root("schemaVersion").Type <> JTokenType.Integer OrElse CInt(root("schemaVersion")) <> 1 Then Return False

            If root("revision") Is Nothing OrElse root("revision").Type <> JTokenType.String Then Return False
            revision = CStr(root("revision")).Trim()
            If revision.Length = 0 OrElse revision.Length > 100 Then Return False
            Dim blockedArray = TryCast(root("blockedFeatures"), JArray)
            If blockedArray Is Nothing OrElse blockedArray.Count > 256 Then Return False
            features = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each token In blockedArray
                If token.Type <> JTokenType.String Then Return False
                Dim value = CStr(token).Trim()
                ' A name must start with a letter and be at most 80 characters long. A single bad
                ' entry rejects the whole document.
                If Not Regex.IsMatch(value, "\A[A-Za-z][A-Za-z0-9_]{0,79}\z") Then Return False
                ' Help features are dropped so they can never be blocked, and aliases are stored
                ' under their canonical name.
                If Not IsHelpFeature(value) Then features.Add(CanonicalFeature(value))
            Next

            Dim labels = TryCast(root("featureLabels"), JObject)
            If labels Is Nothing Then Return False
            Dim labelFeatures As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each label In labels.Properties()
                labelFeatures.Add(CanonicalFeature(label.Name))
            Next
            ' For example, if featureLabels lacks "MASS", then MASS stays blocked even when
            ' blockedFeatures omits it. A policy can unblock a default feature only by labelling
            ' it.
            For Each feature In FeatureCatalogGenerated.DefaultBlocked
                If Not labelFeatures.Contains(feature) Then features.Add(feature)
            Next
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Shared Function CachePath() As String
        Return Path.Combine(ServiceSettings.CacheDirectory(), "trial-feature-policy.dat")
    End Function

    ''' <summary>
    ''' Defaults are set first so that a missing, oversized, undecryptable or invalid cache leaves
    ''' them in place. initialized is set even then, so the cache is read at most once per process.
    ''' </summary>
    Private Shared Sub EnsureInitialized()
        SyncLock gate
            If initialized Then Return
            blocked = DefaultFeatures()
            Try
                Dim path = CachePath()
                If File.Exists(path) AndAlso New FileInfo(path).Length <= 131072 Then
                    Dim document = Encoding.UTF8.GetString(ProtectedData.Unprotect(File.ReadAllBytes(path), Nothing, DataProtectionScope.CurrentUser))
                    Dim parsedFeatures As HashSet(Of String) = Nothing
                    Dim parsedRevision As String = Nothing
                    If TryParse(document, parsedFeatures, parsedRevision) Then
                        blocked = parsedFeatures
                        revisionValue = parsedRevision
                        sourceValue = "cache"
                    End If
                End If
            Catch
            End Try
            initialized = True
        End SyncLock
    End Sub

    Public Shared Function IsBlocked(feature As String) As Boolean
        ' Help features are answered before initialization, so they never trigger a cache read.
        If IsHelpFeature(feature) Then Return False
        EnsureInitialized()
        SyncLock gate
            ' The lock matters because RefreshAsync replaces the set reference concurrently.
            Return blocked.Contains(CanonicalFeature(feature))
        End SyncLock
    End Function

    Public Shared ReadOnly Property Revision As String
        Get
            EnsureInitialized()
            SyncLock gate
                Return revisionValue
            End SyncLock
        End Get
    End Property

    Public Shared ReadOnly Property Source As String
        Get
            EnsureInitialized()
            SyncLock gate
                Return sourceValue
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns True once a downloaded document is validated and applied, even if writing the cache
    ''' then fails. On False the current policy is unchanged.
    ''' </summary>
    Public Shared Async Function RefreshAsync() As Task(Of Boolean)
        EnsureInitialized()
        Await refreshGate.WaitAsync().ConfigureAwait(False)
        Try
            ' Redirects are not followed. The 65536-byte buffer limit matches the length limit in
            ' TryParse, so larger responses fail here rather than there.
            Using handler As New HttpClientHandler With {.AllowAutoRedirect = False}
                Using client As New HttpClient(handler)
                    client.Timeout = TimeSpan.FromSeconds(5)
                    client.MaxResponseContentBufferSize = 65536
                    client.DefaultRequestHeaders.CacheControl = New System.Net.Http.Headers.CacheControlHeaderValue With {.NoCache = True}
                    ' The tick-count query value makes each URL unique, to get past intermediate
                    ' caches.
                    Dim document = Await client.GetStringAsync(ServiceSettings.Endpoint("trial-feature-policy.json") & "?t=" & DateTime.UtcNow.Ticks.ToString()).ConfigureAwait(False)
                    Dim features As HashSet(Of String) = Nothing
                    Dim revision As String = Nothing
                    If Not TryParse(document, features, revision) Then Return False
                    ' The whole set is replaced rather than edited, so readers see either the old
                    ' policy or the new one.
                    SyncLock gate
                        blocked = features
                        revisionValue = revision
                        sourceValue = "server"
                    End SyncLock
                    Try
                        Dim target = CachePath()
                        Directory.CreateDirectory(Path.GetDirectoryName(target))
                        ' Writing to a uniquely named temporary file first means a failed write
                        ' leaves the existing cache intact. The Finally block removes the
                        ' temporary file if it is still there.
                        Dim temp = target & "." & Guid.NewGuid().ToString("N") & ".tmp"
                        Try
                            File.WriteAllBytes(temp, ProtectedData.Protect(Encoding.UTF8.GetBytes(document), Nothing, DataProtectionScope.CurrentUser))
                            If File.Exists(target) Then
                                File.Replace(temp, target, Nothing)
                            Else
                                File.Move(temp, target)
                            End If
                        Finally
                            If File.Exists(temp) Then File.Delete(temp)
                        End Try
                    Catch
                    End Try
                    Return True
                End Using
            End Using
        Catch ex As Exception
            ' Network, timeout and size errors are recorded and reported as False.
            ServiceSettings.RecordTestEvent("trial-policy-error=" & ex.GetType().Name & ": " & ex.Message)
            Return False
        Finally
            ' The release runs on every exit, including the early Return False after a failed
            ' parse.
            refreshGate.Release()
        End Try
    End Function
End Class
End Namespace
