Imports System.IO.Compression
Imports System.Threading
Imports System.Threading.Tasks
Imports TelraVik.Updater.TelraVik.Common

<Collection("process")>
Public Class UpdaterTests
    ''' <summary>
    ''' Entry name that the package zips use and that DownloadAsync is expected to return.
    ''' </summary>
    Private Const Installer As String = "TelraVik_Setup_v3.2.5.exe"

    <Fact>
    Public Async Function DownloadAsyncVerifiesAndExtractsTheServedInstaller() As Task
        Using mode As New TestMode()
            Dim packages = Directory.CreateDirectory(Path.Combine(mode.Root, "packages")).FullName
            Zip(Path.Combine(packages, "TelraVik_Setup_v3.2.5.zip"), Installer, "MZ 설치")
            Using server As New StandInServer(packages)
                ' The server's port is only known once it is running, so the server variable is
                ' replaced after TestMode set its default.
                mode.SetVariable("TELRAVIK_TEST_SERVER", server.BaseUrl)
                Dim release = Await UpdateService.CheckAsync(ProductVersion.Current, CancellationToken.None)
                Dim progress As New ProgressLog(), folder = Path.Combine(mode.Root, "a")
                Dim extracted = Await UpdateService.DownloadAsync(release, folder, progress, CancellationToken.None)
                Assert.Equal(Path.Combine(folder, Installer), extracted)
                Assert.Equal("MZ 설치", File.ReadAllText(extracted))
                ' Only the installer is left in the target folder, so the downloaded zip must be
                ' removed once it is extracted.
                Assert.Equal({Installer}, Directory.GetFiles(folder).Select(AddressOf Path.GetFileName))
                ' The last progress report must reach 100; earlier values are not checked.
                Assert.Equal(100, progress.Values.Last())

                ' Without an announced hash the one beside the package is used.
                release.Sha256 = Nothing
                Assert.True(File.Exists(Await UpdateService.DownloadAsync(release, Path.Combine(mode.Root, "b"), Nothing, CancellationToken.None)))

                release.Sha256 = New String("0"c, 64)
                ' A hash that the served package does not match must be refused with the
                ' verification message.
                Dim mismatch = Await Assert.ThrowsAsync(Of InvalidDataException)(Function() UpdateService.DownloadAsync(release, Path.Combine(mode.Root, "c"), Nothing, CancellationToken.None))
                Assert.Equal("설치파일 검증에 실패했습니다. 다시 다운로드해 주세요.", mismatch.Message)
                ' Nothing is extracted when verification fails.
                Assert.False(File.Exists(Path.Combine(mode.Root, "c", Installer)))
                ' The refused package is removed, so the next attempt into the same folder succeeds.
                release.Sha256 = Nothing
                Assert.True(File.Exists(Await UpdateService.DownloadAsync(release, Path.Combine(mode.Root, "c"), Nothing, CancellationToken.None)))
            End Using
        End Using
    End Function

    <Fact>
    Public Sub ExtractInstallerRefusesMissingDuplicateAndNonExecutableEntries()
        Using mode As New TestMode()
            Dim cases = {({"setup.exe"}, "올바른 설치파일이 없습니다."),
                         ({Installer, Installer}, "중복 설치파일입니다."),
                         ({Installer}, "실행 가능한 설치파일이 아닙니다.")}
            For Each item In cases
                Dim package = Path.Combine(mode.Root, Guid.NewGuid().ToString("N") & ".zip")
                ' SelectMany turns each entry name into a name and text pair, so the duplicate
                ' case writes two entries with the same name.
                Zip(package, item.Item1.SelectMany(Function(name) {name, "XX 설치"}).ToArray())
                ' The third case differs from the accepted download only in content starting with
                ' "XX" instead of "MZ", so that refusal rests on the content, not the name.
                Dim refused = Assert.Throws(Of InvalidDataException)(Function() UpdateService.ExtractInstaller(package, Directory.CreateDirectory(package & ".out").FullName, "3.2.5"))
                Assert.Equal(item.Item2, refused.Message)
                ' A refused package leaves its output folder empty.
                Assert.Empty(Directory.GetFiles(package & ".out"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ParseReleaseRefusesAnotherHostAndAMisnamedPackage()
        Using New TestMode()
            Dim json = "{""version"":""3.2.5"",""download_url"":""packages/TelraVik_Setup_v3.2.5.zip""}"
            Assert.Equal("http://127.0.0.1:9/packages/TelraVik_Setup_v3.2.5.zip", UpdateService.ParseRelease(json, "3.2.4").DownloadUri.AbsoluteUri)
            ' An absolute address on another host is refused.
            Dim foreign = Assert.Throws(Of InvalidDataException)(Function() UpdateService.ParseRelease(json.Replace("packages/", "http://127.0.0.2:9/"), "3.2.4"))
            Assert.Equal("공식 업데이트 주소가 아닙니다.", foreign.Message)
            ' A package name that names 3.2.6 while the version is 3.2.5 is refused.
            Dim misnamed = Assert.Throws(Of InvalidDataException)(Function() UpdateService.ParseRelease(json.Replace("v3.2.5.zip", "v3.2.6.zip"), "3.2.4"))
            Assert.Equal("설치파일 이름과 버전이 일치하지 않습니다.", misnamed.Message)
        End Using
    End Sub

    ''' <summary>Writes a zip from pairs of entry name and text.</summary>
    Private Shared Sub Zip(package As String, ParamArray pairs As String())
        Using archive As New ZipArchive(File.Create(package), ZipArchiveMode.Create)
            ' Reads the arguments two at a time, so the count must be even.
            For index = 0 To pairs.Length - 1 Step 2
                Using writer As New StreamWriter(archive.CreateEntry(pairs(index)).Open())
                    writer.Write(pairs(index + 1))
                End Using
            Next
        End Using
    End Sub

    ''' <summary>Keeps each reported value, on the reporting thread.</summary>
    Private NotInheritable Class ProgressLog
        Implements IProgress(Of Integer)
        Public ReadOnly Values As New List(Of Integer)
        Public Sub Report(value As Integer) Implements IProgress(Of Integer).Report
            Values.Add(value)
        End Sub
    End Class
End Class
