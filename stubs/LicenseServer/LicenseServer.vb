' Stand-in for the licence and update server, which is not here. Every licence endpoint refuses;
' the update endpoints serve the newest TelraVik_Setup_v<x.y.z>.zip of a package folder.
' Start: mono LicenseServer.StandIn.exe <port> [package folder]
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

''' <summary>
''' Serves one HTTP request at a time on a loopback port and prints its base URL once it is
''' listening. Each listed licence path gets a 403 refusal. api/update describes the
''' highest-versioned package with its SHA-256 hash and its notes. packages/ returns only such a
''' package lying directly in the folder, or its hash. Every other path gets a 404. Errors from
''' Answer are written to stderr, and the Finally block closes each response so the loop keeps
''' running.
''' </summary>
Module LicenseServer
    Private ReadOnly LicensePaths As String() = {
        "trial/email/request", "trial/email/verify", "trial/register", "verify", "license/verify", "trial-feature-policy.json"
    }
    Private packageFolder As String

    Function Main(args As String()) As Integer
        Dim port As Integer
        If args.Length < 1 OrElse args.Length > 2 OrElse Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("사용법: LicenseServer.StandIn.exe <포트> [배포 폴더]")
            Return 2
        End If
        If args.Length = 2 Then packageFolder = Path.GetFullPath(args(1))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("http://127.0.0.1:" & port & "/")
        Do
            Dim context = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
            Finally
                context.Response.Close()
            End Try
        Loop
    End Function

    Private Sub Answer(context As HttpListenerContext)
        Dim name = context.Request.Url.AbsolutePath.TrimStart("/"c)
        If LicensePaths.Contains(name) Then
            Send(context, 403, "application/json", JsonConvert.SerializeObject(New With {
                .success = False, .msg = "라이선스 서버가 요청을 거절했습니다."}))
        ElseIf name = "api/update" AndAlso Newest() IsNot Nothing Then
            ' The release notes are the optional TelraVik_Setup_v<x.y.z>.txt beside the package:
            ' its first line is the summary, the other lines are the changes.
            Dim package = Newest(), version = VersionOf(package).ToString(), notes = Path.ChangeExtension(package, ".txt")
            Dim lines = If(System.IO.File.Exists(notes), System.IO.File.ReadAllLines(notes).Where(Function(l) l.Trim() <> "").ToArray(), {"TelraVik " & version & " 업데이트"})
            Send(context, 200, "application/json", JsonConvert.SerializeObject(New With {
                .version = version,
                .download_url = "packages/" & Path.GetFileName(package),
                .sha256 = Hash(package),
                .summary = lines.FirstOrDefault(),
                .changes = New With {.changes = lines.Skip(1)}}))
        ElseIf name.StartsWith("packages/") AndAlso Served(name.Substring(9)) Then
            Dim file = Path.Combine(packageFolder, name.Substring(9))
            If file.EndsWith(".sha256.txt") Then
                Send(context, 200, "text/plain", Hash(file.Substring(0, file.Length - 11)))
            Else
                context.Response.ContentType = "application/zip"
                context.Response.ContentLength64 = New FileInfo(file).Length
                Using input = System.IO.File.OpenRead(file)
                    input.CopyTo(context.Response.OutputStream)
                End Using
            End If
        Else
            Send(context, 404, "application/json", JsonConvert.SerializeObject(New With {.success = False, .msg = "없는 주소입니다."}))
        End If
    End Sub

    ''' <summary>The newest package of the folder by version, or Nothing.</summary>
    Private Function Newest() As String
        If packageFolder Is Nothing OrElse Not Directory.Exists(packageFolder) Then Return Nothing
        Return Directory.GetFiles(packageFolder, "TelraVik_Setup_v*.zip").
            Where(Function(f) VersionOf(f) IsNot Nothing).
            OrderByDescending(Function(f) VersionOf(f)).FirstOrDefault()
    End Function

    Private Function VersionOf(package As String) As Version
        Dim match = Regex.Match(Path.GetFileName(package), "\ATelraVik_Setup_v([0-9]+\.[0-9]+\.[0-9]+)\.zip\z")
        Return If(match.Success, New Version(match.Groups(1).Value), Nothing)
    End Function

    ''' <summary>A package of the folder, or its hash file.</summary>
    Private Function Served(file As String) As Boolean
        Dim package = If(file.EndsWith(".sha256.txt"), file.Substring(0, file.Length - 11), file)
        Return packageFolder IsNot Nothing AndAlso VersionOf(package) IsNot Nothing AndAlso
               Path.GetFileName(package) = package AndAlso System.IO.File.Exists(Path.Combine(packageFolder, package))
    End Function

    Private Function Hash(file As String) As String
        Using stream = System.IO.File.OpenRead(file), algorithm = SHA256.Create()
            Return BitConverter.ToString(algorithm.ComputeHash(stream)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Private Sub Send(context As HttpListenerContext, status As Integer, type As String, body As String)
        Dim bytes = Encoding.UTF8.GetBytes(body)
        context.Response.StatusCode = status
        context.Response.ContentType = type & "; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub
End Module
