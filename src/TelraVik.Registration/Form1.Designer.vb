<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form은 Dispose를 재정의하여 구성 요소 목록을 정리합니다.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows Form 디자이너에 필요합니다.
    Private components As System.ComponentModel.IContainer

    '참고: 다음 프로시저는 Windows Form 디자이너에 필요합니다.
    '수정하려면 Windows Form 디자이너를 사용하십시오.  
    '코드 편집기를 사용하여 수정하지 마십시오.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnRegister = New System.Windows.Forms.Button()
        Me.txtCdKey = New System.Windows.Forms.TextBox()
        Me.lblPrompt = New System.Windows.Forms.Label()
        Me.txtEmail = New System.Windows.Forms.TextBox()
        Me.lblEmail = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.lblName = New System.Windows.Forms.Label()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnTrial = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.ForeColor = System.Drawing.Color.Red
        Me.lblStatus.Location = New System.Drawing.Point(15, 424)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(30, 24)
        Me.lblStatus.TabIndex = 15
        Me.lblStatus.Text = """"""
        '
        'btnRegister
        '
        Me.btnRegister.Location = New System.Drawing.Point(284, 320)
        Me.btnRegister.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.btnRegister.Name = "btnRegister"
        Me.btnRegister.Size = New System.Drawing.Size(186, 60)
        Me.btnRegister.TabIndex = 14
        Me.btnRegister.Text = "등록하기"
        Me.btnRegister.UseVisualStyleBackColor = True
        '
        'txtCdKey
        '
        Me.txtCdKey.Location = New System.Drawing.Point(15, 248)
        Me.txtCdKey.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.txtCdKey.Name = "txtCdKey"
        Me.txtCdKey.Size = New System.Drawing.Size(754, 35)
        Me.txtCdKey.TabIndex = 13
        '
        'lblPrompt
        '
        Me.lblPrompt.AutoSize = True
        Me.lblPrompt.Location = New System.Drawing.Point(15, 200)
        Me.lblPrompt.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblPrompt.Name = "lblPrompt"
        Me.lblPrompt.Size = New System.Drawing.Size(124, 24)
        Me.lblPrompt.TabIndex = 12
        Me.lblPrompt.Text = """CD-KEY:"""
        '
        'txtEmail
        '
        Me.txtEmail.Location = New System.Drawing.Point(178, 112)
        Me.txtEmail.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.Size = New System.Drawing.Size(591, 35)
        Me.txtEmail.TabIndex = 11
        '
        'lblEmail
        '
        Me.lblEmail.AutoSize = True
        Me.lblEmail.Location = New System.Drawing.Point(15, 120)
        Me.lblEmail.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblEmail.Name = "lblEmail"
        Me.lblEmail.Size = New System.Drawing.Size(110, 24)
        Me.lblEmail.TabIndex = 10
        Me.lblEmail.Text = """이메일:"""
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(178, 32)
        Me.txtName.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(591, 35)
        Me.txtName.TabIndex = 9
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Location = New System.Drawing.Point(15, 40)
        Me.lblName.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(86, 24)
        Me.lblName.TabIndex = 8
        Me.lblName.Text = """이름:"""
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(503, 320)
        Me.btnClose.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(186, 60)
        Me.btnClose.TabIndex = 16
        Me.btnClose.Text = "닫기"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnTrial
        '
        Me.btnTrial.Location = New System.Drawing.Point(69, 320)
        Me.btnTrial.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.btnTrial.Name = "btnTrial"
        Me.btnTrial.Size = New System.Drawing.Size(186, 60)
        Me.btnTrial.TabIndex = 17
        Me.btnTrial.Text = "체험판 시작"
        Me.btnTrial.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(13.0!, 24.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(787, 482)
        Me.Controls.Add(Me.btnTrial)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnRegister)
        Me.Controls.Add(Me.txtCdKey)
        Me.Controls.Add(Me.lblPrompt)
        Me.Controls.Add(Me.txtEmail)
        Me.Controls.Add(Me.lblEmail)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = """TelraVik 라이선스 등록"""
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblStatus As Label
    Friend WithEvents btnRegister As Button
    Friend WithEvents txtCdKey As TextBox
    Friend WithEvents lblPrompt As Label
    Friend WithEvents txtEmail As TextBox
    Friend WithEvents lblEmail As Label
    Friend WithEvents txtName As TextBox
    Friend WithEvents lblName As Label
    Friend WithEvents btnClose As Button
    Friend WithEvents btnTrial As Button
End Class
