' A registration dialog that lets a user start a trial after proving control of an email address,
' or register with a CD-KEY, by posting JSON to service endpoints and saving the license token
' that comes back. The Load handler builds the layout and wires the events. SendEmailCode asks the
' server to mail a code, and VerifyEmailCode trades the six-digit code for a verification token
' with an expiry. RefreshEmailButtons runs on a one-second timer and on text changes, and enables
' buttons from that token state and the resend cooldown. Every request handler returns early while
' registrationBusy is set, so only one request runs at a time, and a successful trial or
' registration sets DialogResult to OK before closing.
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports TelraVik.Common.TelraVik.Common

Public Class Form1
    Inherits System.Windows.Forms.Form

    Private ReadOnly txtEmailCode As New System.Windows.Forms.TextBox()
    Private ReadOnly btnEmailSend As New System.Windows.Forms.Button()
    Private ReadOnly btnEmailVerify As New System.Windows.Forms.Button()
    Private ReadOnly lblEmailState As New System.Windows.Forms.Label()
    ''' <summary>
    ''' Ticks once a second so the resend countdown updates and an expired token is noticed without
    ''' user input.
    ''' </summary>
    Private ReadOnly emailTimer As New System.Windows.Forms.Timer()
    ''' <summary>
    ''' Server-issued verification token; empty means no proof. It counts only together with
    ''' verifiedEmail and tokenExpires, as checked in HasEmailProof.
    ''' </summary>
    Private emailToken As String = ""
    Private verifiedEmail As String = ""
    Private tokenExpires As DateTime = DateTime.MinValue
    ''' <summary>
    ''' UTC instant before which the send button stays disabled; MinValue means no cooldown.
    ''' </summary>
    Private resendAfter As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Last name the user accepted in the confirmation dialog although it looked temporary. Keeping
    ''' it stops the dialog reappearing for the same name, and it feeds the name_confirmed field
    ''' sent to the server.
    ''' </summary>
    Private confirmedName As String = ""
    ''' <summary>
    ''' True while a server request is in flight; the handlers, the button states and OnFormClosing
    ''' all read it.
    ''' </summary>
    Private registrationBusy As Boolean

    ''' <summary>
    ''' While busy, a user close is cancelled unless DialogResult is already set. The success paths
    ''' set DialogResult to OK before calling Close, so their own close still goes through, and
    ''' other close reasons such as system shutdown are not blocked.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If registrationBusy AndAlso e.CloseReason = CloseReason.UserClosing AndAlso
           DialogResult = DialogResult.None Then
            e.Cancel = True
            Return
        End If
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Builds the whole layout in code. Controls.Clear empties the form first, so each control ends
    ''' up in exactly one place: the three-column table below.
    ''' </summary>
    Private Sub ConfigureTrialEmailUi()
        SuspendLayout()
        Text = "TelraVik 라이선스 등록"
        Font = New System.Drawing.Font("맑은 고딕", 10.0!)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        ClientSize = New System.Drawing.Size(620, 430)
        ' Captures the outer size produced by the ClientSize above, so the window cannot be shrunk
        ' below its initial layout.
        MinimumSize = Size
        Controls.Clear()

        Dim mainLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(20),
            .ColumnCount = 3,
            .RowCount = 9
        }
        ' Fixed label column, stretching input column, and fixed column for the email buttons.
        ' Rows that have no button use SetColumnSpan to cover the third column.
        mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 108))
        mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 136))
        ' One absolute height per row. Rows 0 to 7 receive controls in the Add calls below.
        Dim rowHeights() As Integer = {42, 42, 42, 46, 30, 42, 50, 65, 0}
        For Each h In rowHeights
            mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, h))
        Next

        lblName.Text = "사용자 이름"
        lblEmail.Text = "이메일"
        lblPrompt.Text = "CD-KEY"
        For Each lbl As Label In New Label() {lblName, lblEmail, lblPrompt}
            lbl.AutoSize = True
            lbl.Anchor = AnchorStyles.Left
            lbl.Margin = New Padding(0, 0, 8, 0)
        Next
        For Each box As TextBox In New TextBox() {txtName, txtEmail, txtEmailCode, txtCdKey}
            box.Dock = DockStyle.Fill
            box.Margin = New Padding(0, 5, 8, 5)
        Next
        txtName.MaxLength = 100
        txtEmail.MaxLength = 254
        ' Six characters match the ^[0-9]{6}$ check that enables the verify button.
        txtEmailCode.MaxLength = 6
        txtEmailCode.AccessibleName = "이메일 인증번호"

        ' Tab order follows the intended flow: name, email, send code, code, verify, key, then the
        ' action buttons.
        txtName.TabIndex = 0
        txtEmail.TabIndex = 1
        btnEmailSend.TabIndex = 2
        txtEmailCode.TabIndex = 3
        btnEmailVerify.TabIndex = 4
        txtCdKey.TabIndex = 5
        btnTrial.TabIndex = 6
        btnRegister.TabIndex = 7
        btnClose.TabIndex = 8

        btnEmailSend.Text = "인증번호 받기"
        btnEmailVerify.Text = "인증 확인"
        For Each btn As Button In New Button() {btnEmailSend, btnEmailVerify}
            btn.Dock = DockStyle.Fill
            btn.Margin = New Padding(0, 2, 0, 4)
        Next
        lblEmailState.Text = "체험판과 신규 CD-KEY 등록은 이메일 인증이 필요합니다."
        lblEmailState.ForeColor = System.Drawing.Color.DimGray
        lblEmailState.Dock = DockStyle.Fill
        lblEmailState.AutoSize = False

        Dim emailCodeLabel As New Label() With {.Text = "인증번호", .Anchor = AnchorStyles.Left, .AutoSize = True}
        Dim keyNote As New Label() With {
            .Text = "유료·FREE 사용자는 CD-KEY로 등록합니다. 기존 발급 키는 인증 생략.",
            .AutoSize = True,
            .ForeColor = System.Drawing.Color.DimGray
        }
        mainLayout.Controls.Add(lblName, 0, 0)
        mainLayout.Controls.Add(txtName, 1, 0)
        mainLayout.SetColumnSpan(txtName, 2)
        mainLayout.Controls.Add(lblEmail, 0, 1)
        mainLayout.Controls.Add(txtEmail, 1, 1)
        mainLayout.Controls.Add(btnEmailSend, 2, 1)
        mainLayout.Controls.Add(emailCodeLabel, 0, 2)
        mainLayout.Controls.Add(txtEmailCode, 1, 2)
        mainLayout.Controls.Add(btnEmailVerify, 2, 2)
        mainLayout.Controls.Add(lblEmailState, 0, 3)
        mainLayout.SetColumnSpan(lblEmailState, 3)
        mainLayout.Controls.Add(keyNote, 0, 4)
        mainLayout.SetColumnSpan(keyNote, 3)
        mainLayout.Controls.Add(lblPrompt, 0, 5)
        mainLayout.Controls.Add(txtCdKey, 1, 5)
        mainLayout.SetColumnSpan(txtCdKey, 2)

        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False}
        For Each btn As Button In New Button() {btnTrial, btnRegister, btnClose}
            btn.Size = New System.Drawing.Size(174, 36)
            btn.Margin = New Padding(0, 4, 12, 4)
            buttons.Controls.Add(btn)
        Next
        mainLayout.Controls.Add(buttons, 0, 6)
        mainLayout.SetColumnSpan(buttons, 3)
        lblStatus.Text = ""
        lblStatus.AutoSize = False
        lblStatus.Dock = DockStyle.Fill
        lblStatus.Margin = New Padding(0, 6, 0, 0)
        mainLayout.Controls.Add(lblStatus, 0, 7)
        mainLayout.SetColumnSpan(lblStatus, 3)
        Controls.Add(mainLayout)

        ' These fields are not WithEvents, so they are wired with AddHandler. This method runs
        ' once from Load, so each handler is attached once.
        AddHandler btnEmailSend.Click, AddressOf SendEmailCode
        AddHandler btnEmailVerify.Click, AddressOf VerifyEmailCode
        AddHandler txtEmail.TextChanged, AddressOf EmailChanged
        ' Re-checks the buttons on every keystroke, so verify becomes enabled as soon as exactly
        ' six digits are present.
        AddHandler txtEmailCode.TextChanged, Sub(sender, e) RefreshEmailButtons()
        emailTimer.Interval = 1000
        AddHandler emailTimer.Tick, Sub(sender, e) RefreshEmailButtons()
        ' Stops and disposes the timer when the form closes. RefreshEmailButtons also returns
        ' early on a disposed form.
        AddHandler FormClosed, Sub(sender, e)
                                   emailTimer.Stop()
                                   emailTimer.Dispose()
                               End Sub
        ' The direct call sets the correct initial button state without waiting up to a second for
        ' the first tick.
        emailTimer.Start()
        RefreshEmailButtons()
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Trims, lowercases with the invariant culture and strips all whitespace, then flags exact
    ''' placeholder words, digits only, Hangul jamo only (consonants or vowels with no full
    ''' syllable), or one character repeated three or more times. Example: " T e s t " becomes
    ''' "test" and is flagged; "aaa" matches ^(.)\1{2,}$ but "aa" does not.
    ''' </summary>
    Friend Shared Function IsTemporaryName(value As String) As Boolean
        Dim normalized = Regex.Replace(value.Trim().ToLowerInvariant(), "\s+", "")
        Dim temporaryWords = New String() {
            "test", "tester", "테스트", "시험", "임시", "이름", "성명", "asdf", "qwer", "qwerty"
        }
        Return Array.IndexOf(temporaryWords, normalized) >= 0 OrElse
               Regex.IsMatch(normalized, "^[0-9]+$") OrElse
               Regex.IsMatch(normalized, "^[ㄱ-ㅎㅏ-ㅣ]+$") OrElse
               Regex.IsMatch(normalized, "^(.)\1{2,}$")
    End Function

    ''' <summary>
    ''' Rejects an empty trimmed name. A flagged name triggers a Yes/No question that defaults to
    ''' No; Yes stores the name in confirmedName, so later calls with the same name pass silently,
    ''' while any different flagged name asks again.
    ''' </summary>
    Private Function ConfirmUserName() As Boolean
        Dim userName = txtName.Text.Trim()
        If userName = "" Then
            lblStatus.Text = "사용자 이름을 입력해 주세요."
            txtName.Focus()
            Return False
        End If
        If IsTemporaryName(userName) AndAlso confirmedName <> userName Then
            Dim answer = MessageBox.Show(
                Me,
                "실제 사용하시는 분의 이름이 맞나요?" & Environment.NewLine & "입력한 이름: " & userName,
                "사용자 이름 확인",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question,
                MessageBoxDefaultButton.Button2)
            If answer <> DialogResult.Yes Then
                txtName.Focus()
                Return False
            End If
            confirmedName = userName
        End If
        Return True
    End Function

    ''' <summary>
    ''' Proof holds only when a token exists, the trimmed email box still equals the verified
    ''' address ignoring case, and the current UTC time is before the expiry.
    ''' </summary>
    Private Function HasEmailProof() As Boolean
        Return emailToken <> "" AndAlso
               String.Equals(verifiedEmail, txtEmail.Text.Trim(), StringComparison.OrdinalIgnoreCase) AndAlso
               Date.UtcNow < tokenExpires
    End Function

    ''' <summary>
    ''' Any edit to the address discards the proof and the typed code. resendAfter is left alone, so
    ''' the send cooldown carries over to the new address.
    ''' </summary>
    Private Sub EmailChanged(sender As Object, e As EventArgs)
        emailToken = ""
        verifiedEmail = ""
        tokenExpires = DateTime.MinValue
        txtEmailCode.Clear()
        lblEmailState.Text = "체험판과 신규 CD-KEY 등록은 이메일 인증이 필요합니다."
        lblEmailState.ForeColor = System.Drawing.Color.DimGray
        RefreshEmailButtons()
    End Sub

    ''' <summary>
    ''' Sets the field before touching controls, because RefreshEmailButtons reads registrationBusy
    ''' to decide the send, verify and trial buttons, which are not set directly here.
    ''' </summary>
    Private Sub SetRegistrationBusy(value As Boolean)
        registrationBusy = value
        txtName.Enabled = Not value
        txtEmail.Enabled = Not value
        txtEmailCode.Enabled = Not value
        txtCdKey.Enabled = Not value
        btnRegister.Enabled = Not value
        btnClose.Enabled = Not value
        Cursor = If(value, Cursors.WaitCursor, Cursors.Default)
        RefreshEmailButtons()
    End Sub

    Private Sub RefreshEmailButtons()
        If IsDisposed Then Return
        ' An expired token is cleared here, within about a second of expiry, and the state label
        ' is switched to the expiry message. verifiedEmail and tokenExpires stay, but
        ' HasEmailProof already fails on the empty token.
        If emailToken <> "" AndAlso Date.UtcNow >= tokenExpires Then
            emailToken = ""
            lblEmailState.Text = "인증 유효시간이 지났습니다. 인증번호를 다시 받아 주세요."
            lblEmailState.ForeColor = System.Drawing.Color.DarkRed
        End If
        ' Remaining cooldown, rounded up and clamped at zero. Example: 59.2 s left gives Ceiling
        ' 60, so the button shows 60; once the time is past, the negative difference becomes 0 and
        ' the normal label returns.
        Dim seconds = CInt(Math.Max(0, Math.Ceiling((resendAfter - Date.UtcNow).TotalSeconds)))
        btnEmailSend.Text = If(seconds > 0, "재발송 " & seconds.ToString() & "초", "인증번호 받기")
        btnEmailSend.Enabled = registrationBusy = False AndAlso seconds = 0
        ' Verify is allowed only for exactly six digits and only while no valid proof exists, so a
        ' verified address cannot be verified again until it changes or the token expires.
        btnEmailVerify.Enabled = registrationBusy = False AndAlso
                                 Regex.IsMatch(txtEmailCode.Text.Trim(), "^[0-9]{6}$") AndAlso
                                 Not HasEmailProof()
        btnTrial.Enabled = registrationBusy = False AndAlso HasEmailProof()
    End Sub

    ''' <summary>
    ''' Serializes the payload, posts it to the named endpoint and parses the body as JSON whatever
    ''' the status. On a non-success status it forces success to false, so callers handle HTTP
    ''' errors and server-reported failures the same way. A non-JSON body, a network error or the
    ''' 30-second timeout throws into the caller's Catch.
    ''' </summary>
    Private Async Function PostEmailAsync(endpoint As String, payload As Object) As Task(Of JObject)
        Using client = New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(30)
            Using body = New StringContent(JsonConvert.SerializeObject(payload), System.Text.Encoding.UTF8, "application/json")
                Using response = Await client.PostAsync(Common.TelraVik.Common.ServiceSettings.Endpoint(endpoint), body)
                    Dim data = JObject.Parse(Await response.Content.ReadAsStringAsync())
                    If Not response.IsSuccessStatusCode Then data("success") = False
                    Return data
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Checks in order: busy, name confirmation, email format. Only then does it mark busy and drop
    ''' any old token, so earlier proof never outlives a new request.
    ''' </summary>
    Private Async Sub SendEmailCode(sender As Object, e As EventArgs)
        If registrationBusy OrElse Not ConfirmUserName() Then Return
        Dim email = txtEmail.Text.Trim()
        If Not Regex.IsMatch(email, "^[^\s@]+@[^\s@]+\.[^\s@]+$") Then
            lblStatus.Text = "유효한 이메일을 입력해 주세요."
            Return
        End If
        SetRegistrationBusy(True)
        emailToken = ""
        txtEmailCode.Clear()
        lblEmailState.ForeColor = System.Drawing.Color.DimGray
        lblEmailState.Text = "인증 메일을 보내는 중입니다."
        lblStatus.Text = ""
        Try
            Dim result = Await PostEmailAsync("trial/email/request", New With {
                .email = email,
                .machine_id = Common.TelraVik.Common.LicenseHelper.GetHardwareId()
            })
            lblEmailState.Text = result("msg")?.ToString()
            ' A missing success key yields Nothing, which If treats as false. Only a success
            ' starts the 60-second cooldown, so after a failure the user can retry at once.
            If result("success")?.Value(Of Boolean)() Then
                resendAfter = DateTime.UtcNow.AddSeconds(60)
                txtEmailCode.Focus()
            Else
                lblEmailState.ForeColor = System.Drawing.Color.DarkRed
            End If
        Catch
            ' A thrown error does not prove the mail was not sent, so the message points the user
            ' to the mailbox as well as to retrying.
            lblEmailState.Text = "메일 발송 결과를 확인하지 못했습니다. 메일함을 확인하거나 잠시 후 다시 시도해 주세요."
            lblEmailState.ForeColor = System.Drawing.Color.DarkRed
        Finally
            SetRegistrationBusy(False)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the address, device ID and typed code. The address captured here becomes
    ''' verifiedEmail, so later edits to the email box void the proof.
    ''' </summary>
    Private Async Sub VerifyEmailCode(sender As Object, e As EventArgs)
        If registrationBusy Then Return
        SetRegistrationBusy(True)
        Try
            Dim email = txtEmail.Text.Trim()
            Dim result = Await PostEmailAsync("trial/email/verify", New With {
                .email = email,
                .machine_id = Common.TelraVik.Common.LicenseHelper.GetHardwareId(),
                .code = txtEmailCode.Text.Trim()
            })
            lblEmailState.Text = result("msg")?.ToString()
            ' GetValueOrDefault treats a missing success as false. A success without a non-blank
            ' token is also treated as failure.
            If (result("success")?.Value(Of Boolean)()).GetValueOrDefault() AndAlso
               Not String.IsNullOrWhiteSpace(result("verification_token")?.ToString()) Then
                emailToken = result("verification_token").ToString()
                verifiedEmail = email
                ' expires_in is a number of seconds. Example: 600 sets the expiry ten minutes
                ' after this response, and HasEmailProof and the timer then enforce it.
                tokenExpires = Date.UtcNow.AddSeconds(result("expires_in").Value(Of Integer)())
                lblEmailState.ForeColor = System.Drawing.Color.DarkGreen
            Else
                lblEmailState.ForeColor = System.Drawing.Color.DarkRed
            End If
        Catch
            lblEmailState.Text = "인증 결과를 확인하지 못했습니다. 다시 시도해 주세요."
            lblEmailState.ForeColor = System.Drawing.Color.DarkRed
        Finally
            SetRegistrationBusy(False)
        End Try
    End Sub

    ''' <summary>
    ''' Resolved through ServiceSettings on every access.
    ''' </summary>
    Private ReadOnly Property TrialUrl As String
        Get
            Return Common.TelraVik.Common.ServiceSettings.Endpoint("trial/register")
        End Get
    End Property

    Private ReadOnly Property ValidateUrl As String
        Get
            Return Common.TelraVik.Common.ServiceSettings.Endpoint("verify")
        End Get
    End Property
    ''' <summary>
    ''' Cancel tells the caller that nothing was registered. The button is disabled while busy, so
    ''' this cannot interrupt a request.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ConfigureTrialEmailUi()
    End Sub

    ''' <summary>
    ''' Validates the name, the email format, the name confirmation and the email proof, in that
    ''' order. The proof is re-checked here because the token may have expired since the last timer
    ''' tick.
    ''' </summary>
    Private Async Sub btnTrial_Click(sender As Object, e As EventArgs) Handles btnTrial.Click
        If registrationBusy Then Return
        lblStatus.Text = ""
        lblStatus.ForeColor = System.Drawing.Color.Red
        Dim userName = txtName.Text.Trim()
        Dim email = txtEmail.Text.Trim()
        If userName = "" Then
            lblStatus.Text = "이름을 입력해 주세요."
            txtName.Focus()
            Return
        End If
        If Not Regex.IsMatch(email, "^[^\s@]+@[^\s@]+\.[^\s@]+$") Then
            lblStatus.Text = "유효한 이메일을 입력해 주세요."
            txtEmail.Focus()
            Return
        End If
        If Not ConfirmUserName() Then Return
        If Not HasEmailProof() Then
            lblStatus.Text = "이메일 인증 후 체험판을 시작해 주세요."
            Return
        End If
        Dim hwId As String
        Try
            ' The device ID is read before going busy. An empty ID is turned into an exception so
            ' both cases show the same device error.
            hwId = Common.TelraVik.Common.LicenseHelper.GetHardwareId()
            If String.IsNullOrWhiteSpace(hwId) Then Throw New Exception("장치 ID 비어 있음")
        Catch ex As Exception
            lblStatus.Text = "장치 ID 오류: " & ex.Message
            Return
        End Try

        SetRegistrationBusy(True)
        Try
            lblStatus.ForeColor = System.Drawing.Color.Black
            lblStatus.Text = "체험판 시작 중..."
            ' StartTrialAsync writes its own failure messages and returns False, so only success
            ' is handled here. The one-second delay leaves the success text visible before
            ' closing.
            Dim result = Await StartTrialAsync(userName, email, hwId)
            If result Then
                lblStatus.ForeColor = System.Drawing.Color.Green
                lblStatus.Text = "체험판이 시작되었습니다."
                Await Task.Delay(1000)
                DialogResult = DialogResult.OK
                Close()
            End If
        Catch ex As Exception
            lblStatus.ForeColor = System.Drawing.Color.Red
            lblStatus.Text = "체험판 처리 중 오류가 발생했습니다: " & ex.Message
        Finally
            ' Close may already have disposed the form on success, so controls are only touched
            ' while it still exists.
            If Not IsDisposed Then SetRegistrationBusy(False)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the trial button, except that a CD-KEY is required and email proof is optional:
    ''' ValidateOnServerAsync attaches the token only when it is still valid.
    ''' </summary>
    Private Async Sub BtnRegister_Click(sender As Object, e As EventArgs) Handles btnRegister.Click
        If registrationBusy Then Return
        lblStatus.Text = ""
        lblStatus.ForeColor = System.Drawing.Color.Red
        Dim userName = txtName.Text.Trim()
        Dim email = txtEmail.Text.Trim()
        Dim cdKey = txtCdKey.Text.Trim()
        If userName = "" Then
            lblStatus.Text = "이름을 입력해 주세요."
            txtName.Focus()
            Return
        End If
        If Not Regex.IsMatch(email, "^[^\s@]+@[^\s@]+\.[^\s@]+$") Then
            lblStatus.Text = "유효한 이메일을 입력해 주세요."
            txtEmail.Focus()
            Return
        End If
        If cdKey = "" Then
            lblStatus.Text = "CD-KEY를 입력해 주세요."
            txtCdKey.Focus()
            Return
        End If
        If Not ConfirmUserName() Then Return
        Dim hwId As String
        Try
            hwId = Common.TelraVik.Common.LicenseHelper.GetHardwareId()
            If String.IsNullOrWhiteSpace(hwId) Then Throw New Exception("장치 ID 비어 있음")
        Catch ex As Exception
            lblStatus.Text = "장치 ID 오류: " & ex.Message
            Return
        End Try

        SetRegistrationBusy(True)
        Try
            lblStatus.ForeColor = System.Drawing.Color.Black
            lblStatus.Text = "서버에 구독 정보 등록 중…"
            Dim result = Await ValidateOnServerAsync(userName, email, cdKey, hwId)
            If result Then
                lblStatus.ForeColor = System.Drawing.Color.Green
                lblStatus.Text = "정상적으로 인증되었습니다. 잠시 후 창이 닫힙니다."
                Await Task.Delay(1200)
                DialogResult = DialogResult.OK
                Close()
            End If
        Catch ex As Exception
            lblStatus.ForeColor = System.Drawing.Color.Red
            lblStatus.Text = "처리 중 오류가 발생했습니다: " & ex.Message
        Finally
            If Not IsDisposed Then SetRegistrationBusy(False)
        End Try
    End Sub

    ''' <summary>
    ''' Posts the registration and returns True only when the server reports success, returns a
    ''' non-blank license_token, and its machine_id matches the local ID ignoring case; a missing
    ''' machine_id counts as the local one. Only then is the token saved. Every other outcome writes
    ''' lblStatus and returns False, and exceptions become a status message.
    ''' </summary>
    Private Async Function ValidateOnServerAsync(userName As String, email As String, cdKey As String, hwId As String) As Task(Of Boolean)
        Dim response As HttpResponseMessage
        Try
            Using client = New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(10)
                Dim payload = JsonConvert.SerializeObject(New With {
                            .name = userName,
                            .email = email,
                            .cdkey = cdKey,
                            .machine_id = hwId,
                            .program_version = "3.2.4",
                            .name_confirmed = Not IsTemporaryName(userName) OrElse confirmedName = userName,
                            .email_verification_token = If(HasEmailProof(), emailToken, "")
                        })
                Dim content = New StringContent(payload, System.Text.Encoding.UTF8, "application/json")
                response = Await client.PostAsync(ValidateUrl, content)
                Dim json = Await response.Content.ReadAsStringAsync()
                ' On an HTTP error, shows the server's msg when the body parses as JSON, and the
                ' status code otherwise.
                If Not response.IsSuccessStatusCode Then
                    Try
                        Dim errObj = JObject.Parse(json)
                        lblStatus.Text = errObj("msg")?.ToString()
                    Catch
                        lblStatus.Text = $"서버 오류: {response.StatusCode}"
                    End Try
                    Return False
                End If
                Dim data As JObject
                Try
                    data = JObject.Parse(json)
                Catch
                    MessageBox.Show("응답 파싱 실패: " & json)
                    Return False
                End Try
                ' A missing success compares as Nothing, which If treats as false, so it falls
                ' through to the error branch with the default message.
                If data("success")?.Value(Of Boolean)() = True Then
                    Dim expires = data("expires")?.ToString()?.Trim()
                    Dim machineId = data("machine_id")?.ToString()?.Trim()
                    If String.IsNullOrWhiteSpace(machineId) Then machineId = hwId
                    Dim licenseToken = data("license_token")?.ToString()
                    If String.IsNullOrWhiteSpace(licenseToken) Then
                        lblStatus.Text = "서버가 라이선스 토큰을 반환하지 않았습니다. 서버 업데이트가 필요합니다."
                        Return False
                    End If
                    If Not String.Equals(machineId, hwId, StringComparison.OrdinalIgnoreCase) Then
                        lblStatus.Text = "서버의 장치 정보가 일치하지 않습니다."
                        Return False
                    End If
                    Common.TelraVik.Common.LicenseWriter.SaveTrialLicenseToken(licenseToken)
                    Return True
                Else
                    Dim errorMessage As String = "유효하지 않은 라이선스입니다."
                    If data("msg") IsNot Nothing Then
                        errorMessage = data("msg").Value(Of String)()
                    End If

                    lblStatus.ForeColor = System.Drawing.Color.Red
                    lblStatus.Text = errorMessage
                    Return False
                End If
            End Using
        Catch ex As Exception
            lblStatus.Text = "검증 중 오류가 발생했습니다: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same request pattern for the trial endpoint. The token is sent as is because the caller has
    ''' already checked HasEmailProof. name_confirmed is true only when the dialog confirmed this
    ''' exact name, so an unflagged name sends false here, unlike the CD-KEY path. A blank
    ''' license_token counts as failure. Any exception, including a JSON parse failure on a success
    ''' status, returns False with its message.
    ''' </summary>
    Private Async Function StartTrialAsync(userName As String, email As String, hwId As String) As Task(Of Boolean)
        Dim response As HttpResponseMessage
        Try
            Using client = New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(10)
                Dim payloadTrial = JsonConvert.SerializeObject(New With {
                            .name = userName,
                            .email = email,
                            .machine_id = hwId,
                            .email_verification_token = emailToken,
                            .name_confirmed = confirmedName = userName,
                            .program_version = "3.2.4"
                        })
                Dim content = New StringContent(payloadTrial, System.Text.Encoding.UTF8, "application/json")
                response = Await client.PostAsync(TrialUrl, content)
                Dim json = Await response.Content.ReadAsStringAsync()
                If Not response.IsSuccessStatusCode Then
                    Try
                        Dim errObj = JObject.Parse(json)
                        lblStatus.Text = errObj("msg")?.ToString()
                    Catch
                        lblStatus.Text = "체험판 시작 실패"
                    End Try
                    Return False
                End If
                Dim data = JObject.Parse(json)
                If data("success")?.Value(Of Boolean)() = True Then
                    Dim rawToken = data("license_token")?.ToString()
                    If String.IsNullOrWhiteSpace(rawToken) Then
                        lblStatus.Text = "체험판 토큰이 비어 있습니다."
                        Return False
                    End If

                    Common.TelraVik.Common.LicenseWriter.SaveTrialLicenseToken(rawToken)
                    Return True
                Else
                    lblStatus.Text = data("msg")?.ToString()
                    Return False
                End If
            End Using
        Catch ex As Exception
            lblStatus.Text = ex.Message
            Return False
        End Try
    End Function

End Class
