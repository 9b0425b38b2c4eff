Imports System.Configuration.Install
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports TelraVik.Common.TelraVik.Common
Imports TelraVik.Registration

<Collection("process")>
Public Class RegistrationTests
    ''' <summary>
    ''' Exact text the tests expect in the form's status labels whenever the server at
    ''' server.BaseUrl refuses a request; it is compared verbatim, so any wording change in the form
    ''' must be made here too.
    ''' </summary>
    Private Const Refusal = "라이선스 서버가 요청을 거절했습니다."

    <Fact>
    Public Sub TemporaryNamesAreFlagged()
        For Each name In {" T e s t ", "테스트", "QWERTY", "12345", "ㄱㄴㅏ", "aaa", "가가가가"}
            Assert.True(Form1.IsTemporaryName(name), name)
        Next
        For Each name In {"홍길동", "aa", "test1", "김 철수", "ab12"}
            Assert.False(Form1.IsTemporaryName(name), name)
        Next
    End Sub

    <Fact>
    Public Sub EmailCodeRequestAndCheckShowTheServerRefusal()
        ' The Using block creates the server first, then TestMode pointed at its BaseUrl, then the
        ' form. Disposal runs in reverse, so the form is gone before the mode and the server are
        ' torn down.
        Using server As New StandInServer(), mode As New TestMode(server.BaseUrl), form As New Form1()
            Drive(form, Async Function()
                            form.txtName.Text = "홍길동"
                            form.txtEmail.Text = "hong@example.com"
                            ' txtEmailCode, btnEmailVerify and lblEmailState are reached through
                            ' Part by reflection, while txtName, txtEmail and btnTrial are used
                            ' directly.
                            Part(Of TextBox)(form, "txtEmailCode").Text = "123456"
                            ' Awaiting Click waits until the request has ended, so the label read
                            ' next holds the server's answer.
                            Await Click(form, Part(Of Button)(form, "btnEmailVerify"))
                            Assert.Equal(Refusal, Part(Of Label)(form, "lblEmailState").Text)
                            Assert.False(form.btnTrial.Enabled)

                            ' A new email voids the state; the code request is refused as well.
                            form.txtEmail.Text = "kim@example.com"
                            ' Only editing the email, with no click, must already clear the
                            ' earlier refusal from the email state label.
                            Assert.NotEqual(Refusal, Part(Of Label)(form, "lblEmailState").Text)
                            Await Click(form, Part(Of Button)(form, "btnEmailSend"))
                            Assert.Equal(Refusal, Part(Of Label)(form, "lblEmailState").Text)
                            Assert.False(form.btnTrial.Enabled)
                            ' After a refused send, the send button must be usable again so the
                            ' user can retry.
                            Assert.True(Part(Of Button)(form, "btnEmailSend").Enabled)
                        End Function)
        End Using
    End Sub

    <Fact>
    Public Sub CdKeyRegistrationShowsTheServerRefusal()
        Using server As New StandInServer(), mode As New TestMode(server.BaseUrl), form As New Form1()
            Drive(form, Async Function()
                            form.txtName.Text = "홍길동"
                            form.txtEmail.Text = "hong@example.com"
                            form.txtCdKey.Text = "ABCD-1234-EFGH"
                            Await Click(form, form.btnRegister)
                            Assert.Equal(Refusal, form.lblStatus.Text)
                            ' A refused registration must not leave a licence file behind.
                            Assert.False(File.Exists(LicenseHelper.GetLicenseFilePath()))
                        End Function)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyFieldsAreRefusedWithoutARequest()
        ' TestMode gets no server URL here, because every click in this test must be refused
        ' before any request is made.
        Using mode As New TestMode(), form As New Form1()
            ' The script is a plain Function returning Task.CompletedTask, because Local completes
            ' each click synchronously.
            Drive(form, Function()
                            Dim send = Part(Of Button)(form, "btnEmailSend")
                            ' The checks are reached in order: name first, then email format, then
                            ' CD-KEY. Each later message only appears once the earlier fields
                            ' pass, and the send and register buttons word the missing-name
                            ' message differently.
                            Local(form, send, "사용자 이름을 입력해 주세요.")
                            Local(form, form.btnRegister, "이름을 입력해 주세요.")
                            form.txtName.Text = "홍길동"
                            form.txtEmail.Text = "hong@example"
                            Local(form, send, "유효한 이메일을 입력해 주세요.")
                            Local(form, form.btnRegister, "유효한 이메일을 입력해 주세요.")
                            form.txtEmail.Text = "hong@example.com"
                            Local(form, form.btnRegister, "CD-KEY를 입력해 주세요.")
                            Return Task.CompletedTask
                        End Function)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheDialogAbortsTheInstall()
        ' This is a WinForms timer, so its ticks run on the UI thread inside the installer's modal
        ' loop. It polls every 10 ms for the dialog.
        Using mode As New TestMode(), closer As New Timer() With {.Interval = 10}
            AddHandler closer.Tick, Sub(sender, e)
                                        Dim dialog = Application.OpenForms.OfType(Of Form1)().FirstOrDefault()
                                        ' The timer waits until a Form1 is actually visible. It
                                        ' stops before clicking, so the close button is pressed
                                        ' only once.
                                        If dialog Is Nothing OrElse Not dialog.Visible Then Return
                                        closer.Stop()
                                        dialog.btnClose.PerformClick()
                                    End Sub
            closer.Start()
            ' Install gets an empty Hashtable as its saved state. Closing the dialog must surface
            ' as an InstallException carrying the cancellation message below.
            Dim failure = Assert.Throws(Of InstallException)(Sub() Call New LicenseInstaller().Install(New Hashtable()))
            Assert.Equal("설치가 취소되었습니다. 유효한 라이선스를 입력해 주세요.", failure.Message)
        End Using
    End Sub

    ''' <summary>Shows the dialog and runs the script once it is on screen, then closes it.</summary>
    Private Shared Sub Drive(form As Form1, script As Func(Of Task))
        ' The script runs inside an Async Sub event handler, whose exceptions would never reach
        ' this method. The failure is therefore captured here and rethrown after ShowDialog
        ' returns, keeping its original stack trace.
        Dim failure As ExceptionDispatchInfo = Nothing
        AddHandler form.Shown, Async Sub(sender, e)
                                   Try
                                       Await script()
                                   Catch ex As Exception
                                       failure = ExceptionDispatchInfo.Capture(ex)
                                   Finally
                                       ' Closing in Finally ends ShowDialog's modal loop whether
                                       ' the script passed or failed, so the test cannot hang on a
                                       ' failed assertion.
                                       form.Close()
                                   End Try
                               End Sub
        form.ShowDialog()
        failure?.Throw()
    End Sub

    ''' <summary>Clicks a button that sends a request, and completes when the dialog is idle again.</summary>
    Private Shared Function Click(form As Form1, button As Button) As Task
        ' RunContinuationsAsynchronously keeps the awaiting script from resuming inside the
        ' EnabledChanged handler, while the form is still changing its controls.
        Dim idle As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        ' The helper treats btnClose becoming enabled again as the sign that the request has
        ' finished.
        AddHandler form.btnClose.EnabledChanged, Sub(sender, e)
                                                     If form.btnClose.Enabled Then idle.TrySetResult(True)
                                                 End Sub
        button.PerformClick()
        ' A quick reply can end the request before PerformClick returns.
        Return If(form.btnClose.Enabled, Task.CompletedTask, idle.Task)
    End Function

    ''' <summary>Clicks a button whose check refuses locally: the message shows and nothing is sent.</summary>
    Private Shared Sub Local(form As Form1, button As Button, message As String)
        ' The label is cleared first, so a message left over from an earlier click cannot satisfy
        ' the assertion.
        form.lblStatus.Text = ""
        button.PerformClick()
        Assert.Equal(message, form.lblStatus.Text)
        ' btnClose still being enabled shows that no request was started.
        Assert.True(form.btnClose.Enabled)
    End Sub

    Private Shared Function Part(Of T)(form As Form1, name As String) As T
        ' GetField returns Nothing for a wrong name, so a typo fails here with a
        ' NullReferenceException. A field of another type fails in CType.
        Return CType(GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), T)
    End Function
End Class
