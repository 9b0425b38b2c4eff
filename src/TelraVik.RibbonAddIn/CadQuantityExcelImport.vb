' Imports a CAD quantity table into an earthwork sheet in Excel, working from text items read from
' a drawing. Run drives the user through the steps: it confirms warnings, asks for the station
' interval, chooses a destination, and picks a side when the data has more than one. It then
' either builds a new workbook or calls AppendExisting. Appending first checks the chosen sheet
' with ValidateSheet and PrepareAppend, and only then writes through WriteRows. WriteRows puts
' back the earlier formulas if the write fails.
Imports System.Runtime.InteropServices
Imports TelraVik.Common
Imports Excel = Microsoft.Office.Interop.Excel

Friend NotInheritable Class CadQuantityExcelImport

    ''' <summary>
    ''' Excel instance that owns every workbook, dialog and setting this class touches.
    ''' </summary>
    Private ReadOnly app As Excel.Application

    ''' <summary>
    ''' Used to bring Excel's own window back to the front after the progress display hides, so the
    ''' dialogs that follow open over it.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetForegroundWindow")>
    Private Shared Function SetForegroundWindow(ByVal window As IntPtr) As Boolean
    End Function

    Friend Sub New(ByVal excelApp As Excel.Application)
        app = excelApp
    End Sub

    Friend Sub Run(ByVal items As List(Of CadQuantityTable.TextItem))
        Dim progress As New CadQuantityProgress(app)
        Try
            progress.Report("수량표를 정리하고 있습니다")
            ' Items starting with the 12-character marker "WSQ_WARNING:" are warnings, not table
            ' text, so Substring(12) keeps only the message. Distinct collapses the same warning
            ' repeated across items.
            Dim warnings = items.Where(Function(t) t.Text.StartsWith("WSQ_WARNING:", StringComparison.Ordinal)) _
                .Select(Function(t) t.Text.Substring(12).Replace("XREF excluded: ", "외부참조 제외: ").Replace(" (open the source drawing to import tables inside this reference.)", " (외부참조 내부 수량표는 해당 원본 도면에서 가져오세요.)")) _
                .Distinct().ToArray()
            ' Only non-warning items reach the parser. The full item list still goes to the
            ' writers below.
            Dim rows = CadQuantityTable.Parse(items.Where(Function(t) Not t.Text.StartsWith("WSQ_WARNING:", StringComparison.Ordinal)).ToList())

            progress.Hide()
            SetForegroundWindow(New IntPtr(app.Hwnd))
            ' Warnings are shown together in one box. Anything but OK ends the import before any
            ' sheet is touched.
            If warnings.Length > 0 AndAlso
                MessageBox.Show(String.Join(vbCrLf, warnings), "가져오기 확인", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) <> DialogResult.OK Then Return

            Dim intervalText = InputBox("측점 번호 1당 거리를 m 단위로 입력하세요." & vbCrLf &
                "예: 0+0 → 1+0이 40m이면 40" & vbCrLf &
                "새 표의 첫 행 거리는 0이며, 기존 표에 추가하면 이전 측점부터 거리를 계산합니다.",
                "측점 간격", "40")
            ' The VB InputBox returns an empty string on Cancel, so an empty entry ends the import
            ' quietly.
            If intervalText = "" Then Return
            Dim interval As Double
            ' Invariant culture fixes the decimal point as '.', so "40.5" parses whatever the
            ' system locale is.
            If Not Double.TryParse(intervalText, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, interval) Then Throw New InvalidOperationException("측점 간격을 숫자로 입력하세요.")
            Dim calculated = CadQuantityTable.Ordered(rows, interval)
            Dim destination As DialogResult
            Using form = CreateDestinationForm()
                destination = form.ShowDialog()
            End Using
            ' Only the two destination buttons return Yes or No. Cancel, Esc or closing the window
            ' ends the import.
            If destination <> DialogResult.Yes AndAlso destination <> DialogResult.No Then Return
            ' Each sheet holds one side at a time, so mixed data is narrowed to a single side
            ' chosen here.
            If calculated.Select(Function(r) r.Side).Distinct().Count() > 1 Then
                Using sideForm As New Form With {.Text = "입력할 좌·우안 선택", .Width = 430, .Height = 190, .StartPosition = FormStartPosition.CenterScreen}
                    Dim sideCombo As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
                    For Each sideName In calculated.Select(Function(r) r.Side).Distinct()
                        ' An empty side name is shown as a readable placeholder and mapped back to
                        ' "" when the choice is read.
                        sideCombo.Items.Add(If(sideName = "", "구분 없음", sideName))
                    Next
                    sideCombo.SelectedIndex = 0
                    Dim sideMessage As New Label With {.Dock = DockStyle.Top, .Height = 50, .Text = "기존 토적표 계산에 맞춰 한 번에 한 안씩 작성합니다." & vbCrLf & "다른 안은 별도 토적표로 가져오세요."}
                    Dim ok As New Button With {.Dock = DockStyle.Bottom, .Text = "선택한 안 입력", .DialogResult = DialogResult.OK}
                    sideForm.Controls.Add(sideCombo)
                    sideForm.Controls.Add(sideMessage)
                    sideForm.Controls.Add(ok)
                    If sideForm.ShowDialog() <> DialogResult.OK Then Return
                    Dim selectedSide = If(CStr(sideCombo.SelectedItem) = "구분 없음", "", CStr(sideCombo.SelectedItem))
                    calculated = calculated.Where(Function(r) r.Side = selectedSide).ToList()
                End Using
            End If

            If destination = DialogResult.Yes Then
                AppendExisting(calculated, items, interval, progress)
            Else
                CadQuantityTable.Matrix(calculated, interval)
                progress.Report(calculated.Count & "개 측점을 엑셀에 입력하고 있습니다")
                EarthworkWorkbook.NewFromCad(app, calculated, items, interval, True, AddressOf progress.Report)
                progress.Report(calculated.Count & "개 측점 입력 완료")
            End If
        Catch ex As OperationCanceledException
        Catch ex As Exception
            progress.Hide()
            MessageBox.Show("CAD 수량표를 가져오지 못했습니다." & vbCrLf & ex.Message, "CAD 수량표 가져오기", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Runs on every path, including the early returns inside the Try.
            progress.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the destination dialog. "Add to existing" returns Yes, "new table" returns No, and
    ''' the cancel button is also the form's CancelButton, so Esc yields Cancel.
    ''' </summary>
    Friend Shared Function CreateDestinationForm() As Form
        Dim result As New Form With {.Text = "CAD 수량 작성 방법", .Width = 510, .Height = 240, .StartPosition = FormStartPosition.CenterScreen, .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False}
        Dim panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(18)}
        panel.Controls.Add(New Label With {.Text = "가져온 측점과 수량을 어디에 작성할까요?", .Width = 460, .Height = 28})
        panel.Controls.Add(New Button With {.Text = "기존 토적표에 추가", .Width = 450, .Height = 42, .DialogResult = DialogResult.Yes})
        panel.Controls.Add(New Button With {.Text = "새 토적표 작성", .Width = 450, .Height = 42, .DialogResult = DialogResult.No})
        Dim cancel As New Button With {.Text = "취소", .Width = 90, .DialogResult = DialogResult.Cancel}
        panel.Controls.Add(cancel)
        result.Controls.Add(panel)
        result.CancelButton = cancel
        Return result
    End Function

    ''' <summary>
    ''' Appends sections to an existing sheet chosen by the user. A compact-layout sheet is handed
    ''' to CompactEarthwork. Any other sheet must pass header, name and continuity checks before its
    ''' empty rows after the last used row in column A are filled.
    ''' </summary>
    Private Sub AppendExisting(ByVal rows As List(Of CadQuantityTable.Section), ByVal items As List(Of CadQuantityTable.TextItem), ByVal interval As Double, ByVal progress As CadQuantityProgress)
        Dim selected As Excel.Range = Nothing
        Try
            ' Type 8 makes Excel's InputBox return a Range. When no Range comes back, TryCast
            ' gives Nothing, and the next check returns.
            selected = TryCast(app.InputBox("추가할 토적(단면적) 또는 축제공의 비어 있는 토적(체적) 시트를 선택하세요. 단면적 자료는 별도 시트에 작성합니다.", "기존 토적표에 추가", Type:=8), Excel.Range)
        Catch ex As COMException
            Return
        End Try
        If selected Is Nothing Then Return
        ' Only one cell is accepted; it just identifies the worksheet.
        If selected.CountLarge <> 1 Then Throw New InvalidOperationException("셀 하나만 선택하세요.")
        Dim sheet = selected.Worksheet
        If CompactEarthwork.IsCompact(sheet) Then
            CompactEarthwork.Append(sheet, rows, items, interval)
            progress.Report(rows.Count & "개 측점 입력 완료")
            Return
        End If
        ValidateSheet(sheet)
        If sheet.Name <> "토적(단면적)" Then Throw New InvalidOperationException("기존 계산이 사용하는 토적(단면적) 시트를 선택하세요.")
        Dim data = PrepareAppend(sheet, rows, interval)
        ' The last used row is found by jumping up from the bottom of column A, so the new rows
        ' start right after the final station.
        Dim lastRow = CInt(sheet.Cells(sheet.Rows.Count, 1).[End](Excel.XlDirection.xlUp).Row)
        Dim target = sheet.Range(sheet.Cells(lastRow + 1, 1), sheet.Cells(lastRow + rows.Count, 25))
        progress.Report(rows.Count & "개 측점을 기존 토적표에 추가하고 있습니다")
        ' The formulas of the target area are captured before formats are pasted, so WriteRows can
        ' put back the earlier contents.
        Dim previous = target.Formula
        ' Row 3 is the first data row, and its formats over columns A to Y are copied onto the new
        ' rows.
        sheet.Range("A3:Y3").Copy()
        target.PasteSpecial(Excel.XlPasteType.xlPasteFormats)
        app.CutCopyMode = 0
        Dim extraSheet As Excel.Worksheet = Nothing
        Try
            extraSheet = EarthworkWorkbook.WriteExtras(CType(sheet.Parent, Excel.Workbook), rows)
            WriteRows(app, target, data, previous)
        Catch
            Dim alerts = app.DisplayAlerts
            Try
                app.DisplayAlerts = False
                extraSheet?.Delete()
            Finally
                app.DisplayAlerts = alerts
            End Try
            Throw
        End Try
        sheet.Activate()
        target.Select()

        progress.Report(rows.Count & "개 측점 추가 완료")
    End Sub

    ''' <summary>
    ''' Checks that the sheet can take the new rows and returns the value matrix to write. The first
    ''' new row's distance is tied to the sheet's last existing station.
    ''' </summary>
    Friend Shared Function PrepareAppend(ByVal sheet As Excel.Worksheet, ByVal rows As List(Of CadQuantityTable.Section), ByVal interval As Double) As Object(,)
        ValidateSheet(sheet)
        If rows.Select(Function(r) r.Side).Distinct().Count() <> 1 Then Throw New InvalidOperationException("한 안씩 추가하세요.")
        Dim calculated = CadQuantityTable.Ordered(rows, interval)
        Dim lastRow = CInt(sheet.Cells(sheet.Rows.Count, 1).[End](Excel.XlDirection.xlUp).Row)
        ' A last row below 2 means the two header rows themselves are missing.
        If lastRow < 2 Then Throw New InvalidOperationException("기존 토적표 제목을 확인하세요.")
        Dim structureGroups = calculated.Where(Function(s) s.StructureGroup <> "").Select(Function(s) s.StructureGroup).Distinct().ToList()
        If structureGroups.Count > 1 Then Throw New InvalidOperationException("측구·호안 자료는 각각 별도 토적표로 가져오세요.")
        ' Structure columns T to V hold a single work type. Its name in T1 must match the CAD
        ' group under the same key normalization.
        If structureGroups.Count = 1 AndAlso
            CadQuantityTable.Key(Convert.ToString(sheet.Range("T1").Value2)) <> CadQuantityTable.Key(structureGroups(0)) Then
            Throw New InvalidOperationException("기존 T~V열 공종과 CAD의 " & structureGroups(0) & " 구분이 다릅니다. 새 토적표로 가져오세요.")
        End If
        If lastRow + calculated.Count > sheet.Rows.Count Then Throw New InvalidOperationException("시트 마지막 행을 초과합니다.")
        Dim target = sheet.Range(sheet.Cells(lastRow + 1, 1), sheet.Cells(lastRow + calculated.Count, 25))
        Dim merged = target.MergeCells
        ' MergeCells is not a Boolean when the range is partly merged, so that case is rejected
        ' along with fully merged ranges.
        If Not TypeOf merged Is Boolean OrElse CBool(merged) OrElse target.ListObject IsNot Nothing Then
            Throw New InvalidOperationException("추가 영역에 병합 셀 또는 Excel 표 개체가 있습니다.")
        End If
        If CDbl(sheet.Application.WorksheetFunction.CountA(target)) > 0 Then
            Throw New InvalidOperationException("추가할 영역에 기존 값이 있습니다. 빈 영역을 확인하세요.")
        End If
        Dim previous As Double = -1
        ' Each existing row is rebuilt as "NO.<A>+<C>", needs "+" in column B, and needs an offset
        ' below the interval. Its chainage must also rise strictly from the row before.
        For row = 3 To lastRow
            Dim existing = CadQuantityTable.ParseStation("NO." & Convert.ToString(sheet.Cells(row, 1).Value2, Globalization.CultureInfo.InvariantCulture) & "+" & Convert.ToString(sheet.Cells(row, 3).Value2, Globalization.CultureInfo.InvariantCulture))
            If existing Is Nothing OrElse Convert.ToString(sheet.Cells(row, 2).Value2) <> "+" OrElse existing.Offset >= interval OrElse existing.Chainage(interval) <= previous Then Throw New InvalidOperationException(row & "행의 기존 측점·간격·순서를 확인하세요.")
            If row > 3 Then
                Dim existingDistance As Double
                ' Column D must equal the chainage difference to within 1e-6. For example,
                ' chainages 0 and 40 require D to be 40, so a wrong interval entry is caught here.
                If Not Double.TryParse(Convert.ToString(sheet.Cells(row, 4).Value2, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, existingDistance) OrElse Math.Abs(existingDistance - (existing.Chainage(interval) - previous)) > 0.000001 Then
                    Throw New InvalidOperationException(row & "행의 기존 거리와 입력한 측점 간격이 다릅니다. 간격 설정을 확인하세요.")
                End If
            End If
            previous = existing.Chainage(interval)
        Next

        Dim data = CadQuantityTable.Matrix(calculated, interval)
        ' With no data rows (lastRow 2) the loop is skipped and the matrix keeps its own first
        ' distance.
        If lastRow >= 3 Then
            If calculated(0).Chainage(interval) <= previous Then Throw New InvalidOperationException("기존 마지막 측점보다 뒤의 측점만 추가할 수 있습니다. 중복·이전 측점은 새 토적표 작성으로 가져오세요.")
            ' Column index 3 is column D. For example, a last existing chainage of 80 and a first
            ' new chainage of 100 give a distance of 20, rounded to 8 decimals.
            data(0, 3) = Math.Round(calculated(0).Chainage(interval) - previous, 8)
        End If
        Return data
    End Function

    ''' <summary>
    ''' A sheet is accepted only when it is unprotected and each listed header cell, after Key
    ''' normalization, starts with its expected title. Row 1 or row 2 is checked depending on the
    ''' column.
    ''' </summary>
    Friend Shared Sub ValidateSheet(ByVal sheet As Excel.Worksheet)
        If sheet.ProtectContents Then Throw New InvalidOperationException("보호된 시트에는 입력할 수 없습니다.")
        Dim headers As New Dictionary(Of String, String) From {
            {"A1", "측점"}, {"D1", "거리"}, {"E1", "흙쌓기"}, {"F2", "토사DZ"},
            {"G2", "토사DT"}, {"H2", "리핑암"}, {"I2", "발파암"}, {"J2", "답"},
            {"K2", "답외"}, {"L2", "성토부"}, {"M2", "절토부"}, {"N2", "줄떼"},
            {"O2", "거적떼"}, {"P1", "층따기"}, {"Q1", "법면다짐"}, {"R1", "벌목"},
            {"S1", "벌개재근"}, {"T2", "터파기"}, {"U2", "되메우기"}, {"V2", "둑쌓기"},
            {"W1", "호안길이"}, {"X1", "사석부설"}, {"Y1", "필터매트"}}
        For Each item In headers
            If Not CadQuantityTable.Key(Convert.ToString(sheet.Range(item.Key).Value2)).StartsWith(CadQuantityTable.Key(item.Value), StringComparison.Ordinal) Then
                Throw New InvalidOperationException("지경우1토적표와 같은 열 구성의 시트를 선택하세요. " & item.Key & " 제목: " & item.Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the values with Excel events turned off so sheet event handlers do not react to the
    ''' bulk write. The EnableEvents setting is restored whatever happens.
    ''' </summary>
    Friend Shared Sub WriteRows(ByVal excelApp As Excel.Application, ByVal target As Excel.Range, ByVal data As Object(,), ByVal previous As Object)
        Dim enableEvents = excelApp.EnableEvents
        Try
            excelApp.EnableEvents = False
            Try
                target.Value2 = data
            Catch writeEx As Exception
                ' After a failed write the captured formulas are put back and the original error
                ' is rethrown. If restoring also fails, the new error keeps the write error as its
                ' inner exception.
                Try
                    target.Formula = previous
                Catch restoreEx As Exception
                    Throw New InvalidOperationException("입력과 원래 값 복원이 모두 실패했습니다. 저장하지 말고 대상 범위를 확인하세요. " & restoreEx.Message, writeEx)
                End Try
                Throw
            End Try
        Finally
            excelApp.EnableEvents = enableEvents
        End Try
    End Sub
End Class
