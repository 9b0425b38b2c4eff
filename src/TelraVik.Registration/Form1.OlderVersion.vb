' Collects a name, email and CD key on a registration dialog and either starts a trial or
' validates a full license against a web service. Each button handler checks the input, reads the
' hardware ID, disables all three buttons, then awaits one of two private helpers that post JSON
' and parse the reply. The helpers write failure text straight into lblStatus and return False,
' or, on success, hand the result to LicenseWriter. The handler then shows a green message, sets
' DialogResult to OK and closes the form.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports TelraVik.Common.TelraVik.Common

Public Class Form1
    ' 체험판 / 정식 엔드포인트
    Private Const TrialUrl As String = "https://telravik.co.kr/trial/register"
    Private Const ValidateUrl As String = "https://telravik.co.kr/verify"

    ' ■ 체험판 버튼 클릭
    Private Async Sub btnTrial_Click(sender As Object, e As EventArgs) Handles btnTrial.Click
        ' Clear the previous message and default to red, since every early return below reports a
        ' validation error.
        lblStatus.Text = ""
        lblStatus.ForeColor = Color.Red

        Dim name = txtName.Text.Trim()
        Dim email = txtEmail.Text.Trim()

        If name = "" Then
            lblStatus.Text = "이름을 입력해 주세요."
            txtName.Focus()
            Return
        End If

        If Not Regex.IsMatch(email, "^[\w\.\-]+@([\w\-]+\.)+[\w\-]{2,4}$") Then
            lblStatus.Text = "유효한 이메일을 입력해 주세요."
            txtEmail.Focus()
            Return
        End If

        Dim hwId As String
        Try
            hwId = LicenseHelper.GetHardwareId()
            ' A blank ID is thrown so it goes through the same catch and message as a failing
            ' lookup, and nothing is sent to the server.
            If String.IsNullOrWhiteSpace(hwId) Then Throw New Exception("장치 ID 비어 있음")
        Catch ex As Exception
            lblStatus.Text = $"장치 ID 오류: {ex.Message}"
            Return
        End Try

        ' All three buttons stay disabled while the request is awaited, so another click cannot
        ' start an overlapping request or close the form mid-call.
        btnTrial.Enabled = False
        btnRegister.Enabled = False
        btnClose.Enabled = False
        Me.Cursor = Cursors.WaitCursor

        Try
            lblStatus.ForeColor = Color.Black
            lblStatus.Text = "체험판 시작 중..."

            ' On False the helper has already written its own failure text, so the handler adds
            ' nothing and that text stays visible.
            Dim trialOk As Boolean = Await StartTrialAsync(name, email, hwId)
            If trialOk Then
                lblStatus.ForeColor = Color.Green
                lblStatus.Text = "체험판이 시작되었습니다."
                ' The short pause lets the user read the success message before the dialog closes.
                Await Task.Delay(1000)
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception
            lblStatus.ForeColor = Color.Red
            lblStatus.Text = $"체험판 처리 중 오류가 발생했습니다: {ex.Message}"
        Finally
            ' Close may have disposed the form after a successful call, so the controls are only
            ' touched while it is still alive.
            If Not Me.IsDisposed Then
                btnTrial.Enabled = True
                btnRegister.Enabled = True
                btnClose.Enabled = True
                Me.Cursor = Cursors.Default
            End If
        End Try
    End Sub

    ' 정식등록 버튼 클릭
    Private Async Sub BtnRegister_Click(sender As Object, e As EventArgs) Handles btnRegister.Click
        lblStatus.Text = ""
        lblStatus.ForeColor = Color.Red

        Dim name = txtName.Text.Trim()
        Dim email = txtEmail.Text.Trim()
        Dim cdKey = txtCdKey.Text.Trim()

        If name = "" Then
            lblStatus.Text = "이름을 입력해 주세요."
            txtName.Focus()
            Return
        End If

        If Not Regex.IsMatch(email, "^[\w\.\-]+@([\w\-]+\.)+[\w\-]{2,4}$") Then
            lblStatus.Text = "유효한 이메일을 입력해 주세요."
            txtEmail.Focus()
            Return
        End If

        ' The key is only checked for being non-empty; the server decides whether it is valid.
        If cdKey = "" Then
            lblStatus.Text = "CD-KEY를 입력해 주세요."
            txtCdKey.Focus()
            Return
        End If

        ' 하드웨어 ID 획득
        Dim hwId As String
        Try
            hwId = LicenseHelper.GetHardwareId()
            If String.IsNullOrWhiteSpace(hwId) Then Throw New Exception("장치 ID 비어 있음")
        Catch ex As Exception
            lblStatus.Text = $"장치 ID 오류: {ex.Message}"
            Return
        End Try

        ' 버튼 비활성화 + 커서 대기
        btnRegister.Enabled = False
        btnTrial.Enabled = False
        btnClose.Enabled = False
        Me.Cursor = Cursors.WaitCursor

        Try
            lblStatus.ForeColor = Color.Black
            lblStatus.Text = "서버에 구독 정보 등록 중…"

            Dim ok As Boolean = Await ValidateOnServerAsync(name, email, cdKey, hwId)
            If ok Then
                lblStatus.ForeColor = Color.Green
                lblStatus.Text = "정상적으로 인증되었습니다. 잠시 후 창이 닫힙니다."
                Await Task.Delay(1200)
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception
            lblStatus.ForeColor = Color.Red
            lblStatus.Text = $"처리 중 오류가 발생했습니다: {ex.Message}"
        Finally
            If Not Me.IsDisposed Then
                btnRegister.Enabled = True
                btnTrial.Enabled = True
                btnClose.Enabled = True
                Me.Cursor = Cursors.Default
            End If
        End Try
    End Sub

    ' 정식 서버 검증
    Private Async Function ValidateOnServerAsync(name As String, email As String, cdKey As String, hwId As String) As Task(Of Boolean)
        Try
            Using client As New HttpClient()
                ' When the timeout expires, the pending call throws, and the outer catch turns
                ' that into a status message.
                client.Timeout = TimeSpan.FromSeconds(10)

                ' The anonymous type's property names become the JSON keys as written, e.g.
                ' {"name":…,"email":…,"cdkey":…,"hardware_id":…}.
                Dim dataObj = New With {
                    .name = name,
                    .email = email,
                    .cdkey = cdKey,
                    .hardware_id = hwId
                }

                Dim jsonString = JsonConvert.SerializeObject(dataObj)
                Dim content As New StringContent(jsonString, Encoding.UTF8, "application/json")

                Dim response As HttpResponseMessage = Await client.PostAsync(ValidateUrl, content)
                Dim responseBody As String = Await response.Content.ReadAsStringAsync()

                ' The body is read before the status check so that an error reply's "msg" field
                ' can be shown; a body that is not JSON falls back to the HTTP status code.
                If Not response.IsSuccessStatusCode Then
                    Try
                        Dim err = Newtonsoft.Json.Linq.JObject.Parse(responseBody)
                        lblStatus.Text = err("msg")?.ToString()
                    Catch
                        lblStatus.Text = $"서버 오류: {response.StatusCode}"
                    End Try
                    Return False
                End If

                Dim respObj As JObject
                Try
                    respObj = JObject.Parse(responseBody)
                Catch
                    ' Unlike the other failure paths, a reply that cannot be parsed is shown in a
                    ' message box with the raw body.
                    MessageBox.Show("응답 파싱 실패: " & responseBody)
                    Return False
                End Try

                ' 서버 성공 시 { success: true, expires: "...", machine_id: "..." } 형태 기대
                Dim isSuccess As Boolean = If(respObj("success") Is Nothing, False, respObj("success").Value(Of Boolean)())
                If isSuccess Then
                    Dim expiresRaw As String = respObj("expires")?.ToString()?.Trim()
                    Dim serverMachineId As String = respObj("machine_id")?.ToString()?.Trim()
                    ' If the server returns no machine ID, the locally read hardware ID is saved
                    ' instead.
                    If String.IsNullOrWhiteSpace(serverMachineId) Then serverMachineId = hwId

                    ' The expiry is passed on as the raw trimmed string, or Nothing if absent; it
                    ' is not parsed here.
                    LicenseWriter.SaveLocalLicense(name, email, cdKey, expiresRaw, serverMachineId)
                    Return True
                Else
                    Dim msg As String = "유효하지 않은 라이선스입니다."
                    If respObj("msg") IsNot Nothing Then msg = respObj("msg").Value(Of String)()
                    ' This is the only failure path that sets red itself; the others keep the
                    ' black colour set by the calling handler.
                    lblStatus.ForeColor = Color.Red
                    lblStatus.Text = msg
                    Return False
                End If
            End Using
        Catch ex As Exception
            lblStatus.Text = $"검증 중 오류가 발생했습니다: {ex.Message}"
            Return False
        End Try
    End Function

    ' 체험판 시작 서버 호출
    Private Async Function StartTrialAsync(name As String, email As String, hwId As String) As Task(Of Boolean)
        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(10)

                ' The trial request sends the hardware ID under "machine_id", whereas validation
                ' sends it under "hardware_id".
                Dim dataObj = New With {
                    .name = name,
                    .email = email,
                    .machine_id = hwId,
                    .product_version = "3.0.0"
                }

                Dim jsonString = JsonConvert.SerializeObject(dataObj)
                Dim content As New StringContent(jsonString, Encoding.UTF8, "application/json")

                Dim response As HttpResponseMessage = Await client.PostAsync(TrialUrl, content)
                Dim responseBody As String = Await response.Content.ReadAsStringAsync()

                If Not response.IsSuccessStatusCode Then
                    Try
                        Dim errorObj = Newtonsoft.Json.Linq.JObject.Parse(responseBody)
                        lblStatus.Text = errorObj("msg")?.ToString()
                    Catch
                        lblStatus.Text = "체험판 시작 실패"
                    End Try
                    Return False
                End If

                ' There is no inner try here, so a malformed success body goes to the outer catch,
                ' which shows only the exception message.
                Dim obj = Newtonsoft.Json.Linq.JObject.Parse(responseBody)
                If If(obj("success") Is Nothing, False, obj("success").Value(Of Boolean)()) Then
                    Dim token = obj("license_token")?.ToString()
                    ' Even with success true, an empty token is treated as failure, so nothing is
                    ' saved.
                    If String.IsNullOrWhiteSpace(token) Then
                        lblStatus.Text = "체험판 토큰이 비어 있습니다."
                        Return False
                    End If

                    LicenseWriter.SaveTrialLicenseToken(token)
                    Return True
                Else
                    lblStatus.Text = obj("msg")?.ToString()
                    Return False
                End If
            End Using
        Catch ex As Exception
            lblStatus.Text = ex.Message
            Return False
        End Try
    End Function

    ' 닫기 버튼
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' Cancel lets the caller tell a dismissal apart from the OK set after a successful trial
        ' or registration.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub


End Class
