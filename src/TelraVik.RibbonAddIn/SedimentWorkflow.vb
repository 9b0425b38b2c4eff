' Runs three spreadsheet actions inside Excel: building a blank stage input workbook, calculating
' a result workbook from an input workbook, and jumping to a chosen sheet of a result workbook.
' Run picks the action from a string. PickBook finds or opens the source workbook, SavePath asks
' for a target, EnsureNotOpen rejects targets Excel already holds, and Save writes the file. Every
' dialog is owned by Excel's main window through WindowOwner. Errors end in a warning box, and the
' shared Finally closes any workbook this class opened itself, clears the status bar and brings a
' newly created workbook to the front.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Imports Excel = Microsoft.Office.Interop.Excel

Friend NotInheritable Class SedimentWorkflow

    Private ReadOnly app As Excel.Application
    ''' <summary>
    ''' Wraps Excel's main window handle so that the WinForms dialogs open modal over Excel rather
    ''' than behind it.
    ''' </summary>
    Private ReadOnly owner As IWin32Window

    Public Sub New(excelApp As Excel.Application)
        app = excelApp
        owner = New WindowOwner() With {.Handle = New IntPtr(app.Hwnd)}
    End Sub

    ''' <summary>
    ''' Returns Nothing when the user cancels, and every caller treats Nothing as a quiet abort.
    ''' </summary>
    Private Function SavePath(title As String, name As String) As String
        Using dialog As New SaveFileDialog()
            dialog.Title = title
            dialog.FileName = name
            dialog.Filter = "Excel 통합 문서 (*.xlsx)|*.xlsx"
            dialog.DefaultExt = "xlsx"
            dialog.AddExtension = True
            dialog.OverwritePrompt = True
            If dialog.ShowDialog(owner) = DialogResult.OK Then Return dialog.FileName
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the active workbook when it already passes the input or result check. Otherwise it
    ''' asks for a file and reuses a workbook already open under that path. Only a fresh Open sets
    ''' opened to True, so Run's Finally never closes a workbook the user had open. Returns Nothing
    ''' on cancel.
    ''' </summary>
    Private Function PickBook(result As Boolean, ByRef opened As Boolean) As Excel.Workbook
        Dim active = app.ActiveWorkbook
        If If(result, SedimentWorkbook.IsResult(active), SedimentWorkbook.IsInput(active)) Then Return active
        Using dialog As New OpenFileDialog()
            dialog.Title = If(result, "토사유출량 결과 파일 선택", "토사유출량 입력자료 선택")
            dialog.Filter = "Excel 통합 문서 (*.xlsx)|*.xlsx"
            dialog.CheckFileExists = True
            If dialog.ShowDialog(owner) <> DialogResult.OK Then Return Nothing
            For Each book As Excel.Workbook In app.Workbooks
                If String.Equals(book.FullName, dialog.FileName, StringComparison.OrdinalIgnoreCase) Then Return book
            Next
            Dim automation As Object = app
            ' AutomationSecurity is reached late-bound through an Object. Both settings are
            ' restored in Finally even when Open throws.
            Dim previous = automation.AutomationSecurity, wasEvents = app.EnableEvents
            Try
                ' 3 is msoAutomationSecurityForceDisable, so macros in the chosen file do not run,
                ' and EnableEvents False keeps the file's workbook events from firing while it
                ' opens.
                automation.AutomationSecurity = 3
                app.EnableEvents = False
                ' UpdateLinks 0 skips refreshing external links. Input files open read-only and
                ' result files open writable. AddToMru False keeps the file off Excel's recent
                ' list.
                Dim book = app.Workbooks.Open(dialog.FileName, 0, Not result, AddToMru:=False)
                opened = True
                Return book
            Finally
                automation.AutomationSecurity = previous
                app.EnableEvents = wasEvents
            End Try
        End Using
    End Function

    Public Sub Run(action As String)
        Dim createdBook As Excel.Workbook = Nothing, book As Excel.Workbook = Nothing
        Dim openedBook = False
        Try
            Select Case action
                Case "input"
                    ' Placeholder only; it is replaced after the dialog is accepted, and a cancel
                    ' leaves the method before it is used.
                    Dim basinCounts = New Integer(2) {}
                    Using setup As New Form() With {
                        .Text = "토사유출량 입력자료 만들기", .Width = 455, .Height = 300,
                        .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False,
                        .StartPosition = FormStartPosition.CenterParent, .Font = New Font("맑은 고딕", 10)}
                        Dim label As New Label() With {
                            .Left = 20, .Top = 18, .Width = 405, .Height = 55,
                            .Text = "공통설정 + 개발 전·중·후 입력자료 (4개 시트)" & Environment.NewLine &
                                    "단계별 유역 수를 정하고 각 시트에 토양자료를 입력합니다."}
                        Dim beforeLabel As New Label() With {.Left = 20, .Top = 90, .Text = "개발 전", .Width = 90}
                        ' Each stage allows 1 to 500 basins and defaults to 13.
                        Dim beforeCount As New NumericUpDown() With {.Left = 120, .Top = 86, .Width = 115, .Minimum = 1, .Maximum = 500, .Value = 13}
                        Dim duringLabel As New Label() With {.Left = 20, .Top = 124, .Text = "개발 중", .Width = 90}
                        Dim duringCount As New NumericUpDown() With {.Left = 120, .Top = 120, .Width = 115, .Minimum = 1, .Maximum = 500, .Value = 13}
                        Dim afterLabel As New Label() With {.Left = 20, .Top = 158, .Text = "개발 후", .Width = 90}
                        Dim afterCount As New NumericUpDown() With {.Left = 120, .Top = 154, .Width = 115, .Minimum = 1, .Maximum = 500, .Value = 13}
                        Dim ok As New Button() With {.Left = 220, .Top = 210, .Width = 95, .Text = "만들기", .DialogResult = DialogResult.OK}
                        Dim cancel As New Button() With {.Left = 325, .Top = 210, .Width = 95, .Text = "취소", .DialogResult = DialogResult.Cancel}
                        setup.Controls.AddRange(New Control() {label, beforeLabel, beforeCount, duringLabel, duringCount, afterLabel, afterCount, ok, cancel})
                        setup.AcceptButton = ok
                        setup.CancelButton = cancel
                        If setup.ShowDialog(owner) <> DialogResult.OK Then Return
                        basinCounts = New Integer() {CInt(beforeCount.Value), CInt(duringCount.Value), CInt(afterCount.Value)}
                    End Using
                    Dim targetPath = SavePath("입력자료 저장", "토사유출량_입력자료.xlsx")
                    If targetPath Is Nothing Then Return
                    ' Checked before the workbook is built, because Excel cannot save over a file
                    ' it already has open.
                    EnsureNotOpen(targetPath)
                    createdBook = SedimentWorkbook.CreateStageInput(app, basinCounts(0), basinCounts(1), basinCounts(2))
                    Save(createdBook, targetPath)
                    ' Shows the first sheet. Finally then activates createdBook again.
                    CType(createdBook.Worksheets(1), Excel.Worksheet).Activate()

                Case "calculate"
                    book = PickBook(False, openedBook)
                    If book Is Nothing Then Return
                    ' Repeats the check because a file picked through the dialog has not been
                    ' validated yet.
                    If Not SedimentWorkbook.IsInput(book) Then Throw New InvalidDataException("입력자료 만들기로 생성한 4개 시트의 입력 파일을 선택하세요.")
                    Dim targetPath = SavePath("토사유출량 계산 결과 저장", Path.GetFileNameWithoutExtension(book.Name) & "_결과.xlsx")
                    If targetPath Is Nothing Then Return
                    ' Keeps the result from being saved over its own input file.
                    If String.Equals(book.FullName, targetPath, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("입력자료와 결과 파일의 이름을 다르게 지정하세요.")
                    EnsureNotOpen(targetPath)
                    app.StatusBar = "토사유출량을 계산하고 결과표를 작성하고 있습니다…"
                    ' Calculate returns a separate new workbook. An input book that PickBook
                    ' opened is closed without saving in Finally.
                    createdBook = SedimentWorkbook.Calculate(app, book)
                    Save(createdBook, targetPath)
                    MessageBox.Show(owner, "결과 파일을 저장했습니다." & Environment.NewLine &
                                    "미입력·적용범위 초과 유역은 공란입니다. 토사유출량 시트의 상태를 확인하세요." & Environment.NewLine &
                                    "원단위법은 토지이용별 면적으로 자동 계산됩니다. 원단위기준 시트에서 적용 분류·원단위와 근거를 확인하세요." & Environment.NewLine &
                                    "RUSLE: ㎥/회 · 원단위법: ㎥/년",
                                    "TelraVik", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Case "results"
                    book = PickBook(True, openedBook)
                    If book Is Nothing Then Return
                    If Not SedimentWorkbook.IsResult(book) Then Throw New InvalidDataException("토사유출량 산정으로 만든 결과 파일을 선택하세요.")
                    Using view As New Form() With {
                        .Text = "토사유출량 결과표 보기", .Width = 370, .Height = 390,
                        .StartPosition = FormStartPosition.CenterParent, .FormBorderStyle = FormBorderStyle.FixedDialog,
                        .MaximizeBox = False, .MinimizeBox = False, .Font = New Font("맑은 고딕", 10)}
                        Dim list As New ListBox() With {.Left = 18, .Top = 18, .Width = 315, .Height = 270}
                        ' The selected text is passed to SedimentWorkbook.Sheet as the sheet name
                        ' to activate.
                        list.Items.AddRange(New Object() {
                                            "전중후비교", "토사유출량", "토양침식량", "R_산출", "K_산출", "LS_산출",
                                            "VM_산출", "전달률_단위중량", "원단위법"})
                        list.SelectedIndex = 0
                        Dim ok As New Button() With {.Left = 135, .Top = 305, .Width = 95, .Text = "보기", .DialogResult = DialogResult.OK}
                        Dim cancel As New Button() With {.Left = 240, .Top = 305, .Width = 95, .Text = "취소", .DialogResult = DialogResult.Cancel}
                        view.Controls.AddRange(New Control() {list, ok, cancel})
                        view.AcceptButton = ok
                        view.CancelButton = cancel
                        If view.ShowDialog(owner) = DialogResult.OK Then
                            book.Activate()
                            SedimentWorkbook.Sheet(book, CStr(list.SelectedItem)).Activate()
                            ' Clearing the flag keeps a result book that was opened here open for
                            ' viewing. If the dialog is cancelled, such a book is closed again in
                            ' Finally.
                            openedBook = False
                        End If
                    End Using

                Case Else
                    Throw New ArgumentException("알 수 없는 작업입니다.")
            End Select
        Catch ex As Exception
            ' Every failure ends here as a warning box and is not rethrown. This includes cancels
            ' inside the dialogs' own checks and Excel errors.
            MessageBox.Show(owner, ex.Message, "TelraVik 토사유출량", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            If openedBook AndAlso book IsNot Nothing Then
                ' False discards changes, so a read-only input opened only for calculating is
                ' closed silently.
                book.Close(False)
            End If
            ' Setting the status bar to False hands it back to Excel's own messages after the
            ' progress text set for the calculation.
            app.StatusBar = False
            If createdBook IsNot Nothing Then
                createdBook.Activate()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Compares full paths case-insensitively, matching Windows file naming. Only workbooks open in
    ''' this Excel instance are seen.
    ''' </summary>
    Private Sub EnsureNotOpen(path As String)
        For Each book As Excel.Workbook In app.Workbooks
            If String.Equals(book.FullName, path, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("저장 대상 파일이 이미 열려 있습니다. 다른 이름으로 저장하세요.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' The SaveFileDialog has already confirmed any overwrite, so Excel's own replace prompt is
    ''' switched off for the SaveAs. The previous setting is restored even if saving fails.
    ''' xlOpenXMLWorkbook writes the .xlsx format that the dialog filter offers.
    ''' </summary>
    Private Shared Sub Save(b As Excel.Workbook, path As String)
        Dim displayAlerts = b.Application.DisplayAlerts
        Try
            b.Application.DisplayAlerts = False
            b.SaveAs(path, Excel.XlFileFormat.xlOpenXMLWorkbook)
        Finally
            b.Application.DisplayAlerts = displayAlerts
        End Try
    End Sub

    ''' <summary>
    ''' Minimal IWin32Window that only carries a raw window handle to serve as the dialogs' owner.
    ''' </summary>
    Private Class WindowOwner
        Implements IWin32Window
        Public Property Handle As IntPtr Implements IWin32Window.Handle
    End Class

End Class
