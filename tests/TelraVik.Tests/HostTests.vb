Imports System.Diagnostics
Imports System.IO.Compression
Imports System.Threading.Tasks
Imports TelraVik.Common.TelraVik.Common

''' <summary>The add-in's start as a user meets it: TelraVik.xlsm opened in the Excel host.</summary>
<Collection("process")>
Public Class HostTests

    <Fact>
    Public Sub OpeningTelraVikShowsTheLicenceFailureAndNoTab()
        ' TestMode receives the server's base URL when it is built; the update test below sets
        ' TELRAVIK_TEST_SERVER itself, after its server exists.
        Using server As New StandInServer(), mode As New TestMode(server.BaseUrl)
            Dim session As New HostSession()
            Dim other = HostSession.MainWorkbook(mode.Root, "공정표.xlsm")
            ' The other workbook is opened ahead of TelraVik.xlsm, so the single message asserted
            ' below also shows that the earlier workbook raised none.
            session.Run({other, HostSession.MainWorkbook(mode.Root)},
                        Function(host)
                            ' Only TelraVik.xlsm is checked, and without a licence the check fails.
                            Assert.Equal({"구독 인증 실패: " & LicenseValidator.LastError}, session.Messages)
                            Assert.StartsWith("라이선스 파일이 없습니다.", LicenseValidator.LastError)
                            Assert.Empty(host.Tabs.TabPages)

                            ' Activating the other workbook must neither add a second message nor
                            ' create a tab, yet excel-validation.log still records the activation.
                            host.App.Workbooks("공정표.xlsm").Activate()
                            Assert.Single(session.Messages)
                            Assert.Empty(host.Tabs.TabPages)
                            Assert.Contains("activate=공정표.xlsm; request=3", File.ReadAllText(Path.Combine(mode.Root, "excel-validation.log")))
                            ' The lambda does no waiting, so it hands Run an already completed
                            ' task.
                            Return Task.CompletedTask
                        End Function)
        End Using
    End Sub

    <Fact>
    Public Sub ActivatingTelraVikStartsTheUpdateRunnerForANewerRelease()
        Using mode As New TestMode()
            Dim packages = Directory.CreateDirectory(Path.Combine(mode.Root, "packages")).FullName
            ' The archive and its entry carry 3.2.5 in their names, and the entry's text begins
            ' with MZ, the marker that opens Windows executables.
            Using archive As New ZipArchive(File.Create(Path.Combine(packages, "TelraVik_Setup_v3.2.5.zip")), ZipArchiveMode.Create),
                  writer As New StreamWriter(archive.CreateEntry("TelraVik_Setup_v3.2.5.exe").Open())
                writer.Write("MZ 설치")
            End Using
            Using server As New StandInServer(packages)
                ' Both variables are set before Run starts the host.
                mode.SetVariable("TELRAVIK_TEST_SERVER", server.BaseUrl)
                mode.SetVariable("TELRAVIK_TEST_UPDATE_LAUNCH", "1")
                Call New HostSession().Run({HostSession.MainWorkbook(mode.Root)},
                    Async Function(host)
                        Dim log = Await HostSession.Logged(mode.Root, "update-prompt-ready")
                        ' The pid is the text after update-runner-pid= up to the next line feed;
                        ' for example, update-runner-pid=4120 yields 4120.
                        Dim pid = CInt(log.Split({"update-runner-pid="}, StringSplitOptions.None)(1).Split(ChrW(10))(0).Trim())
                        ' The runner is killed so it does not outlive the test, and Using then
                        ' releases the Process handle.
                        Using runner = Process.GetProcessById(pid)
                            runner.Kill()
                        End Using
                        Assert.Contains("update-runner-source=" & Path.Combine(HostSession.Folder, "TelraVik.Updater.exe"), log)
                    End Function)
            End Using
        End Using
    End Sub
End Class
