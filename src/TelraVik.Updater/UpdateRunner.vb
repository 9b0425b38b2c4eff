Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' The update runner's start: asks the server for a newer release, offers it, downloads it with
''' its progress shown and starts the extracted installer.
''' </summary>
Module UpdateRunner

    Private Const Title As String = "TelraVik 업데이트"

    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        Try
            ' CheckAsync is waited on synchronously before any window exists, and every await
            ' inside it uses ConfigureAwait(False), so blocking this thread here does not
            ' deadlock.
            Dim release = UpdateService.CheckAsync(ProductVersion.Current, CancellationToken.None).GetAwaiter().GetResult()
            ' Nothing means no valid, newer version was announced. A server, network or parse
            ' failure throws into the outer Catch instead.
            If release Is Nothing Then
                MessageBox.Show("현재 최신 버전(" & ProductVersion.Current & ")을 사용하고 있습니다.", Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If MessageBox.Show("새 버전 " & release.Version & "이(가) 있습니다." & Environment.NewLine & Environment.NewLine &
                               release.Summary & Environment.NewLine & Environment.NewLine & "지금 업데이트하시겠습니까?",
                               Title, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

            Dim window As New Form() With {.Text = Title & " - " & release.Version & " 다운로드 중", .Width = 420, .Height = 110,
                                           .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .StartPosition = FormStartPosition.CenterScreen}
            Dim bar As New ProgressBar() With {.Dock = DockStyle.Fill}
            Dim cancellation As New CancellationTokenSource()
            window.Controls.Add(bar)
            ' Closing the window cancels the download.
            AddHandler window.FormClosing, Sub() cancellation.Cancel()
            ' The download starts only after Application.Run has shown the window, so the Progress
            ' below captures the form's context and sets bar.Value on the UI thread.
            AddHandler window.Shown,
                Async Sub()
                    Try
                        ' A fresh folder for each run keeps DownloadAsync's FileMode.CreateNew
                        ' from meeting files left by an earlier run.
                        Dim folder = Path.Combine(Path.GetTempPath(), "TelraVik_Update_" & Guid.NewGuid().ToString("N"))
                        Dim installer = Await UpdateService.DownloadAsync(release, folder, New Progress(Of Integer)(Sub(value) bar.Value = value), cancellation.Token)
                        Process.Start(installer)
                    Catch ex As Exception
                        ' When the user closes the window, the token is cancelled, so the
                        ' resulting exception is not reported as a failure.
                        If cancellation.IsCancellationRequested Then Return
                        ShowFailure(ex)
                    End Try
                    ' Closing the window ends Application.Run, and Main then returns.
                    window.Close()
                End Sub
            Application.Run(window)
        Catch ex As Exception
            ShowFailure(ex)
        End Try
    End Sub

    Private Sub ShowFailure(ex As Exception)
        MessageBox.Show("업데이트를 진행하지 못했습니다." & Environment.NewLine & ex.Message, Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

End Module
