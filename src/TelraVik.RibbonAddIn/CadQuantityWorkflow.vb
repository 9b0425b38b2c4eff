' Guides a user from a start dialog through choosing a running CAD drawing and selecting a table
' on screen, then passes the read text items to CadQuantityExcelImport. Run keeps a shared flag
' set for the whole attempt so a second call returns at once. Cancellation anywhere is raised as
' OperationCanceledException and ends quietly, while any other failure is shown in a warning box.
' ReadCad always deletes its temporary selection set and returns focus to the Excel window, even
' when reading fails.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Friend NotInheritable Class CadQuantityWorkflow
    ''' <summary>
    ''' The flag is Shared, so it blocks overlapping runs across all instances, and the Finally
    ''' block in Run clears it.
    ''' </summary>
    Private Shared running As Boolean

    Private ReadOnly app As Microsoft.Office.Interop.Excel.Application

    Friend Sub New(excelApp As Microsoft.Office.Interop.Excel.Application)
        app = excelApp
    End Sub

    Friend Sub Run()
        If running Then Return
        running = True
        Try
            If Not ConfirmDirectImport() Then Return
            Dim importer As New CadQuantityExcelImport(app)
            importer.Run(ReadCad())
        Catch e As OperationCanceledException
            Return
        Catch e As Exception
            MessageBox.Show("CAD 수량표를 가져오지 못했습니다." & vbCrLf & e.Message, "CAD 수량표 가져오기",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            running = False
        End Try
    End Sub

    ''' <summary>
    ''' The dialog returns OK only from the import button. AcceptButton and CancelButton map Enter
    ''' and Esc to the two buttons.
    ''' </summary>
    Friend Shared Function CreateStartForm() As Form
        Dim startForm As New Form With {
            .Text = "CAD 수량표 가져오기",
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .StartPosition = FormStartPosition.CenterScreen,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MaximizeBox = False,
            .MinimizeBox = False,
            .AutoScaleMode = AutoScaleMode.Font,
            .Font = New Font("맑은 고딕", 10)
        }
        Dim layout As New TableLayoutPanel With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .Padding = New Padding(18),
            .Dock = DockStyle.Fill
        }
        Dim guide As New Label With {
            .AutoSize = True,
            .MaximumSize = New Size(620, 0),
            .Margin = New Padding(0, 0, 0, 14),
            .Text = "여러 CAD 측점과 수량을 제공된 토적표 양식에 작성합니다." & vbCrLf &
                    "기존 토적표에 추가 또는 새로 작성 / 토사는 모두 DZ"
        }
        Dim importButton As New Button With {
            .AutoSize = True,
            .MinimumSize = New Size(440, 42),
            .Margin = New Padding(0, 0, 0, 14),
            .Text = "AutoCAD · CADian에서 바로 가져오기",
            .DialogResult = DialogResult.OK
        }
        Dim ltGuide As New Label With {
            .AutoSize = True,
            .MaximumSize = New Size(620, 0),
            .Margin = New Padding(0, 0, 0, 14),
            .Text = "AutoCAD LT는 WaterLisp를 사용하세요." & vbCrLf &
                    "WaterLisp → 하천설계 → 토적표 엑셀 입력 (D11)"
        }
        Dim cancel As New Button With {
            .AutoSize = True,
            .Text = "취소",
            .Anchor = AnchorStyles.Right,
            .DialogResult = DialogResult.Cancel
        }
        layout.Controls.Add(guide)
        layout.Controls.Add(importButton)
        layout.Controls.Add(ltGuide)
        layout.Controls.Add(cancel)
        startForm.Controls.Add(layout)
        startForm.AcceptButton = importButton
        startForm.CancelButton = cancel
        Return startForm
    End Function

    Private Function ConfirmDirectImport() As Boolean
        Using start = CreateStartForm()
            Return start.ShowDialog() = DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' Win32 call used to bring the CAD window to the front for selection and to return focus to
    ''' Excel afterwards.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function SetForegroundWindow(window As IntPtr) As Boolean
    End Function

    Private Function ReadCad() As List(Of CadQuantityTable.TextItem)
        Dim found = CadRunningConnection.Find()
        If found.Count = 0 Then Throw New InvalidOperationException("실행 중인 AutoCAD/CADian 도면이 없습니다. AutoCAD LT는 WaterLisp의 토적표 엑셀 입력(D11)을 사용하세요.")
        Dim connection As CadRunningConnection = Nothing
        Using chooser As New Form With {
            .Text = "표를 읽을 CAD 도면",
            .Width = 760,
            .Height = 230,
            .StartPosition = FormStartPosition.CenterScreen
        }
            Dim documents As New ListBox With {.Dock = DockStyle.Fill}
            For Each item In found
                documents.Items.Add(item)
            Next
            ' The check above guarantees at least one entry, so preselecting the first item leaves
            ' a valid SelectedItem when OK is pressed.
            documents.SelectedIndex = 0
            Dim ok As New Button With {.Dock = DockStyle.Bottom, .Height = 35, .Text = "이 도면에서 표 선택", .DialogResult = DialogResult.OK}
            chooser.Controls.Add(documents)
            chooser.Controls.Add(ok)
            chooser.AcceptButton = ok
            ' Closing the chooser any way other than OK is treated as cancellation.
            If chooser.ShowDialog() <> DialogResult.OK Then Throw New OperationCanceledException()
            connection = DirectCast(documents.SelectedItem, CadRunningConnection)
        End Using

        Dim document = connection.Document
        ' If the drawing reports an active command through CMDACTIVE, the import stops before any
        ' selection set is created.
        If CInt(document.GetVariable("CMDACTIVE")) <> 0 Then
            Throw New InvalidOperationException("CAD의 실행 중인 명령을 끝내고 다시 실행하세요.")
        End If
        Dim selection As Object = Nothing
        Try
            connection.Application.Visible = True
            SetForegroundWindow(New IntPtr(CLng(connection.Application.HWND)))
            ' The name uses the first 12 hex characters of a new GUID in "N" format, giving names
            ' like "WS_Q_" plus 12 hex digits, so it does not reuse an existing set name.
            selection = document.SelectionSets.Add("WS_Q_" & Guid.NewGuid().ToString("N").Substring(0, 12))
            document.Utility.Prompt(vbLf & "측점 제목을 포함하여 수량 표 전체를 선택하고 Enter를 누르세요: ")
            selection.SelectOnScreen()
            ' An empty selection is treated as cancellation, not as an error.
            If CInt(selection.Count) = 0 Then Throw New OperationCanceledException()

            Using progress As New CadQuantityProgress(app)
                ' Returning inside Using disposes the progress display before the Finally cleanup
                ' runs.
                Return CadQuantityEntityReader.Read(document, selection, Sub(done, total) progress.Report("CAD 객체를 읽고 있습니다 · " & done & " / " & total))
            End Using
        Finally
            ' A COMException from deleting the set is ignored, so cleanup cannot replace the
            ' result or the original exception.
            If selection IsNot Nothing Then
                Try
                    selection.Delete()
                Catch exception As COMException
                End Try
            End If
            SetForegroundWindow(New IntPtr(app.Hwnd))
        End Try
    End Function
End Class
