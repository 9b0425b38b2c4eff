' Builds a culvert quantity workbook from packaged Excel templates: a dialog collects diameter,
' body, inlet, outlet, cutoff-wall and earthwork choices, then either hands them to
' CulvertInputWorkflow.ChangeSelection or calls CreateWorkbook. CreateWorkbook opens one to three
' templates chosen by diameter and slope, copies five part sheets into a new book, and rewrites
' their cross-sheet formulas to point at the copied 본체 sheet. The 토공 sheet is then rebuilt below
' row 19 by BuildEarthwork (with BuildSoilAdditional and BuildSelectedExtras), ApplySoilDefaults
' (with ApplyChuteDefaults) and FormatEarthwork. These steps write and read each other's fixed row
' addresses, so they must run in that order. The book is recalculated, checked for errors and
' external links, saved to a hidden temporary file beside the target and moved into place, with
' Excel's event, alert and macro-security settings restored in a Finally block.
Imports Microsoft.Office.Interop.Excel
Imports System

Friend NotInheritable Class CulvertAssemblyWorkflow
    ''' <summary>
    ''' Carries one set of choices between the dialog, CulvertInputWorkflow and CreateWorkbook.
    ''' CreateWorkbook accepts only these single letters: Inlet A–E, Outlet A–F, and A or B for Wall
    ''' and Soil. Body is 360 or 180, and each slope is the second number of a 1:n ratio. The
    ''' initializers give the values a Selection has when a caller leaves a field unset.
    ''' </summary>
    Friend Class Selection
        Public Diameter As Integer = 1000
        Public Body As Integer = 360
        Public Inlet As String = "A"
        Public InletSlope As Double = 2.0
        Public Outlet As String = "A"
        Public OutletSlope As Double = 2.0
        Public Wall As String = "A"
        Public Soil As String = "A"
    End Class

    ''' <summary>
    ''' List order matters: Run turns a list position into the type letter by adding it to the
    ''' character code of "A" (65), so the fifth inlet entry is E and the sixth outlet entry is F.
    ''' </summary>
    Private Shared ReadOnly InletLabels() As String = {"팔자형(A)", "일자형(B)", "집수정(C, 유입관)", "집수정(D, 유입수로)", "면벽형(E)"}
    Private Shared ReadOnly OutletLabels() As String = {"팔자형(A)", "일자형(B)", "도수로(C)", "도수로(D, 감세공)", "도수로(E, 2단)", "도수로(F, 유출부확장)"}

    ''' <summary>
    ''' Shows the choice dialog for the active workbook and produces the output file. If
    ''' CulvertInputWorkflow.ReadSelection returns a selection, it pre-fills every combo and enables
    ''' carry-over. Otherwise the dialog starts from D1000, 360°, inlet and outlet A at 1:2, wall A
    ''' and soil A. Cancelling either the dialog or the save dialog returns without touching any
    ''' workbook.
    ''' </summary>
    Friend Shared Sub Run(ByVal app As Microsoft.Office.Interop.Excel.Application)
        Dim book As Workbook = app.ActiveWorkbook
        Dim selectionFromInput As Selection = CulvertInputWorkflow.ReadSelection(book)
        Using dialog As New System.Windows.Forms.Form With {.Text = "배수통관 수량산출서", .Width = 660, .Height = 590, .StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen, .FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False, .AutoScaleMode = System.Windows.Forms.AutoScaleMode.None, .Font = New System.Drawing.Font("맑은 고딕", 10.0F)}
            Dim labels() As String = {"규격", "본체 형식", "유입구 형식", "유입구 경사비", "유출구 형식", "유출구 경사비", "차수벽", "토공"}
            ' Each inner array fills the combo with the same index: (0) diameter, (1) body, (2)
            ' inlet type, (3) inlet slope, (4) outlet type, (5) outlet slope, (6) wall, (7) soil.
            ' All later code addresses the combos by these positions.
            Dim values()() As Object = {New Object() {"D600 mm", "D800 mm", "D1000 mm", "D1200 mm"}, New Object() {"360°", "180°"}, InletLabels.Cast(Of Object)().ToArray(), New Object() {"1:1.5", "1:2", "1:3"}, OutletLabels.Cast(Of Object)().ToArray(), New Object() {"1:1.5", "1:2", "1:3"}, New Object() {"전체(A)", "상부 제외(B)"}, New Object() {"얕은터파기(A)", "깊은터파기(B)"}}
            Dim combos As New List(Of System.Windows.Forms.ComboBox)
            For index As Integer = 0 To labels.Length - 1
                Dim combo As New System.Windows.Forms.ComboBox With {.Left = 155, .Top = 22 + index * 43, .Width = 460, .DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList}
                combo.Items.AddRange(values(index))
                dialog.Controls.Add(New System.Windows.Forms.Label With {.Text = labels(index), .Left = 22, .Top = combo.Top + 4, .Width = 130})
                dialog.Controls.Add(combo)
                combos.Add(combo)
                ' Selecting index 0 inside the loop leaves every combo with a selection. The lines
                ' below then override diameter (index 2 = D1000) and both slopes (index 1 = 1:2).
                combo.SelectedIndex = 0
            Next
            combos(0).SelectedIndex = 2
            combos(3).SelectedIndex = 1
            combos(5).SelectedIndex = 1
            ' Only outlet types B and C (indexes 1 and 2) are offered a 1:1 outlet slope, the same
            ' limit CreateWorkbook enforces. The handler refills the list, keeps the previous
            ' slope if it still exists, and otherwise falls back to 1:2. For example, switching
            ' from B at 1:1 to A drops 1:1 and selects 1:2. The handler is attached before the
            ' pre-fill, so setting the outlet type rebuilds the list first and a saved 1:1 slope
            ' can then be selected.
            AddHandler combos(4).SelectedIndexChanged, Sub()
                                                           Dim previous As String = CStr(combos(5).SelectedItem)
                                                           combos(5).Items.Clear()
                                                           combos(5).Items.AddRange(If(combos(4).SelectedIndex = 1 OrElse combos(4).SelectedIndex = 2, New Object() {"1:1", "1:1.5", "1:2", "1:3"}, New Object() {"1:1.5", "1:2", "1:3"}))
                                                           combos(5).SelectedItem = previous
                                                           If combos(5).SelectedIndex < 0 Then combos(5).SelectedItem = "1:2"
                                                       End Sub
            If selectionFromInput IsNot Nothing Then
                ' Pre-fill reverses the conversion used when the choice is built. The diameter is
                ' looked up by position, and a type letter becomes an index by subtracting the
                ' code of "A" ("C" gives 2). Slopes are matched by their text, formatted
                ' invariantly, so 1.5 becomes "1:1.5".
                combos(0).SelectedIndex = Array.IndexOf(New Integer() {600, 800, 1000, 1200}, selectionFromInput.Diameter)
                combos(1).SelectedIndex = If(selectionFromInput.Body = 360, 0, 1)
                combos(2).SelectedIndex = Convert.ToInt32(selectionFromInput.Inlet(0)) - 65
                combos(3).SelectedItem = "1:" & selectionFromInput.InletSlope.ToString(System.Globalization.CultureInfo.InvariantCulture)
                combos(4).SelectedIndex = Convert.ToInt32(selectionFromInput.Outlet(0)) - 65
                combos(5).SelectedItem = "1:" & selectionFromInput.OutletSlope.ToString(System.Globalization.CultureInfo.InvariantCulture)
                combos(6).SelectedIndex = If(selectionFromInput.Wall = "A", 0, 1)
                combos(7).SelectedIndex = If(selectionFromInput.Soil = "A", 0, 1)
            End If
            ' Carry-over is only possible when an existing selection was read, so the box is
            ' otherwise both disabled and unchecked.
            Dim carryOriginal As New System.Windows.Forms.CheckBox With {.Text = "현재 배수통관 산출서의 수정값 이어받기", .Left = 22, .Top = 368, .Width = 600, .Height = 28, .Enabled = (selectionFromInput IsNot Nothing), .Checked = (selectionFromInput IsNot Nothing)}
            dialog.Controls.Add(carryOriginal)
            dialog.Controls.Add(New System.Windows.Forms.Label With {.Text = "본체·유입구·유출구·차수벽·토공 산출근거 5개 시트를 함께 만듭니다." & Environment.NewLine & If(selectionFromInput Is Nothing, "기존 산출서를 열고 이 메뉴를 실행하면 수정값을 이어받을 수 있습니다.", "확실한 수정값은 자동 반영하고 나머지는 입력승계 확인 시트에 보존합니다."), .Left = 22, .Top = 405, .Width = 600, .Height = 50})
            Dim create As New System.Windows.Forms.Button With {.Text = "수량산출서 만들기", .Left = 330, .Top = 489, .Width = 175, .Height = 34, .DialogResult = System.Windows.Forms.DialogResult.OK}
            Dim cancel As New System.Windows.Forms.Button With {.Text = "취소", .Left = 515, .Top = 489, .Width = 100, .Height = 34, .DialogResult = System.Windows.Forms.DialogResult.Cancel}
            dialog.Controls.AddRange(New System.Windows.Forms.Control() {create, cancel})
            dialog.AcceptButton = create : dialog.CancelButton = cancel
            QuantityDialogLayout.Prepare(dialog, app.Hwnd)
            If dialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return
            ' The combos are turned back into a Selection. A slope is read by dropping the leading
            ' "1:" and parsing the rest invariantly ("1:1.5" gives 1.5). A type index becomes a
            ' letter by adding 65 (index 3 gives "D").
            Dim choice As New Selection With {.Diameter = (New Integer() {600, 800, 1000, 1200})(combos(0).SelectedIndex), .Body = If(combos(1).SelectedIndex = 0, 360, 180), .Inlet = Convert.ToChar(65 + combos(2).SelectedIndex).ToString(), .InletSlope = Double.Parse(CStr(combos(3).SelectedItem).Substring(2), System.Globalization.CultureInfo.InvariantCulture), .Outlet = Convert.ToChar(65 + combos(4).SelectedIndex).ToString(), .OutletSlope = Double.Parse(CStr(combos(5).SelectedItem).Substring(2), System.Globalization.CultureInfo.InvariantCulture), .Wall = If(combos(6).SelectedIndex = 0, "A", "B"), .Soil = If(combos(7).SelectedIndex = 0, "A", "B")}
            ' The suggested name embeds the diameter and, with carry-over, a timestamp. For
            ' example, D800 without carry-over gives 배수통관_D800_산출근거.xlsx.
            Using dialogSave As New System.Windows.Forms.SaveFileDialog With {.Filter = "Excel 수량산출서 (*.xlsx)|*.xlsx", .DefaultExt = "xlsx", .AddExtension = True, .OverwritePrompt = True, .FileName = "배수통관_D" & choice.Diameter & If(carryOriginal.Checked, "_변경_" & DateTime.Now.ToString("yyyyMMdd_HHmmss"), "_산출근거") & ".xlsx"}
                If dialogSave.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    ' With carry-over the source workbook goes to
                    ' CulvertInputWorkflow.ChangeSelection; otherwise a fresh workbook is built
                    ' from the templates alone.
                    If carryOriginal.Checked Then CulvertInputWorkflow.ChangeSelection(book, choice, dialogSave.FileName) Else CreateWorkbook(app, choice, dialogSave.FileName)
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Maps a diameter and slope to a template catalog id. The slope picks a base (1 → 60, 1.5 →
    ''' 64, 2 → 68, 3 → 72), and the diameter's position in 600/800/1000/1200 is added. For example,
    ''' D1000 at 1:2 gives 68 + 2 = 70, formatted as "q070". Slopes are compared exactly, so any
    ''' other slope or diameter throws ArgumentException.
    ''' </summary>
    Friend Shared Function TemplateId(ByVal diameter As Integer, ByVal slope As Double) As String
        Dim diameterIndex As Integer = Array.IndexOf(New Integer() {600, 800, 1000, 1200}, diameter)
        Dim slopeBase As Integer = If(slope = 1.0, 60, If(slope = 1.5, 64, If(slope = 2.0, 68, If(slope = 3.0, 72, -1))))
        If diameterIndex < 0 OrElse slopeBase < 0 Then Throw New ArgumentException("등록되지 않은 관경 또는 경사비입니다.")
        Return "q" & (slopeBase + diameterIndex).ToString("000", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Builds, validates and saves the workbook, then reopens the saved file and returns it. Inputs
    ''' are checked before Excel is touched. The output must end in .xlsx and must not be open in
    ''' this Excel instance, compared by full path ignoring case. If anything fails later, the
    ''' Finally blocks still close the temporary workbooks, delete the temporary files and restore
    ''' the application settings.
    ''' </summary>
    Friend Shared Function CreateWorkbook(ByVal app As Microsoft.Office.Interop.Excel.Application, ByVal choice As Selection, ByVal outputPath As String) As Workbook
        If choice Is Nothing OrElse Not (New Integer() {180, 360}).Contains(choice.Body) OrElse Not (New String() {"A", "B", "C", "D", "E"}).Contains(choice.Inlet) OrElse Not (New String() {"A", "B", "C", "D", "E", "F"}).Contains(choice.Outlet) OrElse Not (New String() {"A", "B"}).Contains(choice.Wall) OrElse Not (New String() {"A", "B"}).Contains(choice.Soil) Then Throw New ArgumentException("선택한 형식을 확인해 주세요.")
        ' A 1:1 inlet slope is never accepted, and a 1:1 outlet slope only for outlet B or C;
        ' these are the same limits the dialog's slope lists apply.
        If choice.InletSlope = 1 OrElse (choice.OutletSlope = 1 AndAlso choice.Outlet <> "B" AndAlso choice.Outlet <> "C") Then Throw New ArgumentException("해당 경사비의 원본 양식이 없습니다.")
        If Not String.Equals(IO.Path.GetExtension(outputPath), ".xlsx", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException(".xlsx 파일로 저장해 주세요.")
        outputPath = IO.Path.GetFullPath(outputPath)
        For Each open As Workbook In app.Workbooks
            If String.Equals(open.FullName, outputPath, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("같은 이름의 파일이 열려 있습니다. 다른 이름으로 저장해 주세요.")
        Next
        Dim currentBook As Workbook
        ' Body, wall and earthwork sheets always come from the chosen diameter's 1:2 template;
        ' only the inlet and outlet sheets follow their own slopes. Duplicate ids are collapsed
        ' below, so D1000 with both slopes at 1:2 opens a single template (q070) for all five
        ' sheets.
        Dim templateIds() As String = {TemplateId(choice.Diameter, 2.0), TemplateId(choice.Diameter, choice.InletSlope), TemplateId(choice.Diameter, choice.OutletSlope)}
        Dim catalog As List(Of QuantityTemplateWorkflow.Entry) = QuantityTemplateWorkflow.ReadCatalog()
        Dim sources As New Dictionary(Of String, Workbook)
        Dim tempPaths As New List(Of String)
        ' AutomationSecurity is read and written late-bound through InvokeMember. All three saved
        ' values are put back in the inner Finally.
        Dim previousEvents As Boolean = app.EnableEvents, previousAlerts As Boolean = app.DisplayAlerts, previousSecurity As Object = app.GetType().InvokeMember("AutomationSecurity", Reflection.BindingFlags.GetProperty, Nothing, app, Nothing)
        Dim book As Workbook = Nothing
        ' The workbook is first saved under a dot-prefixed random name in the destination folder
        ' and only then moved or swapped onto outputPath. A failed save therefore leaves any
        ' existing output file as it was.
        Dim tempPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(outputPath), "." & Guid.NewGuid().ToString("N") & ".xlsx")
        Try
            ' Events and alerts are switched off while templates are opened and sheets copied,
            ' renamed and deleted. AutomationSecurity is set to 3 for the same span.
            app.EnableEvents = False : app.DisplayAlerts = False : app.GetType().InvokeMember("AutomationSecurity", Reflection.BindingFlags.SetProperty, Nothing, app, New Object() {3})
            For Each templateEntryId In templateIds.Distinct()
                Dim templatePath As String = IO.Path.Combine(IO.Path.GetTempPath(), "TelraVik_" & Guid.NewGuid().ToString("N") & ".xlsx")
                tempPaths.Add(templatePath)
                ' Each template is extracted to its own uniquely named file in the temp folder and
                ' opened read-only without updating links. catalog.Single throws if the id is
                ' missing or listed more than once. The path is recorded before the write, so the
                ' Finally block deletes it even if the write or open fails.
                IO.File.WriteAllBytes(templatePath, QuantityTemplateWorkflow.ReadTemplate(catalog.Single(Function(x) x.Id = templateEntryId)))
                sources.Add(templateEntryId, app.Workbooks.Open(templatePath, UpdateLinks:=0, [ReadOnly]:=True))
            Next
            ' The new book's only sheet gets a temporary name that cannot collide with the five
            ' part names. It is deleted once the copies exist, because a workbook can never be
            ' left without a sheet.
            book = app.Workbooks.Add(XlWBATemplate.xlWBATWorksheet)
            Dim firstSheet As Worksheet = CType(book.Worksheets(1), Worksheet)
            firstSheet.Name = "생성중"
            ' With a 1:1 outlet slope the template's sheet letters are offset: outlet B uses sheet
            ' 유출구A and outlet C uses 유출구B. The copied sheet's A1 title is then rewritten below to
            ' name the chosen outlet. Otherwise the chosen letter is used directly.
            Dim outletSheet As String = If(choice.OutletSlope = 1, If(choice.Outlet = "B", "A", "B"), choice.Outlet)
            Dim sourceSheets() As String = {If(choice.Body = 360, "본체", "본체(무근)"), "유입구" & choice.Inlet, "유출구" & outletSheet, "차수벽" & choice.Wall, "토공" & choice.Soil}
            ' Parallel to sourceSheets: body, wall and earthwork come from the 1:2 template
            ' (templateIds(0)), the inlet from the inlet-slope template and the outlet from the
            ' outlet-slope template.
            Dim sourceTemplateIds() As String = {templateIds(0), templateIds(1), templateIds(2), templateIds(0), templateIds(0)}
            For sheetIndex As Integer = 0 To 4
                Dim source As Worksheet = CType(sources(sourceTemplateIds(sheetIndex)).Worksheets(sourceSheets(sheetIndex)), Worksheet)
                ' Each copy is appended after the current last sheet, so the order is body, inlet,
                ' outlet, wall, earthwork. The body is copied first, so it already exists when the
                ' later sheets' formulas are rebound to '본체'.
                source.Copy(After:=book.Worksheets(book.Worksheets.Count))
                Dim copied As Worksheet = CType(book.Worksheets(book.Worksheets.Count), Worksheet)
                copied.Name = (New String() {"본체", "유입구", "유출구", "차수벽", "토공"})(sheetIndex)
                ' The earthwork sheet (index 4) is not rebound; BuildEarthwork rebuilds its
                ' calculation area instead.
                If sheetIndex < 4 Then Rebind(source, copied, choice)
                If sheetIndex = 2 AndAlso choice.OutletSlope = 1 Then Put(copied, "A1", "유출구" & choice.Outlet & " 수량산출근거 (1:1)")
            Next
            firstSheet.Delete()
            ' BuildEarthwork lays out the rows that ApplySoilDefaults fills. ApplySoilDefaults
            ' reads default values from the source templates' own earthwork sheets, which is why
            ' the templates stay open until after this call.
            BuildEarthwork(book, choice)
            ApplySoilDefaults(book, choice, sources(templateIds(0)), sources(templateIds(1)), sources(templateIds(2)))
            ' Sheet copies can bring along names that point back into a template, shown by a
            ' bracketed file reference, or at nothing, shown by #REF!. Deleting them removes those
            ' references before the link check below.
            For Each workbookName As Name In book.Names
                If CStr(workbookName.RefersTo).Contains("[") OrElse CStr(workbookName.RefersTo).Contains("#REF!") Then workbookName.Delete()
            Next
            ' The first full calculation gives ValidateGeometry real values. ValidateGeometry must
            ' run before FormatEarthwork, because that step moves results from column AB to column
            ' X on many rows, and ValidateGeometry reads AB25, AB40 and AB55. The second
            ' calculation refreshes the results after the formulas are rewritten.
            app.CalculateFull() : ValidateGeometry(book, choice) : FormatEarthwork(book) : FormatPartQuantities(book) : app.CalculateFull()
            For Each sheet As Worksheet In book.Worksheets
                Dim values(,) As Object = TryCast(sheet.UsedRange.Value2, Object(,))
                If values IsNot Nothing Then
                    ' Every used cell of every sheet is scanned. An ErrorWrapper, or an integer
                    ' below the threshold, counts as an Excel error and aborts before anything is
                    ' saved. Text results such as "깊이 입력" pass this check.
                    For Each item In values
                        If TypeOf item Is Runtime.InteropServices.ErrorWrapper Then Throw New InvalidOperationException(sheet.Name & " 계산식 검증에 실패했습니다.")
                        If TypeOf item Is Integer AndAlso CInt(item) < -2146800000I Then Throw New InvalidOperationException(sheet.Name & " 계산식에 Excel 오류가 있습니다.")
                    Next
                End If
            Next
            ' Any remaining link to another workbook aborts the save. When the book has no links,
            ' TryCast yields Nothing and the check is skipped.
            Dim links As Array = TryCast(book.LinkSources(XlLink.xlExcelLinks), Array)
            If links IsNot Nothing AndAlso links.Length > 0 Then Throw New InvalidOperationException("외부 파일 참조가 남아 있어 저장하지 않았습니다.")
            CType(book.Worksheets("본체"), Worksheet).Activate()
            WeirInputCarry.CaptureCulvertBaseline(book, choice)
            QuantityPrintLayout.Apply(book)
            ' After saving, this book and every template are closed and sources is cleared. On the
            ' success path the Finally block therefore finds nothing left to close.
            book.SaveAs(tempPath, XlFileFormat.xlOpenXMLWorkbook)
            book.Close(False) : book = Nothing
            For Each source As Workbook In sources.Values : source.Close(False) : Next
            sources.Clear()
            ' File.Replace swaps the temporary file onto an existing output without keeping a
            ' backup; File.Move is used when no file exists yet. Either way tempPath is gone
            ' afterwards, so the cleanup loop skips it.
            If IO.File.Exists(outputPath) Then IO.File.Replace(tempPath, outputPath, Nothing) Else IO.File.Move(tempPath, outputPath)
            ' The finished file is reopened for editing and returned. If anything earlier throws,
            ' currentBook is never assigned and the exception propagates after cleanup.
            currentBook = app.Workbooks.Open(outputPath, UpdateLinks:=0, [ReadOnly]:=False)
        Finally
            ' Cleanup is nested so the application settings are restored even if closing a
            ' workbook or deleting a file throws.
            Try
                If book IsNot Nothing Then book.Close(False)
                For Each source As Workbook In sources.Values
                    source.Close(False)
                Next
                For Each path As String In tempPaths.Concat({tempPath})
                    If IO.File.Exists(path) Then IO.File.Delete(path)
                Next
            Finally
                app.EnableEvents = previousEvents : app.DisplayAlerts = previousAlerts : app.GetType().InvokeMember("AutomationSecurity", Reflection.BindingFlags.SetProperty, Nothing, app, New Object() {previousSecurity})
            End Try
        End Try
        Return currentBook
    End Function

    ''' <summary>
    ''' After calculation, checks that every geometry link on the earthwork sheet resolved to a
    ''' positive number. For each of the body, inlet and outlet blocks (rows 25, 40, 55) it checks
    ''' length G, widths R and AB, and the start and end structure heights in J and X two rows
    ''' below. For chute outlets, every section length must also be positive and their sum must
    ''' equal the outlet length in G55 within 0.000001.
    ''' </summary>
    Private Shared Sub ValidateGeometry(ByVal book As Workbook, ByVal choice As Selection)
        Dim earthwork As Worksheet = CType(book.Worksheets("토공"), Worksheet)
        For Each row As Integer In {25, 40, 55}
            For Each address In {"G" & row, "R" & row, "AB" & row, "J" & (row + 2), "X" & (row + 2)}
                Dim value As Object = earthwork.Range(address).Value2
                If value Is Nothing OrElse Not TypeOf value Is Double OrElse CDbl(value) <= 0 Then Throw New InvalidOperationException("선택 형식의 연결 치수를 확인할 수 없습니다: 토공!" & address)
            Next
        Next
        ' These section counts match the section lists in BuildSelectedExtras: C and D have three,
        ' E five, F four, and A and B none. Sections start at row 129 and are eight rows apart, so
        ' outlet E reads its lengths from J129, J137, J145, J153 and J161.
        Dim chuteCount As Integer = If(choice.Outlet = "C" OrElse choice.Outlet = "D", 3, If(choice.Outlet = "E", 5, If(choice.Outlet = "F", 4, 0)))
        If chuteCount > 0 Then
            Dim total As Double = 0.0
            For i As Integer = 0 To chuteCount - 1
                Dim lengthValue As Object = earthwork.Range("J" & (129 + i * 8)).Value2
                If lengthValue Is Nothing OrElse Not TypeOf lengthValue Is Double OrElse CDbl(lengthValue) <= 0 Then Throw New InvalidOperationException("도수로 구간 길이 연결을 확인할 수 없습니다.")
                total += CDbl(lengthValue)
            Next
            If Math.Abs(total - CDbl(earthwork.Range("G55").Value2)) > 0.000001 Then Throw New InvalidOperationException("도수로 구간 길이의 합계가 전체 길이와 다릅니다.")
        End If
    End Sub

    ''' <summary>
    ''' Copies each cross-sheet formula from the template sheet onto the same cell of the copied
    ''' sheet. It reads from the source because a copy made across workbooks can point its
    ''' references back into the template. References to 본체 are rewritten cell by cell through
    ''' BodyReference, with $ signs dropped. If a formula still names a lettered part sheet such as
    ''' 유입구A afterwards, the new book cannot resolve it and the build aborts. Cells without a sheet
    ''' reference stay as copied.
    ''' </summary>
    Private Shared Sub Rebind(ByVal source As Worksheet, ByVal target As Worksheet, ByVal choice As Selection)
        Dim used As Range = source.UsedRange
        Dim formulas(,) As Object = CType(used.Formula, Object(,))
        For r As Integer = 1 To formulas.GetLength(0)
            For c As Integer = 1 To formulas.GetLength(1)
                Dim formula As String = TryCast(formulas(r, c), String)
                If formula IsNot Nothing AndAlso formula.StartsWith("=") AndAlso formula.Contains("!") Then
                    Dim changed As String = System.Text.RegularExpressions.Regex.Replace(formula, "'?본체'?!(\$?[A-Z]+\$?\d+)", Function(m) BodyReference(m.Groups(1).Value.Replace("$", ""), choice))
                    If System.Text.RegularExpressions.Regex.IsMatch(changed, "(?:유입구|유출구|차수벽)[A-F]!") Then Throw New InvalidOperationException("예상하지 못한 부위 참조: " & changed)
                    ' UsedRange.Formula is a 1-based array offset by the used range's first row
                    ' and column, and those are added back here. For example, in a used range
                    ' starting at B3, element (1,1) is written to B3.
                    CType(target.Cells(used.Row + r - 1, used.Column + c - 1), Range).Formula = changed
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns a reference to a dimension on the copied body sheet. For the 360° body the address
    ''' is kept unchanged. For the 180° body only the listed 360° addresses have a counterpart: H11
    ''' becomes '본체'!H8, and O11 becomes the sum of M8 and N10. Any other address throws rather than
    ''' linking to an unrelated cell.
    ''' </summary>
    Private Shared Function BodyReference(ByVal address As String, ByVal choice As Selection) As String
        If choice.Body = 360 Then Return "'본체'!" & address
        Select Case address
            Case "G3" : Return "'본체'!G3"
            Case "H11" : Return "'본체'!H8"
            Case "F13" : Return "'본체'!F10"
            Case "H7", "N11" : Return "'본체'!H14"
            Case "O11" : Return "('본체'!M8+'본체'!N10)"
            Case "H6", "H18" : Return "'본체'!H15"
            Case "N16" : Return "'본체'!N13"
            Case "D18" : Return "'본체'!E15"
            Case "V11" : Return "'본체'!V9"
            Case Else : Throw New InvalidOperationException("180° 본체의 대응 치수를 확인할 수 없습니다: " & address)
        End Select
    End Function

    ''' <summary>
    ''' A string beginning with "=" is written as a formula and anything else as a value, so callers
    ''' can pass text, numbers, Nothing or formulas to the same helper.
    ''' </summary>
    Private Shared Sub Put(ByVal sheet As Worksheet, ByVal address As String, ByVal value As Object)
        Dim cell As Range = sheet.Range(address)
        If TypeOf value Is String AndAlso CStr(value).StartsWith("=") Then cell.Formula = value Else cell.Value2 = value
    End Sub

    ''' <summary>
    ''' Merges the range, writes the value into its top-left cell and wraps it. Most of the
    ''' earthwork sheet is laid out through this helper, so later writes into a band go to its first
    ''' cell.
    ''' </summary>
    Private Shared Sub TextBand(ByVal sheet As Worksheet, ByVal address As String, ByVal value As Object)
        Dim band As Range = sheet.Range(address)
        band.Merge()
        Put(sheet, CType(band.Cells(1, 1), Range).Address(False, False, XlReferenceStyle.xlA1), value)
        band.WrapText = True : band.VerticalAlignment = XlVAlign.xlVAlignCenter
    End Sub

    ''' <summary>
    ''' Returns five formula fragments for one inlet or outlet type, in the order BuildEarthwork
    ''' uses them: length, start width, end width, start structure height and end structure height,
    ''' all on the copied part sheet. Types A and B use the same cells on both parts, except that
    ''' inlet B takes its start height from E29 and outlet B from E30. Some types switch to another
    ''' cell set when a particular cell holds a formula; outlet D, for example, uses U45, Q43 and
    ''' P40 instead of U44, Q42 and P39.
    ''' </summary>
    Private Shared Function Geometry(ByVal part As String, ByVal kind As String, ByVal book As Workbook) As String()
        Dim p As String = "'" & part & "'!"
        If part = "유입구" Then
            Select Case kind
                Case "A" : Return New String() {p & "D14", p & "O24", p & "K19*2", p & "D29+" & p & "F32+" & p & "E26", p & "E31+" & p & "F32+" & p & "E26"}
                Case "B" : Return New String() {p & "O15", p & "H7", p & "H21", p & "E29+" & p & "D9", p & "C12+" & p & "E15+" & p & "D9"}
                Case "C" : Return New String() {p & "G11+2*" & p & "K34", p & "N6+" & p & "K34+" & p & "R34", p & "N6+" & p & "K34+" & p & "R34", p & "G27+" & p & "V31", p & "G27+" & p & "V31"}
                Case "D" : Return New String() {p & "G11+2*" & p & "K34", p & "N6+" & p & "K34+" & p & "R34", p & "N6+" & p & "K34+" & p & "R34", p & "G27+" & p & "T31", p & "G27+" & p & "T31"}
                Case "E" : Dim upper As String = If(FormulaAt(book, "유입구", "O12"), "O12", "N13") : Return New String() {p & "T7", p & "I7", p & "I7", p & upper, p & upper}
                Case Else : Throw New ArgumentException("부위 형식이 없습니다.")
            End Select
        End If
        Select Case kind
            Case "A" : Return New String() {p & "D14", p & "O24", p & "K19*2", p & "D29+" & p & "F32+" & p & "E26", p & "E31+" & p & "F32+" & p & "E26"}
            Case "B" : Return New String() {p & "O15", p & "H7", p & "H21", p & "E30+" & p & "D9", p & "C12+" & p & "E15+" & p & "D9"}
            Case "C" : Return New String() {p & "L7", p & "U44", p & "U44", p & "Z12+" & p & "Q42", p & "P39+" & p & "Q42"}
            Case "D"
                Dim suffix As Boolean = FormulaAt(book, "유출구", "U45") : Dim upperSuffix As String = If(suffix, "U45", "U44") : Dim lowerSuffix As String = If(suffix, "Q43", "Q42") : Dim rateSuffix As String = If(suffix, "P40", "P39")
                Return New String() {p & "M7", p & upperSuffix, p & upperSuffix, p & "Z12+" & p & lowerSuffix, p & rateSuffix & "+" & p & lowerSuffix}
            Case "E" : Return New String() {p & "L7", p & "U44", p & "U44", p & If(FormulaAt(book, "유출구", "AA12"), "AA12", "Y12") & "+" & p & "Q42", p & "P39+" & p & "Q42"}
            Case "F" : Return New String() {p & "K7", p & "U42", p & "U42", p & "Z12+" & p & "Q40", p & "P37+" & p & "Q40"}
            Case Else : Throw New ArgumentException("부위 형식이 없습니다.")
        End Select
    End Function

    ''' <summary>
    ''' True only when the cell's Formula text begins with "="; empty cells and constants give
    ''' False. Geometry, ApplyChuteDefaults and BuildSelectedExtras use it to choose between two
    ''' sets of cell addresses for the same type.
    ''' </summary>
    Private Shared Function FormulaAt(ByVal book As Workbook, ByVal sheetName As String, ByVal address As String) As Boolean
        Return Convert.ToString(CType(book.Worksheets(sheetName), Worksheet).Range(address).Formula).StartsWith("=")
    End Function

    ''' <summary>
    ''' Writes the value and marks the cell as a site input: light yellow fill, three decimals, and
    ''' a stop-style validation that rejects numbers below 0 but allows blanks. Adjustment later
    ''' replaces that lower bound on some of these cells.
    ''' </summary>
    Private Shared Sub InputCell(ByVal sheet As Worksheet, ByVal address As String, ByVal value As Object)
        Put(sheet, address, value)
        Dim cell As Range = sheet.Range(address)
        cell.Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(255, 242, 204)) : cell.NumberFormat = "0.000"
        cell.Validation.Delete() : cell.Validation.Add(XlDVType.xlValidateDecimal, XlDVAlertStyle.xlValidAlertStop, XlFormatConditionOperator.xlGreaterEqual, "0") : cell.Validation.IgnoreBlank = True : cell.Validation.ErrorMessage = "0 이상의 숫자를 입력해 주세요." : cell.Validation.ShowError = True
    End Sub

    ''' <summary>
    ''' Rebuilds the earthwork sheet below row 19 and points the template's upper diagram cells at
    ''' the body geometry. Three 15-row blocks start at rows 25, 40 and 55 for body, inlet and
    ''' outlet. Within a block, row +1 holds the depths, rows +3 to +5 the end and middle sections,
    ''' row +6 the excavation, row +7 the deduction and row +8 the backfill; rows +10 to +13 are
    ''' left for ApplySoilDefaults. BuildSoilAdditional's totals and ValidateGeometry both rely on
    ''' these fixed addresses.
    ''' </summary>
    Private Shared Sub BuildEarthwork(ByVal book As Workbook, ByVal choice As Selection)
        Dim earthwork As Worksheet = CType(book.Worksheets("토공"), Worksheet)
        ' Shapes are deleted from the last index down, so removing one does not shift the indexes
        ' still to visit. Only shapes anchored at row 20 or below, inside the area cleared next,
        ' are removed.
        For shapeIndex As Integer = earthwork.Shapes.Count To 1 Step -1
            If earthwork.Shapes.Item(shapeIndex).TopLeftCell.Row >= 20 Then earthwork.Shapes.Item(shapeIndex).Delete()
        Next
        earthwork.Range("A20:AF250").UnMerge() : earthwork.Range("A20:AF250").Clear() : earthwork.Range("A20:AF250").Font.Name = "맑은 고딕" : earthwork.Range("A20:AF250").Font.Size = 10 : earthwork.Range("A20:AF250").RowHeight = 22
        Put(earthwork, "A1", "토공 수량산출근거 — " & If(choice.Soil = "A", "얕은터파기(A)", "깊은터파기(B)")) : Put(earthwork, "G3", "='본체'!G3")
        Dim upper As String = BodyReference("O11", choice) & "+" & BodyReference("N16", choice)
        Dim wallHeight As String = BodyReference("H18", choice) & "+2*" & BodyReference("D18", choice)
        ' The two soil layouts keep their cells one row apart. Soil A uses base row 17 and cells
        ' such as U11, M14 and I14; soil B uses row 18 and X10, M15 and I15. These cells are
        ' linked to the body dimensions, to the body block's start depth J26 and to the working
        ' margin R23, so the top diagram follows the rows built below.
        Dim bedding As String = BodyReference("V11", choice) : Dim baseRow As Integer = If(choice.Soil = "A", 17, 18)
        Put(earthwork, "I" & baseRow, "=" & bedding) : earthwork.Range("K" & baseRow & ":U" & baseRow).ClearContents() : earthwork.Range("K" & (baseRow + 1) & ":U19").ClearContents()
        If choice.Soil = "A" Then Put(earthwork, "V9", "=" & upper) : Put(earthwork, "U11", "=J26") : Put(earthwork, "M14", "=" & wallHeight) : Put(earthwork, "I14", "=R23") : Put(earthwork, "M6", "=M15+2*U11*X23") Else Put(earthwork, "W10", "=" & upper) : Put(earthwork, "X10", "=J26") : Put(earthwork, "M15", "=" & wallHeight) : Put(earthwork, "I15", "=R23") : Put(earthwork, "M6", "=M16+2*X10*X23")
        TextBand(earthwork, "B21:AF21", "구간별 터파기 · 폭/깊이가 변하는 구간은 시점·종점·중앙 단면으로 계산") : earthwork.Range("B21:AF21").Font.Bold = True
        ' R23 is the working margin per side and X23 the excavation slope; every section formula
        ' refers to them absolutely as $R$23 and $X$23. ApplySoilDefaults later overwrites both
        ' with values read from the template.
        TextBand(earthwork, "B22:AF22", "노란 셀은 현장 입력입니다. 길이·폭·구조물 높이는 선택한 도형의 치수에 연결됩니다.") : TextBand(earthwork, "B23:F23", "단위: m, ㎥") : TextBand(earthwork, "G23:Q23", "작업여유(편측)") : TextBand(earthwork, "R23:U23", 0.5) : InputCell(earthwork, "R23", 0.5) : TextBand(earthwork, "V23:W23", "경사 1:") : TextBand(earthwork, "X23:AF23", 1) : InputCell(earthwork, "X23", 1) : TextBand(earthwork, "B24:AF24", "유입·유출구 굴착깊이는 현장 지표·계획고에 따라 입력합니다. 형상 높이와 별도이며 자동 확정하지 않습니다.") : CType(earthwork.Rows(24), Range).RowHeight = 32
        ' The body block takes its length from BodyReference V11, both widths from the wall-height
        ' expression and both structure heights from O11 + N16. The inlet and outlet blocks take
        ' theirs from Geometry.
        Dim specs()() As String = {New String() {bedding, wallHeight, wallHeight, upper, upper}, Geometry("유입구", choice.Inlet, book), Geometry("유출구", choice.Outlet, book)}
        For block As Integer = 0 To 2
            Dim start As Integer = 25 + block * 15 : Dim partName As String = (New String() {"본체", "유입구", "유출구"})(block) : Dim g() As String = specs(block)
            TextBand(earthwork, "A" & start & ":A" & (start + 1), (block + 1).ToString() & ". " & partName) : TextBand(earthwork, "B" & start & ":F" & start, "길이 L") : TextBand(earthwork, "G" & start & ":L" & start, "=" & g(0)) : TextBand(earthwork, "M" & start & ":Q" & start, "시점폭 W₁") : TextBand(earthwork, "R" & start & ":U" & start, "=" & g(1)) : TextBand(earthwork, "V" & start & ":AA" & start, "종점폭 W₂") : TextBand(earthwork, "AB" & start & ":AF" & start, "=" & g(2))
            ' Only the body block gets a default start depth (1.2 for soil A, 2.2 for B), with its
            ' end depth following the start. Inlet and outlet depths start blank.
            TextBand(earthwork, "B" & (start + 1) & ":I" & (start + 1), "시점 굴착깊이 H₁") : TextBand(earthwork, "J" & (start + 1) & ":O" & (start + 1), Nothing) : InputCell(earthwork, "J" & (start + 1), If(block = 0, CObj(If(choice.Soil = "A", 1.2, 2.2)), Nothing))
            TextBand(earthwork, "P" & (start + 1) & ":W" & (start + 1), "종점 굴착깊이 H₂") : TextBand(earthwork, "X" & (start + 1) & ":AF" & (start + 1), Nothing) : InputCell(earthwork, "X" & (start + 1), If(block = 0, "=J" & (start + 1), Nothing))
            TextBand(earthwork, "B" & (start + 2) & ":I" & (start + 2), "시점 구조물 높이") : TextBand(earthwork, "J" & (start + 2) & ":O" & (start + 2), "=" & g(3)) : TextBand(earthwork, "P" & (start + 2) & ":W" & (start + 2), "종점 구조물 높이") : TextBand(earthwork, "X" & (start + 2) & ":AF" & (start + 2), "=" & g(4))
            ' End-section area is (width + 2 × margin + slope × depth) × depth; for example W₁ =
            ' 2, margin 0.5, slope 1 and H₁ = 1.2 give (2 + 1 + 1.2) × 1.2 = 5.04 ㎡. A blank depth
            ' yields the text "깊이 입력". Downstream formulas count their numeric inputs before
            ' computing, so the text is passed on rather than read as zero.
            TextBand(earthwork, "B" & (start + 3) & ":AA" & (start + 3), "시점 단면 A₁ = (W₁ + 2×작업여유 + 경사×H₁) × H₁") : TextBand(earthwork, "AB" & (start + 3) & ":AD" & (start + 3), "=IF(COUNT(J" & (start + 1) & ")=0,""깊이 입력"",(R" & start & "+2*$R$23+$X$23*J" & (start + 1) & ")*J" & (start + 1) & ")") : Put(earthwork, "AE" & (start + 3), "㎡")
            TextBand(earthwork, "B" & (start + 4) & ":AA" & (start + 4), "종점 단면 A₂ = (W₂ + 2×작업여유 + 경사×H₂) × H₂") : TextBand(earthwork, "AB" & (start + 4) & ":AD" & (start + 4), "=IF(COUNT(X" & (start + 1) & ")=0,""깊이 입력"",(AB" & start & "+2*$R$23+$X$23*X" & (start + 1) & ")*X" & (start + 1) & ")") : Put(earthwork, "AE" & (start + 4), "㎡")
            TextBand(earthwork, "B" & (start + 5) & ":AA" & (start + 5), "중앙 단면 Am = (평균폭 + 2×작업여유 + 경사×평균깊이) × 평균깊이") : TextBand(earthwork, "AB" & (start + 5) & ":AD" & (start + 5), "=IF(COUNT(J" & (start + 1) & ",X" & (start + 1) & ")<2,""깊이 입력"",((R" & start & "+AB" & start & ")/2+2*$R$23+$X$23*(J" & (start + 1) & "+X" & (start + 1) & ")/2)*(J" & (start + 1) & "+X" & (start + 1) & ")/2)") : Put(earthwork, "AE" & (start + 5), "㎡")
            ' Prismoidal volume L × (A₁ + 4Am + A₂) / 6, rounded to three decimals. With L = 10
            ' and all three areas 5.04 it gives 10 × 30.24 / 6 = 50.4 ㎥. The three blocks put this
            ' result in AB31, AB46 and AB61 and the backfill in AB33, AB48 and AB63, the addresses
            ' the summary rows use.
            TextBand(earthwork, "B" & (start + 6) & ":AA" & (start + 6), "터파기 = L × (A₁ + 4×Am + A₂) / 6") : TextBand(earthwork, "AB" & (start + 6) & ":AD" & (start + 6), "=IF(COUNT(AB" & (start + 3) & ":AB" & (start + 5) & ")<3,""깊이 입력"",ROUND(G" & start & "*(AB" & (start + 3) & "+4*AB" & (start + 5) & "+AB" & (start + 4) & ")/6,3))") : Put(earthwork, "AE" & (start + 6), "㎥")
            TextBand(earthwork, "B" & (start + 7) & ":AA" & (start + 7), "매설부 공제체적 (구조물·관 내부·수로 공간 중 되메우지 않는 체적)") : TextBand(earthwork, "AB" & (start + 7) & ":AD" & (start + 7), Nothing) : InputCell(earthwork, "AB" & (start + 7), Nothing) : Put(earthwork, "AE" & (start + 7), "㎥")
            ' When the deduction exceeds the excavation, backfill shows "공제 초과" instead of a
            ' negative number.
            TextBand(earthwork, "B" & (start + 8) & ":AA" & (start + 8), "되메우기 = 터파기 − 매설부 공제체적") : TextBand(earthwork, "AB" & (start + 8) & ":AD" & (start + 8), "=IF(COUNT(AB" & (start + 6) & ",AB" & (start + 7) & ")<2,""입력 필요"",IF(AB" & (start + 7) & ">AB" & (start + 6) & ",""공제 초과"",ROUND(AB" & (start + 6) & "-AB" & (start + 7) & ",3)))") : Put(earthwork, "AE" & (start + 8), "㎥")
            TextBand(earthwork, "B" & (start + 9) & ":AF" & (start + 9), "시·종점 사이 폭·깊이의 선형 변화 기준. 단차·감세공·확장부는 아래 추가구간에서 구분합니다.") : earthwork.Range("B" & (start + 9) & ":AF" & (start + 9)).Font.Size = 9 : earthwork.Range("A" & start & ":AF" & (start + 9)).Borders.LineStyle = XlLineStyle.xlContinuous
        Next
        ' BuildSoilAdditional lays out rows 70–119 and BuildSelectedExtras rows 125–219. The
        ' second call also overwrites AB81, AB83 and AB89, which the first created as inputs, so
        ' the order cannot be swapped.
        BuildSoilAdditional(earthwork, choice) : BuildSelectedExtras(earthwork, book, choice)
        earthwork.Range("G25:AF120").NumberFormat = "0.000"
        earthwork.PageSetup.PrintArea = "$A$1:$AF$219"
        earthwork.PageSetup.PrintTitleRows = "$1:$2"
        earthwork.PageSetup.Zoom = False
        earthwork.PageSetup.FitToPagesWide = 1
        earthwork.PageSetup.FitToPagesTall = False
        earthwork.ResetAllPageBreaks()
        earthwork.HPageBreaks.Add(earthwork.Range("A40"))
        earthwork.HPageBreaks.Add(earthwork.Range("A70"))
        earthwork.HPageBreaks.Add(earthwork.Range("A100"))
        ' The break at row 125 only serves outlets C to F, which have chute sections; for A and B,
        ' rows 125–172 are hidden.
        If choice.Outlet <> "A" AndAlso choice.Outlet <> "B" Then earthwork.HPageBreaks.Add(earthwork.Range("A125"))
        earthwork.HPageBreaks.Add(earthwork.Range("A173"))
        earthwork.HPageBreaks.Add(earthwork.Range("A200"))
    End Sub

    ''' <summary>
    ''' Reads a non-negative numeric default from a template sheet. Blanks, text, errors and
    ''' negatives throw with the sheet and address, so no bad default is written.
    ''' </summary>
    Private Shared Function OriginalNumber(ByVal sheet As Worksheet, ByVal address As String) As Double
        Dim value As Object = sheet.Range(address).Value2
        If TypeOf value IsNot Double OrElse CDbl(value) < 0 Then Throw New InvalidOperationException("원본 토공 기본값을 확인할 수 없습니다: " & sheet.Name & "!" & address)
        Return CDbl(value)
    End Function

    ''' <summary>
    ''' Turns an input cell back into a computed one: removes the fill from its whole merged area,
    ''' drops its validation and writes the formula.
    ''' </summary>
    Private Shared Sub Derived(ByVal sheet As Worksheet, ByVal address As String, ByVal formula As String)
        sheet.Range(address).MergeArea.Interior.ColorIndex = XlColorIndex.xlColorIndexNone : sheet.Range(address).Validation.Delete() : Put(sheet, address, formula)
    End Sub

    ''' <summary>
    ''' Makes a ± correction cell that starts at 0 and only accepts values at or above a formula
    ''' lower bound, usually the negated base value, so base plus correction cannot drop below zero.
    ''' For example, a bound of =-$J$35 with J35 = 1.6 allows corrections down to −1.6.
    ''' </summary>
    Private Shared Sub Adjustment(ByVal sheet As Worksheet, ByVal address As String, ByVal lower As String)
        InputCell(sheet, address, 0) : Dim cell As Range = sheet.Range(address) : cell.Validation.Delete() : cell.Validation.Add(XlDVType.xlValidateDecimal, XlDVAlertStyle.xlValidAlertStop, XlFormatConditionOperator.xlGreaterEqual, lower) : cell.Validation.ShowError = True : cell.Validation.ErrorMessage = "보정 후 값이 0 이상이 되도록 숫자를 입력해 주세요."
    End Sub

    ''' <summary>
    ''' Formula for the part of depth h that lies within a layer of the given height, MAX(0, MIN(h,
    ''' height)). With height 0.3, h = 0.5 gives 0.3 and h = −0.2 gives 0.
    ''' </summary>
    Private Shared Function Clipped(ByVal h As String, ByVal height As String) As String
        Return "MAX(0,MIN(" & h & "," & height & "))"
    End Function

    ''' <summary>
    ''' Formula for the area of a circle of the given radius lying below height h, measured from the
    ''' circle's bottom, with h clipped to 0…2r: r²·acos((r − h)/r) − (r − h)·√(2rh − h²). At h = r
    ''' it gives πr²/2, and at h = 2r the full πr².
    ''' </summary>
    Private Shared Function CircleArea(ByVal h As String, ByVal radius As String) As String
        Dim ch As String = Clipped(h, "2*" & radius)
        Return "(" & radius & "^2*ACOS((" & radius & "-" & ch & ")/" & radius & ")-(" & radius & "-" & ch & ")*SQRT(MAX(0,2*" & radius & "*" & ch & "-" & ch & "^2)))"
    End Function

    ''' <summary>
    ''' Formula for the body cross-section area lying within excavation depth h, built from stacked
    ''' layers that are each cut off by Clipped. The 360° body has a base of width H18 + 2·D18 up to
    ''' N16, then width H18 for N14, then width H6 up to O11. The 180° body uses its own two
    ''' rectangular layers plus CircleArea(rel) − CircleArea(MIN(rel, r)). That difference stays
    ''' zero until rel, the depth above N13 + M12, exceeds the radius M10, so only the circle above
    ''' its centre line adds area.
    ''' </summary>
    Private Shared Function BodyOccupied(ByVal h As String, ByVal choice As Selection) As String
        Dim b As String = "'본체'!"
        If choice.Body = 360 Then Return "(" & b & "H18+2*" & b & "D18)*" & Clipped(h, b & "N16") & "+" & b & "H18*" & Clipped(h & "-" & b & "N16", b & "N14") & "+" & b & "H6*" & Clipped(h & "-" & b & "N16-" & b & "N14", b & "O11-" & b & "N14")
        Dim rel As String = h & "-" & b & "N13-" & b & "M12" : Dim radius As String = b & "M10"
        Return "(" & b & "H15+2*" & b & "E15)*" & Clipped(h, b & "N13") & "+" & b & "H15*" & Clipped(h & "-" & b & "N13", b & "N10") & "+" & CircleArea(rel, radius) & "-" & CircleArea("MIN(" & rel & "," & radius & ")", radius)
    End Function

    ''' <summary>
    ''' Same prismoidal rule as the block rows, L × (a + 4m + b) / 6 rounded to three places. Each
    ''' argument is wrapped in parentheses so compound expressions combine correctly.
    ''' </summary>
    Private Shared Function PrismVolume(ByVal length As String, ByVal a As String, ByVal middle As String, ByVal b As String) As String
        Return "ROUND(" & length & "*((" & a & ")+4*(" & middle & ")+(" & b & "))/6,3)"
    End Function

    ''' <summary>
    ''' Replaces the generic defaults with values from the templates' earthwork sheets for the
    ''' chosen soil layout. Margin, slope and base depth come from the body template; the surface
    ''' deduction areas come from the inlet and outlet templates. It adds rows +10 to +13 to each
    ''' block, so each depth becomes base depth plus correction and each deduction becomes an
    ''' automatic buried volume plus correction. It relies on the layout from BuildEarthwork and
    ''' BuildSelectedExtras and must run after them.
    ''' </summary>
    Private Shared Sub ApplySoilDefaults(ByVal book As Workbook, ByVal choice As Selection, ByVal bodySource As Workbook, ByVal inletSource As Workbook, ByVal outletSource As Workbook)
        Dim earthwork As Worksheet = CType(book.Worksheets("토공"), Worksheet)
        Dim bodySoil As Worksheet = CType(bodySource.Worksheets("토공" & choice.Soil), Worksheet)
        Dim baseDepth As Double = OriginalNumber(bodySoil, If(choice.Soil = "A", "U11", "X10"))
        Dim baseWidth As Double = OriginalNumber(bodySoil, If(choice.Soil = "A", "M15", "M16"))
        InputCell(earthwork, "R23", OriginalNumber(bodySoil, If(choice.Soil = "A", "I14", "I15")))
        ' The slope is recovered from the template's top width, base width and depth: (M6 − base
        ' width) / (2 × depth). For example, a top width of 6.2, base width 3 and depth 1.6 give
        ' 3.2 / 3.2 = 1.
        InputCell(earthwork, "X23", (OriginalNumber(bodySoil, "M6") - baseWidth) / (2 * baseDepth))
        Put(earthwork, "B22", "노란 셀만 현장 조건에 맞게 수정합니다. 흰 셀은 원본 기본값 또는 도형에 연결된 계산값입니다.")
        Put(earthwork, "B24", "굴착깊이는 원본 토공 기본값 + 현장 보정값입니다. 구조물 높이와 지표 높이는 구분하여 적용합니다.")
        Dim chuteCount As Integer = If(choice.Outlet = "C" OrElse choice.Outlet = "D", 3, If(choice.Outlet = "E", 5, If(choice.Outlet = "F", 4, 0)))
        For block As Integer = 0 To 2
            Dim start As Integer = 25 + block * 15
            ' J35, the body block's original depth, is the single base depth; the inlet and outlet
            ' blocks show it by reference, so changing J35 shifts all three. The deduction
            ' correction may not go below the negated automatic volume in row +12.
            TextBand(earthwork, "B" & (start + 10) & ":I" & (start + 10), "원본 굴착깊이") : TextBand(earthwork, "J" & (start + 10) & ":O" & (start + 10), If(block = 0, CObj(baseDepth), "=$J$35")) : TextBand(earthwork, "P" & (start + 10) & ":W" & (start + 10), "공제체적 보정 ±") : TextBand(earthwork, "X" & (start + 10) & ":AF" & (start + 10), 0) : Adjustment(earthwork, "X" & (start + 10), "=-J" & (start + 12))
            ' The outlet block gets its own start and end corrections only when it has no chute
            ' sections. With sections, J56 and X56 stay linked to the first section's start and
            ' the last section's end, and the corrections live in each section instead.
            If block <> 2 OrElse chuteCount = 0 Then
                Dim ends()() As String = {New String() {"B", "I", "J", "O", "시점 깊이 보정 ±"}, New String() {"P", "W", "X", "AF", "종점 깊이 보정 ±"}}
                For Each item In ends
                    TextBand(earthwork, item(0) & (start + 11) & ":" & item(1) & (start + 11), item(4)) : TextBand(earthwork, item(2) & (start + 11) & ":" & item(3) & (start + 11), 0) : Adjustment(earthwork, item(2) & (start + 11), "=-$J$35") : Derived(earthwork, item(2) & (start + 1), "=IF(COUNT(" & item(2) & (start + 11) & ")=0,""깊이 입력"",$J$35+" & item(2) & (start + 11) & ")")
                Next
            Else
                TextBand(earthwork, "B66:AF66", "도수로 깊이 보정은 아래 구간별 상세에서 입력합니다.")
            End If
            TextBand(earthwork, "B" & (start + 12) & ":I" & (start + 12), "자동 공제체적") : TextBand(earthwork, "J" & (start + 12) & ":O" & (start + 12), Nothing) : TextBand(earthwork, "P" & (start + 12) & ":AF" & (start + 12), "굴착깊이 내 외곽체적(내부 공간 포함)") : TextBand(earthwork, "B" & (start + 13) & ":AF" & (start + 13), "공제체적 = 자동 공제체적 + 현장 보정. 원본 깊이는 토공" & choice.Soil & "의 " & If(choice.Soil = "A", "U11", "X10") & " 적용 (m, ㎥).") : earthwork.Range("B" & (start + 13) & ":AF" & (start + 13)).Font.Size = 9
            Dim upperH As String = "J" & (start + 1) : Dim lowerH As String = "X" & (start + 1) : Dim middleH As String = "((" & upperH & "+" & lowerH & ")/2)" : Dim formulaVolume As String
            ' Block 0 uses the body cross-section. Inlet types C and D use a two-part box. Every
            ' other inlet or outlet type is a rectangle of the block's width over the clipped
            ' structure height.
            If block = 0 Then
                formulaVolume = PrismVolume("G25", BodyOccupied(upperH, choice), BodyOccupied(middleH, choice), BodyOccupied(lowerH, choice))
            ElseIf block = 1 AndAlso (choice.Inlet = "C" OrElse choice.Inlet = "D") Then
                ' For inlet C or D the end terms are already volumes (G40 × R40 × depth plus G11 ×
                ' N6 × depth above the floor). PrismVolume therefore gets a length of "1" and only
                ' averages them with weights 1, 4, 1.
                Dim floor As String = "'유입구'!" & If(choice.Inlet = "C", "V31", "T31") : formulaVolume = PrismVolume("1", "G40*R40*" & Clipped(upperH, floor) & "+'유입구'!G11*'유입구'!N6*" & Clipped(upperH & "-" & floor, "'유입구'!G27"), "G40*R40*" & Clipped(middleH, floor) & "+'유입구'!G11*'유입구'!N6*" & Clipped(middleH & "-" & floor, "'유입구'!G27"), "G40*R40*" & Clipped(lowerH, floor) & "+'유입구'!G11*'유입구'!N6*" & Clipped(lowerH & "-" & floor, "'유입구'!G27"))
            Else
                formulaVolume = PrismVolume("G" & start, "R" & start & "*" & Clipped(upperH, "J" & (start + 2)), "((R" & start & "+AB" & start & ")/2)*" & Clipped(middleH, "((J" & (start + 2) & "+X" & (start + 2) & ")/2)"), "AB" & start & "*" & Clipped(lowerH, "X" & (start + 2)))
            End If
            ' Row +7, which was an input, becomes automatic volume plus correction rounded to
            ' three places; for example 2.345 + (−0.1) gives 2.245.
            Put(earthwork, "J" & (start + 12), "=IF(COUNT(" & upperH & "," & lowerH & ")<2,""깊이 입력""," & formulaVolume & ")") : Derived(earthwork, "AB" & (start + 7), "=IF(COUNT(J" & (start + 12) & ",X" & (start + 10) & ")<2,""입력 필요"",ROUND(J" & (start + 12) & "+X" & (start + 10) & ",3))") : earthwork.Range("B" & (start + 10) & ":AF" & (start + 12)).Borders.LineStyle = XlLineStyle.xlContinuous
        Next
        ' Chute sections get their own depth corrections and buried-volume formulas, and their
        ' total replaces the outlet's automatic deduction in J67.
        If chuteCount > 0 Then ApplyChuteDefaults(earthwork, book, choice, chuteCount)
        ' AB85 (overlap deduction) stays an input at 0. AB81, AB87 and AB89 were filled by
        ' BuildSelectedExtras and lose their input styling here. AB87 gets =0 if no riprap row was
        ' found.
        InputCell(earthwork, "AB85", 0)
        For Each addr As String In New String() {"AB81", "AB87", "AB89"}
            If earthwork.Range(addr).Value2 Is Nothing Then Put(earthwork, addr, "=0")
            Derived(earthwork, addr, Convert.ToString(earthwork.Range(addr).Formula, System.Globalization.CultureInfo.InvariantCulture))
        Next
        ' Rows 175 and 184 start the inlet and outlet cutoff-wall blocks. The extra-depth formula
        ' in X(row+1) has its leading "=" stripped and is wrapped: =MAX(0,J176-…) becomes
        ' IF(COUNT(J179)=0,…,MAX(0,J176-…)+J179). The correction's lower bound is the negated
        ' expression.
        For Each row In {175, 184}
            TextBand(earthwork, "B" & (row + 4) & ":I" & (row + 4), "추가깊이 보정 ±") : TextBand(earthwork, "J" & (row + 4) & ":O" & (row + 4), 0) : Dim targetFormula As String = CStr(earthwork.Range("X" & (row + 1)).Formula).Substring(1) : Adjustment(earthwork, "J" & (row + 4), "=-(" & targetFormula & ")") : Derived(earthwork, "X" & (row + 1), "=IF(COUNT(J" & (row + 4) & ")=0,""보정 입력""," & targetFormula & "+J" & (row + 4) & ")")
        Next
        ' The body cutoff wall's extra depth X75 is wrapped the same way, with its correction in
        ' R79.
        TextBand(earthwork, "B79:Q79", "차수벽 추가깊이 보정 ±") : TextBand(earthwork, "R79:U79", 0) : Dim wallTarget As String = CStr(earthwork.Range("X75").Formula).Substring(1) : Adjustment(earthwork, "R79", "=-(" & wallTarget & ")") : Derived(earthwork, "X75", "=IF(COUNT(R79)=0,""보정 입력""," & wallTarget & "+R79)")
        Put(earthwork, "B92", "원본 깊이·작업여유·굴착경사를 기본 적용합니다. 매설부 공제는 선택 도형의 외곽 치수와 굴착깊이에 연결됩니다. 추가·중복 및 사면 공제의 현장 차이는 노란 보정칸에서 수정합니다.")
        Put(earthwork, "B116", "매설부는 관 내부·수로·집수정 공간을 포함한 외곽체적 중 굴착깊이 안의 체적입니다. 사면 공제는 선택 관경·경사비 원본값을 기본 적용하며 실제 호안 중첩 차이만 보정합니다.")
        Dim inletSurface As Worksheet = CType(inletSource.Worksheets("토공" & choice.Soil), Worksheet) : Dim outletSurface As Worksheet = CType(outletSource.Worksheets("토공" & choice.Soil), Worksheet)
        ' Default surface deduction areas come from the templates of the chosen slopes. Row 206
        ' takes an inlet area plus an outlet area (two outlet cells for soil A, one for B); rows
        ' 209–215 take one cell each. Soil A and B keep these values at different addresses.
        Dim riprap As Double = OriginalNumber(inletSurface, If(choice.Soil = "A", "Y100", "Y91")) : Dim filter As Double = If(choice.Soil = "A", OriginalNumber(outletSurface, "Y102") + OriginalNumber(outletSurface, "Y104"), OriginalNumber(outletSurface, "Y93")) : Dim bases() As Double = {riprap + filter, OriginalNumber(inletSurface, If(choice.Soil = "A", "AB106", "AB96")), OriginalNumber(outletSurface, If(choice.Soil = "A", "AB108", "AB99")), OriginalNumber(outletSurface, If(choice.Soil = "A", "AB110", "AB102"))}
        Put(earthwork, "B202", "공제면적 = 원본 기본 공제면적 + 현장 보정. 원본의 기준 형상 값을 적용하며, 선택 형식의 실제 호안 중첩과 다른 면적만 ± 보정합니다. 원본 기본값은 도형 수정 시 바뀌지 않습니다.")
        For row As Integer = 0 To 3
            ' Each of rows 206, 209, 212 and 215 gets the original area in J, a correction in X
            ' bounded below by −J, and the result in AB; for example 12.5 + (−2) = 10.5 ㎡.
            Dim r As Integer = 206 + 3 * row : earthwork.Range("B" & r & ":AA" & (r + 1)).UnMerge() : TextBand(earthwork, "B" & r & ":I" & (r + 1), "원본 기본(㎡)") : TextBand(earthwork, "J" & r & ":O" & (r + 1), bases(row)) : TextBand(earthwork, "P" & r & ":W" & (r + 1), "현장 보정 ±") : TextBand(earthwork, "X" & r & ":AA" & (r + 1), 0) : Adjustment(earthwork, "X" & r, "=-J" & r) : Derived(earthwork, "AB" & r, "=IF(COUNT(J" & r & ",X" & r & ")<2,""보정 입력"",ROUND(J" & r & "+X" & r & ",3))")
        Next
        TextBand(earthwork, "B218:AF219", "기본면적 출처: D" & choice.Diameter & " 토공" & choice.Soil & " / 유입 1:" & choice.InletSlope.ToString(System.Globalization.CultureInfo.InvariantCulture) & " · 유출 1:" & choice.OutletSlope.ToString(System.Globalization.CultureInfo.InvariantCulture) & " 원본의 면고르기·거적·돌망태·필터매트.")
    End Sub

    ''' <summary>
    ''' Adds per-section depth corrections and buried volumes to the chute sections laid out by
    ''' BuildSelectedExtras, eight rows apart from row 129. The outlet cells used depend on the
    ''' outlet type and, for D, on whether U45 holds a formula.
    ''' </summary>
    Private Shared Sub ApplyChuteDefaults(ByVal sheet As Worksheet, ByVal book As Workbook, ByVal choice As Selection, ByVal count As Integer)
        Dim outletBase As String = "'유출구'!" & If(choice.Outlet = "F", "Q40", If(choice.Outlet = "D" AndAlso FormulaAt(book, "유출구", "U45"), "Q43", "Q42")) : Dim chuteBase As String = "'유출구'!" & If(choice.Outlet = "F", "I46", If(choice.Outlet = "D" AndAlso FormulaAt(book, "유출구", "U45"), "I50", "I48")) : Dim lowerFloor As String = "'유출구'!" & If(choice.Outlet = "F", "P37", If(choice.Outlet = "D" AndAlso FormulaAt(book, "유출구", "U45"), "P40", "P39"))
        Dim outletWidth As String = Nothing : Select Case choice.Outlet
            Case "C" : outletWidth = "'유출구'!D13+'유출구'!E19"
            Case "D" : outletWidth = "'유출구'!D13+'유출구'!D19"
            Case "E" : outletWidth = If(FormulaAt(book, "유출구", "AA12"), "'유출구'!B13+'유출구'!C19", "'유출구'!B14+'유출구'!C20")
            Case Else : outletWidth = "'유출구'!C13+'유출구'!D17"
        End Select
        Dim chuteAddresses As New List(Of String)
        For index As Integer = 0 To count - 1
            Dim start As Integer = 129 + index * 8
            ' Depths chain along the chute. A section starts at the previous section's end depth
            ' (X seven rows above) plus a correction; the first starts from J35, and every end is
            ' J35 plus its own correction. For example, with J35 = 1.6, +0.2 at section 1's end
            ' and −0.1 at section 2's start, section 2 starts at 1.8 − 0.1 = 1.7.
            TextBand(sheet, "B" & (start + 4) & ":I" & (start + 4), "시점 깊이 보정 ±") : TextBand(sheet, "J" & (start + 4) & ":O" & (start + 4), 0) : TextBand(sheet, "P" & (start + 4) & ":W" & (start + 4), "종점 깊이 보정 ±") : TextBand(sheet, "X" & (start + 4) & ":AF" & (start + 4), 0) : Dim previousAddress As String = If(index = 0, "$J$35", "X" & (start - 7)) : Adjustment(sheet, "J" & (start + 4), "=-" & previousAddress) : Adjustment(sheet, "X" & (start + 4), "=-$J$35") : Derived(sheet, "J" & (start + 1), "=IF(COUNT(" & previousAddress & ",J" & (start + 4) & ")<2,""깊이 입력""," & previousAddress & "+J" & (start + 4) & ")") : Derived(sheet, "X" & (start + 1), "=IF(COUNT(X" & (start + 4) & ")=0,""깊이 입력"",$J$35+X" & (start + 4) & ")")
            Dim upperH As String = "J" & (start + 1) : Dim lowerH As String = "X" & (start + 1) : Dim middleH As String = "((" & upperH & "+" & lowerH & ")/2)" : Dim upperFloor As String = If(index = 0, "(" & outletWidth & ")", lowerFloor)
            ' Buried area at depth h is the section width X{start} over the depth clipped to
            ' outletBase, plus chuteBase over the depth above that, clipped to the floor value.
            ' The first section's start uses the outlet width expression as that floor; later
            ' sections use lowerFloor.
            Dim bed As Func(Of String, String, String) = Function(h, floor) "X" & start & "*" & Clipped(h, outletBase) & "+" & chuteBase & "*" & Clipped(h & "-" & outletBase, floor)
            TextBand(sheet, "B" & (start + 5) & ":AA" & (start + 5), "굴착깊이 내 바닥·수로 외곽 공제체적") : TextBand(sheet, "AB" & (start + 5) & ":AD" & (start + 5), "=IF(COUNT(" & upperH & "," & lowerH & ")<2,""깊이 입력""," & PrismVolume("J" & start, bed.Invoke(upperH, upperFloor), bed.Invoke(middleH, "((" & upperFloor & "+" & lowerFloor & ")/2)"), bed.Invoke(lowerH, lowerFloor)) & ")") : Put(sheet, "AE" & (start + 5), "㎥") : chuteAddresses.Add("AB" & (start + 5))
        Next
        ' J67, the outlet block's automatic deduction, becomes the sum of all section volumes and
        ' shows text until every one of them is numeric.
        Put(sheet, "J67", "=IF(COUNT(" & String.Join(",", chuteAddresses) & ")<" & count & ",""깊이 입력"",ROUND(SUM(" & String.Join(",", chuteAddresses) & "),3))") : Put(sheet, "B126", "원본 토공 깊이를 기본 적용합니다. 경계 깊이가 다르면 각 구간의 노란 보정칸을 수정합니다. 시점은 앞 구간 종점에 연결되고, 수로 외곽 공제체적도 함께 계산됩니다.")
        ' With four or more sections, an extra page break at row 153 splits them.
        If count >= 4 Then sheet.HPageBreaks.Add(sheet.Range("A153"))
    End Sub

    ''' <summary>
    ''' Reshapes the earthwork sheet for printing without changing what it calculates. Rows with
    ''' content in AB, other than the excluded summary rows, count as surface rows: their value
    ''' moves from AB into a merged X:AA band, and labels on those rows are cut back to end at W.
    ''' Unit text in AE is folded into number formats or labels, and AE:AF is cleared. All formulas
    ''' are captured first and written back afterwards, with AB references to surface rows
    ''' redirected to X.
    ''' </summary>
    Private Shared Sub FormatEarthwork(ByVal book As Workbook)
        Dim earthwork As Worksheet = CType(book.Worksheets("토공"), Worksheet)
        ' Summary rows 102, 105 and 108 and the deduction rows 206–215 keep their values in AB and
        ' are formatted separately below.
        Dim exclude As New HashSet(Of Integer) From {102, 105, 108, 206, 209, 212, 215}
        Dim surface As New HashSet(Of Integer)
        Dim retained As New Dictionary(Of String, String)
        Dim units As New Dictionary(Of Integer, String)
        ' The formula array is 1-based, so column 28 is AB and column 31 is AE.
        Dim earthworkFormulas(,) As Object = CType(earthwork.Range("A1:AF219").Formula, Object(,))
        For row As Integer = 3 To 219
            If Convert.ToString(earthworkFormulas(row, 28)).Length > 0 AndAlso Not exclude.Contains(row) Then surface.Add(row)
            If Convert.ToString(earthworkFormulas(row, 31)).Length > 0 Then units(row) = Convert.ToString(earthworkFormulas(row, 31))
            For column As Integer = 1 To 32
                Dim f As String = TryCast(earthworkFormulas(row, column), String)
                If f IsNot Nothing AndAlso f.StartsWith("=") Then retained(CType(earthwork.Cells(row, column), Range).Address(False, False, XlReferenceStyle.xlA1)) = f
            Next
        Next
        Dim mergedRanges As New Dictionary(Of String, Range)
        For row As Integer = 3 To 219
            For column As Integer = 1 To 32
                Dim cell As Range = CType(earthwork.Cells(row, column), Range)
                If CType(cell.MergeCells, Boolean) Then
                    Dim area As Range = cell.MergeArea
                    Dim key As String = area.Address(False, False, XlReferenceStyle.xlA1)
                    If Not mergedRanges.ContainsKey(key) Then mergedRanges.Add(key, area)
                    ' Jumping the index to the merge's last column avoids revisiting the same area
                    ' on one row; the dictionary drops the repeats found on later rows of a
                    ' multi-row merge.
                    column = area.Column + area.Columns.Count - 1
                End If
            Next
        Next
        For Each area As Range In mergedRanges.Values
            Dim row As Integer = area.Row, column As Integer = area.Column, endRow As Integer = area.Row + area.Rows.Count - 1, endColumn As Integer = area.Column + area.Columns.Count - 1
            If column = 28 Then Continue For
            If column = 1 AndAlso endColumn = 1 Then
                area.UnMerge()
            ElseIf column = 1 AndAlso endColumn > 1 Then
                ' A merge that starts in column A and spans further has its text moved into a B:AA
                ' band over the same rows.
                Dim text As Object = CType(area.Cells(1, 1), Range).Value2 : area.UnMerge() : area.ClearContents() : TextBand(earthwork, "B" & row & ":AA" & endRow, text)
            ElseIf endColumn >= 28 OrElse (surface.Contains(row) AndAlso endColumn >= 24) Then
                ' Bands reaching AB or beyond, or reaching X on a surface row, are re-merged to
                ' end at AA, or at W on surface rows so X:AA is left for the value. The top-left
                ' formula or text is kept.
                Dim formula As Object = CType(area.Cells(1, 1), Range).Formula : area.UnMerge() : Dim valueColumn As Integer = If(surface.Contains(row), 23, 27) : Dim block As Range = earthwork.Range(earthwork.Cells(row, column), earthwork.Cells(endRow, valueColumn)) : block.Merge() : Put(earthwork, CType(block.Cells(1, 1), Range).Address(False, False, XlReferenceStyle.xlA1), formula)
            End If
        Next
        For Each row As Integer In surface
            Dim label As Range = earthwork.Range("AB" & row).MergeArea
            Dim span As Integer = label.Rows.Count
            Dim depth As Range = earthwork.Range("X" & row & ":AA" & (row + span - 1))
            ' AB is copied onto X with its formatting, then AB is cleared and X:AA merged over the
            ' same rows. The copied formula's relative references are then overwritten by the
            ' retained pass below.
            depth.UnMerge() : label.UnMerge() : earthwork.Range("AB" & row).Copy(earthwork.Range("X" & row)) : label.ClearContents() : depth.Merge()
        Next
        For Each item In retained
            ' The row is the first digit run in the address key; for example "AB31" gives 31.
            Dim row As Integer = Integer.Parse(System.Text.RegularExpressions.Regex.Match(item.Key, "\d+").Value, System.Globalization.CultureInfo.InvariantCulture)
            Dim address As String = If(item.Key.StartsWith("AB", StringComparison.Ordinal) AndAlso surface.Contains(row), "X" & row, item.Key)
            ' Only bare AB references are rewritten; the lookbehind skips sheet-qualified ones
            ' such as '유출구'!AB5 and longer names. For example, ROUND(AB31+AB46,3) becomes
            ' ROUND(X31+X46,3) because rows 31 and 46 are surface rows, while AB102 stays because
            ' row 102 is excluded.
            Dim formula As String = System.Text.RegularExpressions.Regex.Replace(item.Value, "(?<![A-Za-z0-9_!])(\$?)AB(\$?)(\d+)", Function(m) If(surface.Contains(Integer.Parse(m.Groups(3).Value, System.Globalization.CultureInfo.InvariantCulture)), m.Groups(1).Value & "X" & m.Groups(2).Value & Integer.Parse(m.Groups(3).Value, System.Globalization.CultureInfo.InvariantCulture), m.Value))
            Put(earthwork, address, formula)
        Next
        earthwork.Range("AE3:AF219").ClearContents()
        For Each row As Integer In exclude
            ' Each excluded row keeps its value in a two-row AB:AF block, with the unit shown
            ' through QuantityTemplateWorkflow.ShowQuantityUnit. The unit is also appended to the
            ' label below: "(육상기계+인력)" becomes "(육상기계+인력, ㎥)", and an empty label becomes "(㎡)".
            earthwork.Range("AB" & row).MergeArea.UnMerge() : earthwork.Range("AB" & row & ":AF" & (row + 1)).Merge() : earthwork.Range("AB" & row & ":AF" & (row + 1)).HorizontalAlignment = XlHAlign.xlHAlignRight : earthwork.Range("AB" & row & ":AF" & (row + 1)).NumberFormat = "#,##0.000" : QuantityTemplateWorkflow.ShowQuantityUnit(earthwork.Range("AB" & row), units(row)) : earthwork.Range("AB" & row & ":AF" & (row + 1)).Interior.ColorIndex = XlColorIndex.xlColorIndexNone
            Dim label As String = Convert.ToString(earthwork.Range("A" & (row + 1)).Value2) : Put(earthwork, "A" & (row + 1), If(label.Length > 0, label.TrimEnd({")"c}) & ", " & units(row) & ")", "(" & units(row) & ")"))
        Next
        For Each item In units.Where(Function(p) surface.Contains(p.Key))
            ' Surface rows carry their unit in the number format, so 1234.5 with ㎥ displays as
            ' 1,234.500 ㎥.
            earthwork.Range("X" & item.Key).NumberFormat = "#,##0.000"" " & item.Value & """"
        Next
        earthwork.Range("A3:AF219").Borders.LineStyle = XlLineStyle.xlLineStyleNone
        For Each address As String In {"A3:A219", "B3:AA219", "AB3:AF219"}
            With earthwork.Range(address).Borders(XlBordersIndex.xlEdgeLeft)
                .LineStyle = XlLineStyle.xlContinuous
                .Weight = XlBorderWeight.xlMedium
            End With
            With earthwork.Range(address).Borders(XlBordersIndex.xlEdgeRight)
                .LineStyle = XlLineStyle.xlContinuous
                .Weight = XlBorderWeight.xlMedium
            End With
        Next
        For Each row As Integer In exclude
            With earthwork.Range("A" & (row + 1) & ":AF" & (row + 1)).Borders(XlBordersIndex.xlEdgeBottom)
                .LineStyle = XlLineStyle.xlDot
                .Weight = XlBorderWeight.xlThin
            End With
            earthwork.Range("A" & row).Font.Bold = True : earthwork.Range("A" & row).HorizontalAlignment = XlHAlign.xlHAlignCenter : earthwork.Range("A" & (row + 1)).HorizontalAlignment = XlHAlign.xlHAlignCenter : earthwork.Range("A" & (row + 1)).WrapText = True : earthwork.Range("A" & (row + 1)).Font.Size = 9 : earthwork.Range("A" & (row + 1)).RowHeight = 30
        Next
        earthwork.Range("AB3:AF219").Validation.Delete() : earthwork.Range("AB3:AF219").Interior.ColorIndex = XlColorIndex.xlColorIndexNone : earthwork.Range("A3:A219").VerticalAlignment = XlVAlign.xlVAlignCenter
        Put(earthwork, "B21", "구간별 토공 산출근거") : Put(earthwork, "B22", "노란 셀: 현장 조건 보정 / 흰 셀: 원본 기본값 및 도형 연결 계산") : Put(earthwork, "V23", "경사")
        For Each row In {25, 40, 55}
            Put(earthwork, "V" & row, "W₂")
        Next
        For Each row In {206, 209, 212, 215}
            ' The four deduction labels are split before 공제, so that word starts a second line.
            Dim label As String = Convert.ToString(earthwork.Range("A" & row).Value2) : Put(earthwork, "A" & row, label.Replace(" 공제", Environment.NewLine & "공제"))
        Next
        ' Clears the copy marquee left by the Range.Copy calls above.
        book.Application.CutCopyMode = CType(0, XlCutCopyMode)
    End Sub

    ''' <summary>
    ''' On the four part sheets, moves each quantity's unit out of column AE. A row whose AB holds a
    ''' formula and whose AE holds text gets AB:AF merged, with the unit shown by ShowQuantityUnit.
    ''' The unit is also written as "(unit)" two rows below the nearest heading above, a column-A
    ''' label starting with a number and a dot. For example, a heading "1. …" at row 10 and a ㎥
    ''' quantity at row 14 put "(㎥)" in A12.
    ''' </summary>
    Private Shared Sub FormatPartQuantities(ByVal book As Workbook)
        For Each partName As String In New String() {"본체", "유입구", "유출구", "차수벽"}
            Dim sheet As Worksheet = CType(book.Worksheets(partName), Worksheet) : Dim lastRow As Integer = sheet.UsedRange.Row + sheet.UsedRange.Rows.Count - 1 : Dim labels(,) As Object = CType(sheet.Range("A1:AF" & lastRow).Value2, Object(,)) : Dim formulas(,) As Object = CType(sheet.Range("AB1:AB" & lastRow).Formula, Object(,)) : Dim currentSection As Integer = 0
            For row As Integer = 3 To lastRow
                If System.Text.RegularExpressions.Regex.IsMatch(Convert.ToString(labels(row, 1)), "^\d+\.") Then currentSection = row
                If Convert.ToString(formulas(row, 1)).StartsWith("=") Then
                    Dim unit As String = Convert.ToString(labels(row, 31))
                    If unit.Length = 0 Then Continue For
                    ' labels is a snapshot taken before any writes, so a second quantity in the
                    ' same section does not see the first one's unit and simply rewrites the same
                    ' cell. A quantity above every heading, or a heading whose row +2 already
                    ' holds a label, throws.
                    If currentSection = 0 OrElse Convert.ToString(labels(currentSection + 2, 1)).Length > 0 Then Throw New InvalidOperationException(partName & " 공종의 단위 표시 위치를 확인할 수 없습니다.")
                    Dim output As Range = sheet.Range("A" & (currentSection + 2)) : output.MergeArea.UnMerge() : output.Value2 = "(" & unit & ")" : output.Font.Name = sheet.Range("A" & (currentSection + 1)).Font.Name : output.Font.Size = 9 : output.Font.Bold = False : output.HorizontalAlignment = XlHAlign.xlHAlignCenter : output.VerticalAlignment = XlVAlign.xlVAlignCenter : output.WrapText = False
                    sheet.Range("AE" & row).MergeArea.ClearContents() : sheet.Range("AB" & row & ":AF" & row).UnMerge() : sheet.Range("AB" & row & ":AF" & row).Merge() : QuantityTemplateWorkflow.ShowQuantityUnit(sheet.Range("AB" & row), unit) : sheet.Range("AB" & row).HorizontalAlignment = XlHAlign.xlHAlignRight
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Lays out section 4, the cutoff wall and extra-zone inputs in rows 70–94, and section 5, the
    ''' earthwork totals in rows 100–109. Wall dimensions come from the copied 차수벽 sheet at
    ''' addresses that differ between wall types A and B.
    ''' </summary>
    Private Shared Sub BuildSoilAdditional(ByVal sheet As Worksheet, ByVal choice As Selection)
        TextBand(sheet, "A70:AF70", "4. 추가구간 · 중복구간 조정")
        TextBand(sheet, "B71:AF72", "차수벽·단부 지수벽·세굴방지공은 본체/유입/유출구와 겹치지 않는 추가 굴착량만 입력합니다. 도수로의 단차·감세공·확장부는 별도 구간으로 검토하고 중복량을 공제합니다.")
        Dim wallHeightSource As String = If(choice.Wall = "A", "H23", "H20") : Dim wallDepthSource As String = If(choice.Wall = "A", "N19", "N16") : Dim wallThicknessSource As String = If(choice.Wall = "A", "T22", "T19")
        TextBand(sheet, "B74:I74", "차수벽 폭") : TextBand(sheet, "J74:O74", "='차수벽'!" & wallHeightSource) : TextBand(sheet, "P74:W74", "하부 깊이") : TextBand(sheet, "X74:AF74", "='차수벽'!" & wallDepthSource)
        ' Extra depth is how far the wall reaches below the body level N16 (mapped for the 180°
        ' body), never negative; for example 1.8 − 1.2 gives 0.6.
        TextBand(sheet, "B75:I75", "차수벽 두께") : TextBand(sheet, "J75:O75", "='차수벽'!" & wallThicknessSource) : TextBand(sheet, "P75:W75", "추가 굴착깊이") : TextBand(sheet, "X75:AF75", "=MAX(0,X74-" & BodyReference("N16", choice) & ")") : InputCell(sheet, "X75", "=MAX(0,X74-" & BodyReference("N16", choice) & ")")
        ' Wall trench volume is the block section rule times the wall width. For example,
        ' thickness 0.3, margin 0.5, slope 1, depth 0.6 and width 4 give (0.3 + 1 + 0.6) × 0.6 × 4
        ' = 4.56 ㎥.
        TextBand(sheet, "B76:AA76", "차수벽 하부 추가터파기 = (두께 + 2×여유 + 경사×깊이) × 깊이 × 폭") : TextBand(sheet, "AB76:AD76", "=ROUND((J75+2*$R$23+$X$23*X75)*X75*J74,3)") : Put(sheet, "AE76", "㎥")
        TextBand(sheet, "B77:AA77", "차수벽 하부 공제체적 = 두께 × 추가깊이 × 폭") : TextBand(sheet, "AB77:AD77", "=ROUND(J75*X75*J74,3)") : Put(sheet, "AE77", "㎥")
        TextBand(sheet, "B78:AA78", "차수벽 하부 되메우기") : TextBand(sheet, "AB78:AD78", "=ROUND(AB76-AB77,3)") : Put(sheet, "AE78", "㎥")
        Dim extraLabels() As String = {"단부 지수벽 등 추가터파기", "단차·감세공·확장부 등 추가터파기", "굴착구간 중복 공제", "세굴방지공 추가터파기", "추가구간 되메우기(중복 조정 후)"}
        For index As Integer = 0 To extraLabels.Length - 1
            ' The inputs land on rows 81, 83, 85, 87 and 89. The totals below add 81, 83 and 87,
            ' subtract 85, and use 89 as backfill.
            Dim row As Integer = 81 + index * 2 : TextBand(sheet, "B" & row & ":AA" & row, extraLabels(index)) : TextBand(sheet, "AB" & row & ":AD" & row, Nothing) : InputCell(sheet, "AB" & row, Nothing) : Put(sheet, "AE" & row, "㎥")
        Next
        TextBand(sheet, "B92:AF94", "적용하지 않는 추가항목도 0을 입력해야 집계됩니다. 공제체적·현장 지표·구간 중복은 원본 구조물 도형만으로 확정할 수 없으므로 빈 값은 수량 0으로 처리하지 않습니다.")
        TextBand(sheet, "A100:AF100", "5. 토공 수량집계")
        ' The excavation total needs all eight cells to be numeric (COUNT < 8 gives "입력 필요"), so a
        ' blank input blocks the total instead of counting as zero, as the note in row 92 states.
        Put(sheet, "A102", "1. 터파기") : Put(sheet, "A103", "(육상기계+인력)") : TextBand(sheet, "B102:AA103", "본체 + 유입구 + 유출구 + 차수벽 + 추가구간 − 중복 + 세굴방지공") : TextBand(sheet, "AB102:AD103", "=IF(COUNT(AB31,AB46,AB61,AB76,AB81,AB83,AB85,AB87)<8,""입력 필요"",ROUND(AB31+AB46+AB61+AB76+AB81+AB83-AB85+AB87,3))") : Put(sheet, "AE102", "㎥")
        Put(sheet, "A105", "2. 되메우기") : Put(sheet, "A106", "(기계+인력)") : TextBand(sheet, "B105:AA106", "본체 + 유입구 + 유출구 + 차수벽 + 추가구간 되메우기") : TextBand(sheet, "AB105:AD106", "=IF(COUNT(AB33,AB48,AB63,AB78,AB89)<5,""입력 필요"",ROUND(AB33+AB48+AB63+AB78+AB89,3))") : Put(sheet, "AE105", "㎥")
        ' Residual soil is excavation minus backfill, and shows "수량 확인" when backfill is larger.
        Put(sheet, "A108", "3. 잔토처리") : TextBand(sheet, "B108:AA109", "터파기 − 되메우기") : TextBand(sheet, "AB108:AD109", "=IF(COUNT(AB102,AB105)<2,""입력 필요"",IF(AB105>AB102,""수량 확인"",ROUND(AB102-AB105,3)))") : Put(sheet, "AE108", "㎥")
        TextBand(sheet, "B112:AF114", "유입구 경사비 1:" & choice.InletSlope.ToString(System.Globalization.CultureInfo.InvariantCulture) & " / 유출구 경사비 1:" & choice.OutletSlope.ToString(System.Globalization.CultureInfo.InvariantCulture) & "는 선택 양식의 제방 경사입니다. 굴착경사는 별도 현장 조건이며 R23·X23에서 작업여유와 함께 설정합니다.")
        TextBand(sheet, "B116:AF119", "원본의 팔자형 일괄 토공식을 구간별 계산으로 재구성했습니다. 거적·돌망태·필터매트 및 사면고르기 공제면적은 선택 형상과 현장 호안의 겹침 범위를 확인하여 별도로 산정합니다.")
        For Each addr As String In New String() {"A102:AF103", "A105:AF106", "A108:AF109"}
            sheet.Range(addr).Borders.LineStyle = XlLineStyle.xlContinuous
        Next
    End Sub

    ''' <summary>
    ''' Adds the outlet chute sections for outlets C–F (rows 125–172), the inlet and outlet
    ''' cutoff-wall blocks (rows 173–192), the riprap link, and the four surface deduction rows
    ''' (200–217). For outlets A and B the chute area is hidden.
    ''' </summary>
    Private Shared Sub BuildSelectedExtras(ByVal sheet As Worksheet, ByVal book As Workbook, ByVal choice As Selection)
        ' Each entry is an outlet-sheet cell or sum giving one section length. The counts (3, 3,
        ' 5, 4) equal the chute counts used by ValidateGeometry and ApplySoilDefaults.
        Dim sections() As String = Nothing : Select Case choice.Outlet
            Case "C" : sections = New String() {"R8", "L8", "G8"}
            Case "D" : sections = New String() {"R8", "M8", "F8+H8"}
            Case "E" : sections = New String() {"S8", "O8", "L8", "I8", "E8"}
            Case "F" : sections = New String() {"R8", "N8", "J8", "F8"}
        End Select
        If Not sections Is Nothing Then
            TextBand(sheet, "A125:AF125", "유출 도수로 구간별 상세 — 도형의 종방향 치수 구분") : TextBand(sheet, "B126:AF127", "도형에 표시된 단차·감세공·확장부 경계로 나누었습니다. 각 경계의 현장 굴착깊이를 입력하면 유출구 터파기 합계에 반영됩니다.")
            Dim areas As New List(Of String)
            For index As Integer = 0 To sections.Length - 1
                ' Every bare cell reference gets the outlet-sheet prefix, so "F8+H8" becomes
                ' '유출구'!F8+'유출구'!H8. Every section width links to the outlet block's start width
                ' R55.
                Dim start As Integer = 129 + index * 8 : Dim section As String = sections(index) : Dim source As String = System.Text.RegularExpressions.Regex.Replace(section, "[A-Z]+\d+", Function(match) "'유출구'!" & match.Value) : TextBand(sheet, "A" & start & ":A" & (start + 4), "구간 " & (index + 1).ToString()) : TextBand(sheet, "B" & start & ":I" & start, "구간 길이") : TextBand(sheet, "J" & start & ":O" & start, "=" & source) : TextBand(sheet, "P" & start & ":W" & start, "구조물 외곽 폭") : TextBand(sheet, "X" & start & ":AF" & start, "=R55")
                TextBand(sheet, "B" & (start + 1) & ":I" & (start + 1), "시점 굴착깊이") : TextBand(sheet, "J" & (start + 1) & ":O" & (start + 1), Nothing) : InputCell(sheet, "J" & (start + 1), If(index = 0, Nothing, "=X" & (start - 7))) : TextBand(sheet, "P" & (start + 1) & ":W" & (start + 1), "종점 굴착깊이") : TextBand(sheet, "X" & (start + 1) & ":AF" & (start + 1), Nothing) : InputCell(sheet, "X" & (start + 1), Nothing)
                ' Volume of a trench whose depth varies linearly from H₁ to H₂: L × ((W + 2 ×
                ' margin)(H₁ + H₂)/2 + slope × (H₁² + H₁H₂ + H₂²)/3). With L = 2, W = 1, margin
                ' 0.5, slope 1 and H₁ = H₂ = 1 it gives 2 × (2 + 1) = 6 ㎥.
                Dim upper As String = "J" & (start + 1) : Dim lower As String = "X" & (start + 1) : TextBand(sheet, "B" & (start + 2) & ":AA" & (start + 3), "터파기 = L × {(W+2×여유)×(H₁+H₂)/2 + 경사×(H₁²+H₁×H₂+H₂²)/3}") : TextBand(sheet, "AB" & (start + 2) & ":AD" & (start + 3), "=IF(COUNT(" & upper & "," & lower & ")<2,""깊이 입력"",ROUND(J" & start & "*((X" & start & "+2*$R$23)*(" & upper & "+" & lower & ")/2+$X$23*(" & upper & "^2+" & upper & "*" & lower & "+" & lower & "^2)/3),3))") : Put(sheet, "AE" & (start + 2), "㎥") : areas.Add("AB" & (start + 2)) : sheet.Range("A" & start & ":AF" & (start + 3)).Borders.LineStyle = XlLineStyle.xlContinuous
            Next
            ' Later sections start where the previous one ended (X seven rows above), shown blank
            ' until that depth is numeric.
            For index As Integer = 1 To sections.Length - 1
                Dim start As Integer = 129 + index * 8
                Put(sheet, "J" & (start + 1), "=IF(COUNT(X" & (start - 7) & ")=0,""""," & "X" & (start - 7) & ")")
            Next
            ' The outlet block's start and end depths mirror the first section's start and the
            ' last section's end, and lose their input fill.
            Put(sheet, "J56", "=IF(COUNT(J130)=0,"""",J130)")
            Put(sheet, "X56", "=IF(COUNT(X" & (130 + (sections.Length - 1) * 8) & ")=0,"""",X" & (130 + (sections.Length - 1) * 8) & ")")
            sheet.Range("J56:O56").Interior.ColorIndex = XlColorIndex.xlColorIndexNone : sheet.Range("X56:AF56").Interior.ColorIndex = XlColorIndex.xlColorIndexNone
            ' The outlet excavation AB61 is replaced by the sum of the section volumes, blocked
            ' until every one is numeric.
            Put(sheet, "AB61", "=IF(COUNT(" & String.Join(",", areas) & ")<" & areas.Count & ",""깊이 입력"",ROUND(SUM(" & String.Join(",", areas) & "),3))") : Put(sheet, "B61", "터파기 = 아래 유출 도수로 구간별 상세의 합계") : Put(sheet, "B64", "단차별 경계 깊이는 아래 상세 입력칸에서 수정합니다.")
            ' Unused section rows through 172 are hidden; with three sections that is rows
            ' 153–172.
            sheet.Range("A" & (129 + sections.Length * 8) & ":AF172").EntireRow.Hidden = True
        Else
            sheet.Range("A125:AF172").EntireRow.Hidden = True
        End If
        TextBand(sheet, "A173:AF173", "단부 지수벽 및 세굴방지공 — 선택한 도형 연계") : Dim wallAreas As New List(Of String) : Dim protectionAreas As New List(Of String)
        For part As Integer = 0 To 1
            ' The inlet wall block starts at row 175 and the outlet block at 184. A type with no
            ' case for its part, such as inlet C, D or E, keeps "0" for every dimension, so its
            ' wall volumes come out as zero.
            Dim partName As String = If(part = 0, "유입구", "유출구") : Dim kind As String = If(part = 0, choice.Inlet, choice.Outlet) : Dim start As Integer = 175 + part * 9 : Dim partSheet As String = "'" & partName & "'!"
            Dim wallWidth As String = "0" : Dim wallThickness As String = "0" : Dim wallBase As String = "0" : Dim protectionDepth As String = "0"
            Select Case kind
                Case "A" : wallWidth = partSheet & "K19*2" : wallThickness = partSheet & "E17" : wallBase = partSheet & "E34" : protectionDepth = partSheet & "E26"
                Case "B" : wallWidth = partSheet & "H21" : wallThickness = partSheet & "P19" : wallBase = partSheet & "D17" : protectionDepth = partSheet & "D9"
                Case "C" : If part = 1 Then wallWidth = partSheet & "I48" : wallThickness = partSheet & "E23" : wallBase = partSheet & "D21" : protectionDepth = partSheet & "Q42"
                Case "D"
                    If part = 1 Then
                        Dim lowerSuffix As Boolean = FormulaAt(book, "유출구", "U45") : wallWidth = partSheet & If(lowerSuffix, "I50", "I48") : wallThickness = partSheet & "F23" : wallBase = partSheet & "D21" : protectionDepth = partSheet & If(lowerSuffix, "Q43", "Q42")
                    End If
                Case "E" : If part = 1 Then wallWidth = partSheet & "I48" : wallThickness = partSheet & "E46" : wallBase = partSheet & "B21" : protectionDepth = partSheet & "Q42"
                Case "F" : wallWidth = partSheet & "I46" : wallThickness = partSheet & "E21" : wallBase = partSheet & "C19" : protectionDepth = partSheet & "Q40"
            End Select
            TextBand(sheet, "A" & start & ":A" & (start + 5), partName) : TextBand(sheet, "B" & start & ":I" & start, "지수벽 폭") : TextBand(sheet, "J" & start & ":O" & start, "=" & wallWidth) : TextBand(sheet, "P" & start & ":W" & start, "두께") : TextBand(sheet, "X" & start & ":AF" & start, "=" & wallThickness) : TextBand(sheet, "B" & (start + 1) & ":I" & (start + 1), "바닥 아래 깊이") : TextBand(sheet, "J" & (start + 1) & ":O" & (start + 1), "=" & wallBase)
            ' Extra depth is the wall depth below the floor minus the protection depth, floored at
            ' zero.
            TextBand(sheet, "P" & (start + 1) & ":W" & (start + 1), "추가굴착깊이") : TextBand(sheet, "X" & (start + 1) & ":AF" & (start + 1), "=MAX(0,J" & (start + 1) & "-" & protectionDepth & ")") : InputCell(sheet, "X" & (start + 1), "=MAX(0,J" & (start + 1) & "-" & protectionDepth & ")")
            TextBand(sheet, "B" & (start + 2) & ":AA" & (start + 2), "추가터파기 = (두께+2×여유+경사×깊이)×깊이×폭") : TextBand(sheet, "AB" & (start + 2) & ":AD" & (start + 2), "=ROUND((X" & start & "+2*$R$23+$X$23*X" & (start + 1) & ")*X" & (start + 1) & "*J" & start & ",3)") : Put(sheet, "AE" & (start + 2), "㎥")
            ' Backfill subtracts the wall itself, width × thickness × extra depth, from the trench
            ' volume.
            TextBand(sheet, "B" & (start + 3) & ":AA" & (start + 3), "되메우기 = 추가터파기 − 폭×두께×추가깊이") : TextBand(sheet, "AB" & (start + 3) & ":AD" & (start + 3), "=ROUND(AB" & (start + 2) & "-J" & start & "*X" & start & "*X" & (start + 1) & ",3)") : Put(sheet, "AE" & (start + 3), "㎥")
            wallAreas.Add("AB" & (start + 2)) : protectionAreas.Add("AB" & (start + 3)) : sheet.Range("A" & start & ":AF" & (start + 3)).Borders.LineStyle = XlLineStyle.xlContinuous
        Next
        ' AB81 collects both wall trenches and AB89 both backfills; AB83 is set to 0 as a manual
        ' extra.
        Put(sheet, "AB81", "=SUM(" & String.Join(",", wallAreas) & ")") : Put(sheet, "AB83", 0) : Put(sheet, "B83", "상기 구간 외 추가터파기(해당 시 입력)") : Put(sheet, "AB89", "=SUM(" & String.Join(",", protectionAreas) & ")")
        Dim outletSheet As Worksheet = CType(book.Worksheets("유출구"), Worksheet) : Dim riprapRow As Integer = 0
        ' On the copied outlet sheet, the first column-A label containing 사석부설 marks the riprap
        ' item, and its quantity is the first formula in AB within the next eight rows. If none is
        ' found, AB87 stays empty here and ApplySoilDefaults later sets it to =0.
        For row As Integer = 1 To outletSheet.UsedRange.Rows.Count
            If Convert.ToString(outletSheet.Range("A" & row).Value2).Contains("사석부설") Then
                For target As Integer = row + 1 To row + 8
                    If Convert.ToString(outletSheet.Range("AB" & target).Formula).StartsWith("=") Then riprapRow = target : Exit For
                Next
                Exit For
            End If
        Next
        If riprapRow > 0 Then Put(sheet, "AB87", "='유출구'!AB" & riprapRow) : TextBand(sheet, "B195:AA196", "세굴방지공 추가터파기 = 선택 유출구의 세굴방지용 사석부설 체적") : TextBand(sheet, "AB195:AD196", "=AB87") : Put(sheet, "AE195", "㎥")
        TextBand(sheet, "A200:AF200", "사면 공제 · 현장 조건 확인") : TextBand(sheet, "B202:AF204", "사면고르기·거적·돌망태·필터매트 공제는 설치 호안과 선택 구조물의 중첩 면적입니다. 구조물 규격만으로 현장 중첩 범위를 확정하지 않으므로 확인한 면적을 아래에 입력합니다.") : Dim slopeNames() As String = {"사면고르기 공제", "거적덮기 공제", "사각형돌망태 공제", "필터매트 공제"}
        For row As Integer = 0 To slopeNames.Length - 1
            ' Rows 206, 209, 212 and 215 are numbered 4 to 7, after the three summary items.
            ' ApplySoilDefaults later replaces their B:AA bands with original-area and correction
            ' cells.
            Dim excludeRow As Integer = 206 + 3 * row : Put(sheet, "A" & excludeRow, (row + 4).ToString() & ". " & slopeNames(row)) : CType(sheet.Rows(excludeRow), Range).RowHeight = 34 : sheet.Range("A" & excludeRow).WrapText = True : TextBand(sheet, "B" & excludeRow & ":AA" & (excludeRow + 1), "현장 호안과 구조물의 중첩 면적") : TextBand(sheet, "AB" & excludeRow & ":AD" & (excludeRow + 1), Nothing) : InputCell(sheet, "AB" & excludeRow, Nothing) : Put(sheet, "AE" & excludeRow, "㎡")
        Next
        ' The number format is applied across the whole lower area; FormatEarthwork later sets its
        ' own formats on the summary and surface rows.
        sheet.Range("G125:AF219").NumberFormat = "0.000"
    End Sub
End Class
