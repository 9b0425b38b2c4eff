' Builds a new land-lot report workbook from a CAD lot-list workbook and a report template
' embedded in the add-in. Run drives the whole process. It opens both inputs read-only and reads
' the 지번조서목록 list and the CAD면적검토 review sheet into Parcel records, validating and matching each
' one. The records are written once to the 산정내역 sheet. Every other generated sheet (partition
' reports, summaries) takes its values by formula from 산정내역, so that sheet's row order and column
' letters are shared by RenderReport and RenderSummary. Run changes Excel's events, alerts, screen
' updating and macro security, and restores them in Finally.
Imports System.IO
Imports System.Reflection
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel

Friend NotInheritable Class LandLotReportWorkflow
    Private ReadOnly app As Microsoft.Office.Interop.Excel.Application
    Private ReadOnly owner As IWin32Window
    ''' <summary>
    ''' The owner wraps Excel's own window handle so that the file dialogs and message boxes opened
    ''' from Run are modal to the Excel window.
    ''' </summary>
    Public Sub New(excelApp As Microsoft.Office.Interop.Excel.Application)
        app = excelApp
        owner = New WindowOwner() With {.Handle = New IntPtr(app.Hwnd)}
    End Sub
    Private Class WindowOwner
        Implements IWin32Window
        Public Property Handle As IntPtr Implements IWin32Window.Handle
    End Class
    Private Class Parcel
        ''' <summary>
        ''' One record per non-empty list row. SourceRow is the 1-based row in the list sheet and is
        ''' shown in the review sheet so that users can find the input row. Number is already
        ''' normalised by NumberKey.
        ''' </summary>
        Public SourceRow As Integer, City As String, Town As String, Village As String, Number As String, Use As String, Group As String, Pnu As String, Address As String, Person As String, Ownership As String, Inclusion As String
        ''' <summary>
        ''' Included comes from list column 8 and is the value that gets rounded into the report.
        ''' RawIncluded and Full come from the matched review row's columns 4 and 3. Each field
        ''' stays Nothing when its cell is missing or not numeric.
        ''' </summary>
        Public Official, Full, Included, Price, RawIncluded As Double?
        Public Issues As New List(Of String)
        ''' <summary>
        ''' Key identifies a parcel by city, town, village and normalised lot number. Run rejects
        ''' the input when two parcels share a key.
        ''' </summary>
        Public ReadOnly Property Key As String
            Get
                Return MakeKey(City, Town, Village, Number)
            End Get
        End Property
    End Class
    Private Shared Function Text(value As Object) As String
        ' Nothing and ErrorWrapper values both become an empty string, so callers can test for
        ' blanks with <> "".
        If value Is Nothing OrElse TypeOf value Is System.Runtime.InteropServices.ErrorWrapper Then Return ""
        Return Convert.ToString(value, CultureInfo.InvariantCulture).Trim()
    End Function
    Private Shared Function Num(value As Object) As Double?
        Dim result As Double
        ' Parsing uses the invariant culture with thousands separators and exponents allowed, so
        ' "1,234.5" gives 1234.5. Blank text, any other text, NaN and infinity all give Nothing.
        If Double.TryParse(Text(value), NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent, CultureInfo.InvariantCulture, result) AndAlso Not Double.IsNaN(result) AndAlso Not Double.IsInfinity(result) Then Return result
        Return Nothing
    End Function
    Private Shared Function NumberKey(value As Object) As String
        ' Whitespace is removed first, so "산 012-0" becomes "산012-0" and then "산12". Likewise
        ' "7-03" becomes "7-3", because leading zeros are dropped and a zero sub-number is
        ' omitted. Text that does not fit the pattern is returned without its whitespace.
        Dim v = Regex.Replace(Text(value), "\s+", "")
        Dim m = Regex.Match(v, "^(산?)(\d+)(?:-(\d+))?$")
        If Not m.Success Then Return v
        Return m.Groups(1).Value & CLng(m.Groups(2).Value).ToString() & If(m.Groups(3).Success AndAlso CLng(m.Groups(3).Value) <> 0, "-" & CLng(m.Groups(3).Value).ToString(), "")
    End Function
    Private Shared Function MakeKey(city As String, town As String, village As String, number As String) As String
        ' An empty number yields a key for the location alone. RenderSummary relies on this to
        ' group parcels by city, town and village.
        Return String.Join("|", Text(city), Text(town), Text(village), NumberKey(number))
    End Function
    Private Shared Function Sheet(wb As Workbook, name As String) As Worksheet
        For Each s As Worksheet In wb.Worksheets
            If s.Name = name Then Return s
        Next
        Return Nothing
    End Function
    Private Shared Function Rows(s As Worksheet, columns As Integer, Optional keyColumn As Integer = 1) As Object(,)
        ' The last row is the last non-empty cell in keyColumn, found by jumping up from the
        ' bottom of the sheet. Other columns may extend further and are cut off.
        Dim last = CInt(s.Cells(s.Rows.Count, keyColumn).End(XlDirection.xlUp).Row)
        If last > 300000 Then Throw New InvalidDataException(s.Name & ": 유효 데이터가 300,000행을 넘습니다.")
        ' At least two rows and the requested columns are read, so Value2 returns a 1-based
        ' two-dimensional array with the header in row 2 even when the sheet has no data.
        Return CType(s.Range(s.Cells(1, 1), s.Cells(Math.Max(2, last), columns)).Value2, Object(,))
    End Function
    Private Shared Sub TraceStage(stage As String)
        Try
            Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TelraVik", "Logs")
            Directory.CreateDirectory(folder)
            ' Logging failures are swallowed, so a log folder that cannot be written never aborts
            ' a report run.
            File.AppendAllText(Path.Combine(folder, "LandLot.log"), DateTime.Now.ToString("s") & " " & stage & Environment.NewLine)
        Catch
        End Try
    End Sub
    Private Function Pick(title As String) As String
        Using dialog As New OpenFileDialog() With {.Title = title, .Filter = "Excel 파일|*.xlsx;*.xlsm;*.xls", .CheckFileExists = True}
            Return If(dialog.ShowDialog(owner) = DialogResult.OK, dialog.FileName, Nothing)
        End Using
    End Function
    ''' <summary>
    ''' An already-open workbook is reused only when it is saved, so the values read match the file
    ''' on disk. Reused workbooks are not added to opened and so are left open afterwards. Workbooks
    ''' opened here are added to opened and closed by Run's Finally.
    ''' </summary>
    Private Function OpenReadOnly(path As String, opened As List(Of Workbook)) As Workbook
        For Each w As Workbook In app.Workbooks
            If String.Equals(w.FullName, path, StringComparison.OrdinalIgnoreCase) Then
                If Not w.Saved Then Throw New InvalidDataException("먼저 저장한 뒤 다시 선택하세요: " & w.Name)
                Return w
            End If
        Next
        ' The arguments mean: do not update links (0), open read-only (True), and keep the file
        ' out of the recent-files list.
        Dim created = app.Workbooks.Open(path, 0, True, AddToMru:=False)
        opened.Add(created) : Return created
    End Function
    Public Sub Run(Optional cadInput As String = Nothing, Optional outputFile As String = Nothing, Optional interactive As Boolean = True)
        Dim opened As New List(Of Workbook), result As Workbook = Nothing, template As String = Nothing
        Dim previousEvents = app.EnableEvents, previousUpdating = app.ScreenUpdating, previousAlerts = app.DisplayAlerts
        Dim automation As Object = app
        ' AutomationSecurity is read and set through a late-bound Object reference. The value is
        ' captured before any change so that Finally can restore it.
        Dim previousSecurity = automation.AutomationSecurity
        Try
            Dim cadPath As String = If(interactive, Pick("CAD 지번조서 결과 선택"), cadInput)
            If cadPath Is Nothing Then Return
            template = ExtractTemplate()
            ' 3 is msoAutomationSecurityForceDisable, so macros in the files opened below do not
            ' run; events stay off for the same reason, and alerts so that saving over a chosen
            ' file asks nothing more. All are restored in Finally.
            app.EnableEvents = False : app.DisplayAlerts = False : automation.AutomationSecurity = 3
            TraceStage("open-inputs")       ' 입력 파일만 연다. 원본은 저장하거나 바꾸지 않는다.
            Dim cad = OpenReadOnly(cadPath, opened), templateBook = OpenReadOnly(template, opened)
            If Sheet(cad, "지번조서목록") Is Nothing OrElse Sheet(cad, "CAD면적검토") Is Nothing Then Throw New InvalidDataException("CAD 지번조서의 지번조서목록과 CAD면적검토 시트가 필요합니다.")
            TraceStage("read-cad")        ' 원문 목록은 읽기만 한다. 보완 수정은 CAD 파일에서 한다.
            ' The header width is the last filled column in row 2, never less than 14, because the
            ' fallback ownership column 14 must be inside the array.
            Dim source = Sheet(cad, "지번조서목록"), sourceLast = Math.Max(14, CInt(source.Cells(2, source.Columns.Count).End(XlDirection.xlToLeft).Column))
            If sourceLast > 100 Then Throw New InvalidDataException("목록 헤더 범위를 확인하세요.")
            Dim cadData = Rows(source, sourceLast, 5)
            ' Header checks pin the fixed layout used below. Column 5 holds the lot number and
            ' column 8 holds the included area.
            If Text(cadData(2, 5)) <> "번지" OrElse Text(cadData(2, 8)) <> "하천구역" Then Throw New InvalidDataException("CAD 목록의 2행 헤더 형식이 다릅니다.")
            Dim ownershipColumn As Integer = 0
            ' Exactly one 소유구분 header is accepted. When there is none, an older layout with 구분 in
            ' column 14 is used instead.
            For c = 1 To cadData.GetLength(1)
                If Text(cadData(2, c)) = "소유구분" Then
                    If ownershipColumn <> 0 Then Throw New InvalidDataException("소유구분 열이 여러 개입니다. 하나의 열로 정리하세요.")
                    ownershipColumn = c
                End If
            Next
            If ownershipColumn = 0 AndAlso Text(cadData(2, 14)) = "구분" Then ownershipColumn = 14
            If ownershipColumn = 0 Then Throw New InvalidDataException("2행에 소유구분 열이 필요합니다. 국유지·사유지 또는 미확인을 입력하세요.")
            ' Review rows are counted from column 10 and read 11 columns wide. Matching uses
            ' column 1 (number) and column 2 (use), data columns 3, 4 and 6, and column 7 for
            ' notes.
            Dim review = Rows(Sheet(cad, "CAD면적검토"), 11, 10)
            Dim destination = outputFile
            If interactive Then
                Using dialog As New SaveFileDialog() With {.Title = "새 LandLot 성과품 저장", .Filter = "Excel 통합 문서|*.xlsx"}
                    dialog.FileName = Path.GetFileNameWithoutExtension(cadPath) & "_LandLot_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".xlsx"
                    dialog.InitialDirectory = Path.GetDirectoryName(cadPath) : dialog.OverwritePrompt = True
                    If dialog.ShowDialog(owner) <> DialogResult.OK Then Return
                    destination = dialog.FileName
                End Using
            End If
            ' Writing to either input path is refused, which keeps the CAD file and the temporary
            ' template unmodified.
            If String.Equals(destination, cadPath, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(destination, template, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("원본 파일에는 저장할 수 없습니다.")
            TraceStage("match-parcels")    ' 지번조서목록은 원문을 보존하고, 군분면 승인 표기만 군북면으로 정리한다.
            Dim parcels As New List(Of Parcel)
            For i = 3 To cadData.GetLength(0)
                ' Rows with a blank lot number are skipped entirely, not flagged.
                If Text(cadData(i, 5)) <> "" Then
                    Dim p As New Parcel() With {.SourceRow = i, .City = Text(cadData(i, 2)), .Town = Text(cadData(i, 3)), .Village = Text(cadData(i, 4)), .Number = NumberKey(cadData(i, 5)), .Use = Text(cadData(i, 6)), .Group = Text(cadData(i, 1)), .Included = Num(cadData(i, 8))}
                    ' One approved spelling correction is applied to the town name for a single
                    ' city and village pair. The source sheet is left unchanged.
                    If p.City = "함안군" AndAlso p.Town = "군분면" AndAlso p.Village = "하림리" Then p.Town = "군북면" ' 승인된 정정 사항
                    If p.City = "" OrElse p.Town = "" OrElse p.Village = "" Then p.Issues.Add("행정구역 누락")
                    If p.Included Is Nothing OrElse p.Included < 0 Then p.Issues.Add("하천구역 면적 없음/오류")
                    ' Price and PNU are optional columns found by header name. When the header is
                    ' absent they stay Nothing or empty, and a missing price is flagged later.
                    p.Official = Num(cadData(i, 7)) : p.Address = Text(cadData(i, 12)) : p.Person = Text(cadData(i, 13)) : p.Ownership = NormalizeOwnership(Text(cadData(i, ownershipColumn))) : p.Price = Num(OptionalValue(cadData, i, "개별공시지가", "공시지가")) : p.Pnu = Text(OptionalValue(cadData, i, "PNU"))
                    If p.Official Is Nothing OrElse p.Official <= 0 Then p.Issues.Add("공부면적 없음/오류")
                    If p.Person = "" Then p.Issues.Add("소유자 누락")
                    ' An address that parses as a number is treated as a misplaced value and
                    ' flagged.
                    If p.Address = "" OrElse Num(p.Address) IsNot Nothing Then p.Issues.Add("소유자 주소 확인")
                    ' A negative price is cleared, so it ends up flagged as missing.
                    If p.Price IsNot Nothing AndAlso p.Price < 0 Then p.Price = Nothing
                    If p.Group = "" Then p.Issues.Add("구역번호 누락")
                    parcels.Add(p)
                End If
            Next
            If parcels.Count = 0 Then Throw New InvalidDataException("지번조서목록에 필지가 없습니다.")
            ' Duplicate keys stop the run, because every later step identifies a parcel by its
            ' position in the sorted list.
            If parcels.GroupBy(Function(p) p.Key).Any(Function(g) g.Count > 1) Then Throw New InvalidDataException("CAD 목록에 동일 소재지·지번이 중복됩니다. 원본 목록에서 중복을 확인한 뒤 다시 실행하세요.")
            For Each p In parcels
                Dim matched As New List(Of Integer)
                For i As Integer = 3 To review.GetLength(0)
                    ' Review rows carry no city, town or village, so they are matched on lot
                    ' number and use only.
                    If NumberKey(review(i, 1)) = p.Number AndAlso Text(review(i, 2)) = p.Use Then matched.Add(i)
                Next
                ' The data is used only when exactly one review row matches and no other parcel
                ' shares the same number and use. Example: two parcels numbered 12 with use 답 in
                ' different villages both get "CAD 검토행 미일치/중복", even if a single review row
                ' exists.
                If matched.Count = 1 AndAlso parcels.Where(Function(q) q.Number = p.Number AndAlso q.Use = p.Use).Count = 1 Then
                    Dim r = matched(0) : p.RawIncluded = Num(review(r, 4)) : p.Full = Num(review(r, 3)) : p.Inclusion = Text(review(r, 6))
                    ' A note in the review row becomes an issue of the parcel. The same note is
                    ' listed again on its own in 검토목록.
                    If Text(review(r, 7)) <> "" Then p.Issues.Add(Text(review(r, 7)))
                    ' A mismatch is reported when the values differ by more than 0.001 and the
                    ' list value also differs from the review value rounded half away from zero.
                    ' Example: review 12.46 with list 12 passes, because 12.46 rounds to 12.
                    ' Review 12.46 with list 13 is flagged.
                    If Num(review(r, 4)) Is Nothing OrElse p.Included Is Nothing OrElse (Math.Abs(Num(review(r, 4)).Value - p.Included.Value) > 0.001 AndAlso Math.Round(Num(review(r, 4)).Value, 0, MidpointRounding.AwayFromZero) <> p.Included.Value) Then p.Issues.Add("목록/CAD 편입면적 불일치")
                Else
                    p.Issues.Add("CAD 검토행 미일치/중복")
                End If
                If p.Full Is Nothing OrElse p.Full <= 0 Then p.Issues.Add("CAD 전체면적 없음/오류")
                If p.Official IsNot Nothing AndAlso p.Included IsNot Nothing AndAlso p.Included > p.Official + 0.001 Then p.Issues.Add("CAD 편입면적이 공부면적 초과 - 잔여면적 확인")
                If p.Price Is Nothing Then p.Issues.Add("공시지가 누락")
                ' The limit is the rounded CAD full area plus 0.001. Example: full area 99.6
                ' allows an included area of up to 100.
                If p.Full IsNot Nothing AndAlso p.Included IsNot Nothing AndAlso p.Included > Math.Round(p.Full.Value, 0, MidpointRounding.AwayFromZero) + 0.001 Then p.Issues.Add("편입면적이 CAD 전체면적 초과")
                If p.Inclusion <> "전부편입" AndAlso p.Inclusion <> "일부편입" Then p.Issues.Add("전부/일부편입 판정 확인")
                If p.Ownership <> "국유지" AndAlso p.Ownership <> "사유지" Then p.Issues.Add("소유구분 확인: " & p.Ownership)
            Next
            ' Sorting is by location, then groups starting with 좌 before all others, then group
            ' and number in natural order. Digit runs are padded to 10 characters, so "2" sorts
            ' before "10". Report formulas use this order, since list index p maps to 산정내역 row p +
            ' 2.
            parcels = parcels.OrderBy(Function(p) p.City).ThenBy(Function(p) p.Town).ThenBy(Function(p) p.Village).ThenBy(Function(p) If(p.Group.StartsWith("좌"), 0, 1)).ThenBy(Function(p) Regex.Replace(p.Group, "\d+", Function(m) m.Value.PadLeft(10, "0"c))).ThenBy(Function(p) Regex.Replace(p.Number, "\d+", Function(m) m.Value.PadLeft(10, "0"c))).ToList()
            app.ScreenUpdating = False
            TraceStage("create-result")    ' 제출자가 CAD 파일을 보완한 뒤 다시 실행하면 이 방식으로 전체 성과품을 다시 만든다.
            result = app.Workbooks.Add(XlWBATemplate.xlWBATWorksheet)
            Dim work = CType(result.Worksheets(1), Worksheet)
            work.Name = "산정내역"
            TraceStage("build-rows")
            BuildRows(work, parcels)
            TraceStage("preserve-cad")
            For Each sourceName In {"지번조서목록", "CAD면적검토", "구역별면적검토"}
                If Sheet(cad, sourceName) Is Nothing Then Continue For
                CType(Sheet(cad, sourceName), _Worksheet).Copy(, result.Worksheets(result.Worksheets.Count))
                ' Assigning UsedRange values to themselves replaces the copied formulas with their
                ' values, so the copies keep no references to the CAD workbook.
                Dim copy = Sheet(result, sourceName) : copy.Name = "원본_" & sourceName : copy.UsedRange.Value2 = copy.UsedRange.Value2
            Next
            Dim partitionSheets = {"용지조서", "국유지_용지조서", "사유지_용지조서", "사유지(전체편입)", "사유지(부분편입)"}
            TraceStage("report-sheets")    ' 내장 용지조서 서식을 결과에 "복사한 실제 서식"으로 포함한다. 이후 값은 복사본을 "산정내역" 자료로 치환하고 분류별로 행을 추가한다.
            For Each partitionName In partitionSheets
                Dim templateSheet = Sheet(templateBook, partitionName)
                If templateSheet Is Nothing Then Throw New InvalidDataException("제출용 서식 시트가 없습니다: " & partitionName)
                CType(templateSheet, _Worksheet).Copy(, result.Worksheets(result.Worksheets.Count))
                Dim partition = Sheet(result, partitionName)
                If partition Is Nothing Then Throw New InvalidDataException("복사한 서식을 찾을 수 없습니다: " & partitionName)
                ' Every partition sheet takes its right page header from the template's 용지조서
                ' sheet.
                partition.Visible = XlSheetVisibility.xlSheetVisible : TraceStage("render-report") : RenderReport(partition, parcels, partitionName, Sheet(templateBook, "용지조서").PageSetup.RightHeader)
            Next
            TraceStage("summaries")
            ' Looping from 2 down to 0 and copying each sheet before sheet 1 leaves the three
            ' summaries at the front in order 1, 2, 3. The index also tells RenderSummary which
            ' ownership to count.
            For i = 2 To 0 Step -1
                Dim name = ({"1.용지조서총괄", "2.용지조서총괄국유지", "3.용지조서총괄사유지"})(i)
                CType(Sheet(templateBook, name), _Worksheet).Copy(result.Worksheets(1))
                Dim s = Sheet(result, name) : s.Visible = XlSheetVisibility.xlSheetVisible : RenderSummary(s, parcels, i)
                Dim templateSheet = Sheet(templateBook, name)
                ' When the template sheet has a title in A1, it overrides the title RenderSummary
                ' wrote.
                If templateSheet IsNot Nothing AndAlso Text(templateSheet.Cells(1, 1).Value2) <> "" Then s.Cells(1, 1).Value2 = Text(templateSheet.Cells(1, 1).Value2)
            Next
            TraceStage("review")     ' 사람이 확인할 검토 사유를 산정내역과 분리해 둔다.
            Dim reviewSheet = CType(result.Worksheets.Add(After:=result.Worksheets(result.Worksheets.Count)), Worksheet) : reviewSheet.Name = "검토목록"
            WriteLine(reviewSheet, 1, "구분", "입력행", "소재지", "지번", "검토사항")
            Dim reviewRow = 2
            ' The review sheet lists parcel issues first, then every review row with a note.
            ' reviewRow ends one past the last written row, so reviewRow - 2 is the record count.
            For Each p In parcels.Where(Function(x) x.Issues.Count > 0)
                WriteLine(reviewSheet, reviewRow, "목록 필지", p.SourceRow, p.City & " " & p.Town & " " & p.Village, p.Number, String.Join(" / ", p.Issues)) : reviewRow += 1
            Next
            For i = 3 To review.GetLength(0)
                If Text(review(i, 7)) <> "" Then WriteLine(reviewSheet, reviewRow, "CAD 검토 필요", i, "", Text(review(i, 1)), Text(review(i, 7))) : reviewRow += 1
            Next
            FormatTable(reviewSheet, reviewRow - 1, 5)
            TraceStage("info")
            Dim note = CType(result.Worksheets.Add(After:=result.Worksheets(result.Worksheets.Count)), Worksheet) : note.Name = "작성정보"
            WriteLine(note, 1, "항목", "내용")
            WriteLine(note, 2, "CAD 원본", cadPath)
            WriteLine(note, 3, "서식", "TelraVik 내장 제출용 서식. 기존 성과품의 필지·소유자 자료를 포함하지 않습니다.")
            WriteLine(note, 4, "작성일", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            WriteLine(note, 5, "면적 방식", "CAD 편입면적을 필지별 정수 반올림(0.5 올림), 공부면적 비례 보정 없음. 총괄표는 필지별 정수값 합계.")
            WriteLine(note, 6, "소재지 처리", "원본 소재지 기준. 승인된 함안군 군분면 하림리 표기만 군북면으로 정리하며 원본은 보존합니다.")
            WriteLine(note, 7, "공시지가 기준일", "입력 목록에 개별공시지가/공시지가 열이 있을 때만 사용합니다. 없는 가격은 빈칸이며 자동 조회하지 않습니다.")
            WriteLine(note, 8, "금액", "공시지가 × 편입면적 및 3배 참고금액이며 확정 보상금이 아닙니다.")
            WriteLine(note, 9, "수정 절차", "CAD 지번조서목록의 공부면적·주소·성명·소유구분을 보완한 뒤 LandLot을 다시 실행하세요. 분류 시트는 생성 시점의 분류입니다.")
            WriteLine(note, 10, "검토 기록 수", reviewRow - 2)
            WriteLine(note, 11, "분류", "국유지/사유지는 입력 목록 소유구분 열을 사용합니다(이전 형식은 N열 구분). 빈칸·미확인·기타 값은 전체 조서와 검토목록에 보존하며 임의 분류하지 않습니다.")
            FormatTable(note, 11, 2)
            ' Names whose RefersTo text contains "[" point into another workbook. These names are
            ' deleted so the saved file keeps no external references.
            For Each nm As Microsoft.Office.Interop.Excel.Name In result.Names
                If CBool(nm.RefersTo.Contains("[")) Then nm.Delete()
            Next
            TraceStage("links")
            Dim links As Object = result.LinkSources(XlLink.xlExcelLinks)
            ' LinkSources returns an array only when links exist, so the type check skips the loop
            ' otherwise.
            If TypeOf links Is Array Then
                For Each link In CType(links, Array)
                    result.BreakLink(CStr(link), XlLinkType.xlLinkTypeExcelLinks)
                Next
            End If
            result.Worksheets("1.용지조서총괄").Activate()
            ' Each sheet is recalculated explicitly so the formula results are current when the
            ' file is saved.
            For Each ws As Worksheet In result.Worksheets
                ws.Calculate()
            Next
            TraceStage("save")
            result.SaveAs(destination, XlFileFormat.xlOpenXMLWorkbook)
            ' Clearing result in interactive mode keeps Finally from closing the saved workbook,
            ' so it stays open for the user. In non-interactive mode it is closed after saving.
            If interactive Then MessageBox.Show(owner, "새 성과품을 저장했습니다." & Environment.NewLine & "검토 기록 " & (reviewRow - 2).ToString() & "건을 확인하세요." & Environment.NewLine & destination, "LandLot") : result = Nothing
        Catch ex As Exception
            TraceStage("ERROR " & ex.ToString())
            ' Callers that are not interactive receive the exception. Interactive users get a
            ' message box instead.
            If Not interactive Then Throw
            MessageBox.Show(owner, "LandLot 작성 실패: " & ex.Message, "TelraVik", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The nested Try makes sure template deletion and the restoring of Excel settings
            ' still happen if closing a workbook throws.
            Try
                If result IsNot Nothing Then result.Close(False)
                For Each w In opened
                    Try : w.Close(False) : Catch ex As Exception : Trace.WriteLine(ex.Message) : End Try
                Next
            Finally
                If template IsNot Nothing Then
                    Try : File.Delete(template) : Catch ex As IOException : TraceStage("template-cleanup: " & ex.Message) : End Try
                End If
                app.EnableEvents = previousEvents : app.ScreenUpdating = previousUpdating : app.DisplayAlerts = previousAlerts : automation.AutomationSecurity = previousSecurity
            End Try
        End Try
    End Sub
    Private Shared Function ExtractTemplate() As String
        ' Excel COM 파일 형식 판별을 위해 .xlsx 확장자를 유지하며 GUID 이름을 사용해 동시 실행에서도 충돌하지 않게 한다.
        Dim templatePath = Path.Combine(Path.GetTempPath(), "TelraVik-LandLot-" & Guid.NewGuid().ToString("N") & ".xlsx")
        ' The template is copied from an embedded resource to a new temp file, which Run deletes
        ' in Finally.
        Using resource = GetType(LandLotReportWorkflow).Assembly.GetManifestResourceStream("TelraVik.RibbonAddIn.LandLotTemplate.xlsx")
            If resource Is Nothing Then Throw New InvalidDataException("내장 LandLot 서식을 찾을 수 없습니다. 추가기능을 다시 설치하세요.")
            Using destination = File.Create(templatePath) : resource.CopyTo(destination) : End Using
        End Using
        Return templatePath
    End Function
    Private Shared Function NormalizeOwnership(value As String) As String
        ' Spaces are removed before matching. Values that match nothing, a blank among them, are
        ' returned as given, spaces included, and are flagged later.
        Select Case value.Replace(" ", "")
            Case "국", "국유", "국유지" : Return "국유지"
            Case "사", "사유", "사유지" : Return "사유지"
            Case "미확인" : Return "미확인"
            Case Else : Return value
        End Select
    End Function
    Private Shared Function OptionalValue(data As Object(,), row As Integer, ParamArray headers As String()) As Object
        For c = 1 To data.GetLength(1)
            ' Headers are matched without regard to case against row 2 of the list. The first
            ' matching column wins, and Nothing is returned when no header matches.
            If headers.Contains(Text(data(2, c)), StringComparer.OrdinalIgnoreCase) Then Return data(row, c)
        Next
        Return Nothing
    End Function
    Private Shared Sub WriteLine(s As Worksheet, r As Integer, ParamArray values As Object())
        ' The row is written with a single range assignment. Strings that start with =, +, @ or -
        ' get a leading apostrophe, so Excel stores them as text instead of evaluating them.
        ' Numbers, negative ones included, are written as numbers.
        Dim data(0, values.Length - 1) As Object
        For i = 0 To values.Length - 1
            data(0, i) = values(i)
            ' 엑셀 수식 미리보기가 원문자로 보일 수 있으므로 행 전체를 다루지 않고 위험한 셀만 덮는다.
            If TypeOf values(i) Is String AndAlso Regex.IsMatch(CStr(values(i)), "^\s*[=+@-]") Then data(0, i) = "'" & CStr(values(i))
        Next
        s.Range(s.Cells(r, 1), s.Cells(r, values.Length)).Value2 = data
    End Sub
    Private Shared Sub FormatTable(s As Worksheet, rows As Integer, cols As Integer)
        With s.Range(s.Cells(1, 1), s.Cells(Math.Max(2, rows), cols))
            ' Columns are auto-fitted, capped at 55 wide, and then wrapped. Rows are fitted after
            ' the widths are settled, so that long text grows in height instead of width.
            .Font.Name = "맑은 고딕" : .Font.Size = 10 : .Columns.AutoFit()
            For i = 1 To cols
                If s.Columns(i).ColumnWidth > 55 Then s.Columns(i).ColumnWidth = 55
            Next
            .WrapText = True : .Rows.AutoFit()
            s.Range(s.Cells(1, 1), s.Cells(1, cols)).Font.Bold = True
            ' The print area covers the table, with row 1 repeated on each page. The table is
            ' fitted to one page wide and any number of pages tall.
            s.PageSetup.PrintArea = .Address(ReferenceStyle:=XlReferenceStyle.xlA1) : s.PageSetup.PrintTitleRows = "$1:$1" : s.PageSetup.Zoom = False : s.PageSetup.FitToPagesWide = 1 : s.PageSetup.FitToPagesTall = False
        End With
    End Sub
    Private Shared Sub BuildRows(s As Worksheet, parcels As List(Of Parcel))
        ' Text format on the location, number, address, owner, ownership, category and PNU columns
        ' stops Excel from turning values such as lot numbers into numbers or dates.
        s.Range("A:F").NumberFormat = "@" : s.Range("I:K").NumberFormat = "@" : s.Range("P:R").NumberFormat = "@"
        WriteLine(s, 1, "구역번호", "시·군", "읍·면", "동·리", "지번", "지목", "공부면적", "성과품 편입면적", "주소", "성명", "소유구분", "개별공시지가", "CAD 전체면적", "CAD 편입면적", "공부 잔여면적", "편입구분", "PNU", "검토사항")
        For i = 0 To parcels.Count - 1
            Dim p = parcels(i), r = i + 2
            ' Column H is left empty here and filled on the next line with the rounded included
            ' area. Column N keeps the review's raw value, or the list value when no review row
            ' was matched.
            WriteLine(s, r, p.Group, p.City, p.Town, p.Village, p.Number, p.Use, If(p.Official Is Nothing, Nothing, CObj(Math.Round(p.Official.Value, 0, MidpointRounding.AwayFromZero))), Nothing, p.Address, p.Person, p.Ownership, p.Price, p.Full, If(p.RawIncluded, p.Included), Nothing, p.Inclusion, p.Pnu, String.Join(" / ", p.Issues))
            ' 편입면적은 CAD 원문 소수를 보존하고, 실무용 성과품에서는 반올림한다. 잔여 면적이 0.4㎡대로 오해되지 않도록 H와 대비해 표시한다.
            s.Cells(r, 8).Value2 = If(p.Included Is Nothing, Nothing, CObj(Math.Round(p.Included.Value, 0, MidpointRounding.AwayFromZero)))
            ' Column O is the ledger area minus the report area, or blank. Example: G = 120 and H
            ' = 45 give 75.
            s.Cells(r, 15).Formula = "=IF(AND(ISNUMBER(G" & r & "),ISNUMBER(H" & r & ")),G" & r & "-H" & r & ","""")"
        Next
        ' M:N is formatted after L:O, so those two columns show six decimals and L and O show
        ' thousands separators.
        s.Range("G:H").NumberFormat = "0" : s.Range("L:O").NumberFormat = "#,##0" : s.Range("M:N").NumberFormat = "0.000000" : FormatTable(s, parcels.Count + 1, 18)
    End Sub
    ''' <summary>
    ''' A partition name starting with 국유지 keeps national parcels. One starting with 사유지 keeps
    ''' private parcels, further narrowed by full or partial inclusion when the name says so. Any
    ''' other name, 용지조서 included, keeps every parcel.
    ''' </summary>
    Private Shared Function Included(p As Parcel, name As String) As Boolean
        If name.StartsWith("국유지") Then Return p.Ownership = "국유지"
        If name.StartsWith("사유지") Then
            If p.Ownership <> "사유지" Then Return False
            If name.Contains("전체편입") Then Return p.Inclusion = "전부편입"
            If name.Contains("부분편입") Then Return p.Inclusion = "일부편입"
        End If
        Return True
    End Function
    Private Shared Sub RenderReport(s As Worksheet, parcels As List(Of Parcel), name As String, projectHeader As String)
        ' Names ending in 용지조서 print two blocks side by side, columns 1–10 and 12–21. lastRow
        ' is the last body row and is never below 3. For 7 parcels the rows are 3–6 on the left
        ' and 3–5 on the right, so lastRow is 6.
        Dim includedName = name, twoColumn = includedName.EndsWith("용지조서"), includedCount = parcels.Where(Function(p) Included(p, includedName)).Count,
            lastRow = If(twoColumn, Math.Max(3, CInt(Math.Ceiling(includedCount / 2.0)) + 2), Math.Max(3, includedCount + 2))
        ' Rows from 3 down to the larger of the template's used rows and lastRow + 1 are unmerged
        ' and cleared, which removes template sample data before the parcels are written.
        s.Range(s.Cells(3, 1), s.Cells(Math.Max(s.UsedRange.Rows.Count, lastRow + 1), 21)).UnMerge()
        s.Range(s.Cells(3, 1), s.Cells(Math.Max(s.UsedRange.Rows.Count, lastRow + 1), 21)).ClearContents()
        s.Range(s.Cells(3, 1), s.Cells(lastRow, If(twoColumn, 21, 14))).Font.Name = "맑은 고딕"
        Dim index = 0, splitRow = CInt(Math.Ceiling(includedCount / 2.0))
        For p = 0 To parcels.Count - 1
            If Included(parcels(p), includedName) Then
                ' In two-column layout the first ceiling(n/2) parcels fill the left block. The
                ' rest restart at row 3 offset by 11 columns. Example: with n = 7, index 4 goes to
                ' row 3 and columns 12 to 21.
                Dim r = If(twoColumn AndAlso index >= splitRow, index - splitRow + 3, index + 3), c = If(twoColumn AndAlso index >= splitRow, 11, 0)
                For i As Integer = 1 To 10
                    s.Cells(r, i + c).NumberFormat = If(i = 7 OrElse i = 8, "#,##0", "General")
                    ' Each cell refers to 산정내역 row p + 2 and column A to J and shows blank instead
                    ' of 0 when the source is empty.
                    s.Cells(r, i + c).Formula = "=IF('산정내역'!" & Column(i) & (p + 2).ToString() & "="""","""",'산정내역'!" & Column(i) & (p + 2).ToString() & ")"
                Next
                If Not twoColumn Then
                    ' The single-column layout adds the price from column L, then the price times
                    ' the area, then three times that amount. Example: area 45 and price 10,000
                    ' give 450,000 and 1,350,000.
                    s.Cells(r, 11).Formula = "=IF('산정내역'!L" & (p + 2).ToString() & "="""","""",'산정내역'!L" & (p + 2).ToString() & ")"
                    s.Cells(r, 12).Formula = "=IF(AND(ISNUMBER(H" & r & "),ISNUMBER(K" & r & ")),H" & r & "*K" & r & ","""")"
                    s.Cells(r, 13).Formula = "=IF(ISNUMBER(L" & r & "),L" & r & "*3,"""")"
                    s.Cells(r, 14).Value2 = If(parcels(p).Issues.Count > 0, "검토목록 확인", "")
                End If
                index += 1
            End If
        Next
        If Not twoColumn Then
            s.Cells(1, 12).Value2 = "공시지가 기준액" : s.Cells(1, 13).Value2 = "참고금액(X3)"
        End If
        Dim body = s.Range(s.Cells(3, 1), s.Cells(lastRow, If(twoColumn, 21, 14)))
        body.Interior.Pattern = XlPattern.xlPatternNone : body.FormatConditions.Delete() : body.Borders.LineStyle = XlLineStyle.xlContinuous : body.Font.Size = 9 : body.WrapText = True : body.Rows.AutoFit()
        For i = 3 To lastRow
            ' Auto-fitted rows shorter than 19.5 points are raised to 19.5.
            If CDbl(s.Rows(i).RowHeight) < 19.5 Then s.Rows(i).RowHeight = 19.5
        Next
        s.ResetAllPageBreaks()
        s.PageSetup.PrintArea = s.Range(s.Cells(1, 1), s.Cells(lastRow, If(twoColumn, 21, 14))).Address()
        s.PageSetup.PrintTitleRows = "$1:$2" : s.PageSetup.Zoom = False : s.PageSetup.FitToPagesWide = 1 : s.PageSetup.FitToPagesTall = False : s.PageSetup.LeftHeader = "" : s.PageSetup.CenterHeader = "&16&B" & includedName.Replace("_", " ") : s.PageSetup.RightHeader = projectHeader : s.PageSetup.CenterFooter = "검토목록 및 대장 기준일 확인 후 제출"
    End Sub
    ''' <summary>
    ''' Converts a 1-based column number to letters in bijective base 26. Example: 28 becomes 27,
    ''' giving "B" and then 1. That 1 becomes 0, giving "A", so the result is "AB".
    ''' </summary>
    Private Shared Function Column(index As Integer) As String
        Dim result = ""
        While index > 0
            index -= 1 : result = Convert.ToChar(Asc("A"c) + index Mod 26) & result : index \= 26
        End While
        Return result
    End Function
    Private Shared Sub RenderSummary(s As Worksheet, parcels As List(Of Parcel), kind As Integer)
        s.UsedRange.UnMerge() : s.UsedRange.ClearContents()
        ' The fixed land-use columns come first, then any other uses found in the data, in sorted
        ' order. Every use present therefore has a column.
        Dim useNames As New List(Of String) From {"과", "구", "답", "대", "도", "목", "전", "창", "천"}
        For Each u In parcels.Select(Function(p) p.Use).Distinct().OrderBy(Function(x) x)
            If Not useNames.Contains(u) Then useNames.Add(u)
        Next
        s.Cells(1, 1).Value2 = "하천구역 용지조서 총괄표" & If(kind = 2, " (사유지)", If(kind = 1, " (국유지)", ""))
        WriteLine(s, 3, "시군", "읍면", "동리", "구분", "지목")
        s.Range(s.Cells(3, 5), s.Cells(3, useNames.Count + 4)).Merge()
        For c = 0 To useNames.Count - 1 : s.Cells(4, c + 5).Value2 = useNames(c) : Next
        For r As Integer = 1 To 4 : s.Range(s.Cells(3, r), s.Cells(4, r)).Merge() : Next
        s.Range(s.Cells(3, useNames.Count + 5), s.Cells(4, useNames.Count + 5)).Merge()
        s.Cells(3, useNames.Count + 5).Value2 = "계"
        Dim row = 5, last = parcels.Count + 1
        ' Each location gets two rows: area sums on the first and parcel counts on the second.
        ' Groups appear in the sorted parcel order.
        For Each g In parcels.GroupBy(Function(p) MakeKey(p.City, p.Town, p.Village, ""))
            Dim first = g.First()
            WriteLine(s, row, first.City, first.Town, first.Village, "면적") : WriteLine(s, row + 1, first.City, first.Town, first.Village, "필지수")
            For c = 0 To useNames.Count - 1
                ' The criteria match the 산정내역 columns B, C, D and F against this row's A, B and C
                ' cells and the use name in row 4 of the current column. last is the final data
                ' row, parcels.Count + 1.
                Dim criteria = ",'산정내역'!$B$2:$B$" & last & ",$A" & row & ",'산정내역'!$C$2:$C$" & last & ",$B" & row & ",'산정내역'!$D$2:$D$" & last & ",$C" & row & ",'산정내역'!$F$2:$F$" & last & "," & Column(c + 5) & "$4"
                ' Kinds 1 and 2 add a filter on ownership column K, so unclassified parcels are
                ' left out of those summaries.
                If kind > 0 Then criteria &= ",'산정내역'!$K$2:$K$" & last & ",""" & If(kind = 1, "국유지", "사유지") & """"
                ' COUNTIFS reuses the same criteria string with its leading comma removed.
                s.Cells(row, c + 5).Formula = "=SUMIFS('산정내역'!$H$2:$H$" & last & criteria & ")" : s.Cells(row + 1, c + 5).Formula = "=COUNTIFS(" & criteria.Substring(1) & ")"
            Next
            s.Cells(row, useNames.Count + 5).Formula = "=SUM(E" & row & ":" & Column(useNames.Count + 4) & row & ")" : s.Cells(row + 1, useNames.Count + 5).Formula = "=SUM(E" & row + 1 & ":" & Column(useNames.Count + 4) & row + 1 & ")" : row += 2
        Next
        ' The totals start no earlier than row 19 and add every area row or count row above them,
        ' chosen by the label in column D.
        row = Math.Max(19, row) : s.Cells(row, 1).Value2 = "합계" : s.Cells(row, 4).Value2 = "면적" : s.Cells(row + 1, 4).Value2 = "필지수"
        For c = 5 To useNames.Count + 5
            Dim letter = Column(c) : s.Cells(row, c).Formula = "=SUMIF($D$4:$D$" & (row - 1) & ",""면적""," & letter & "4:" & letter & (row - 1) & ")" : s.Cells(row + 1, c).Formula = "=SUMIF($D$4:$D$" & (row - 1) & ",""필지수""," & letter & "4:" & letter & (row - 1) & ")"
        Next
        ' The count of blank ownership cells in column K goes below the totals, followed by the
        ' note that unclassified parcels are left out of the split summaries.
        row += 2 : s.Range(s.Cells(row + 1, 1), s.Cells(row + 1, 3)).Merge() : s.Rows(row + 1).RowHeight = 24 : s.Cells(row + 1, 1).Value2 = "소유구분 미입력" : s.Cells(row + 1, 4).Formula = "=COUNTBLANK('산정내역'!K2:K" & last & ")" : s.Range(s.Cells(row + 2, 1), s.Cells(row + 2, useNames.Count + 5)).Merge() : s.Cells(row + 2, 1).Value2 = "미분류 필지는 국유지·사유지 집계에 포함하지 않습니다. 검토목록을 확인하세요." : s.Range(s.Cells(1, 1), s.Cells(1, useNames.Count + 5)).Merge() : s.Range(s.Cells(1, 1), s.Cells(row + 2, useNames.Count + 5)).WrapText = True : s.Range(s.Cells(5, 5), s.Cells(row - 1, useNames.Count + 5)).NumberFormat = "#,##0" : s.PageSetup.PrintArea = s.Range(s.Cells(1, 1), s.Cells(row + 2, useNames.Count + 5)).Address() : s.PageSetup.Zoom = False : s.PageSetup.FitToPagesWide = 1 : s.PageSetup.FitToPagesTall = False : s.Range(s.Cells(3, 1), s.Cells(row - 1, useNames.Count + 5)).Borders.LineStyle = XlLineStyle.xlContinuous : s.Range(s.Cells(3, 1), s.Cells(3, useNames.Count + 5)).Font.Bold = True : s.Range(s.Cells(1, 1), s.Cells(1, useNames.Count + 5)).Font.Size = 16 : s.Rows(1).RowHeight = 32 : s.PageSetup.Orientation = XlPageOrientation.xlLandscape : s.Rows(row + 2).RowHeight = 34 : s.ResetAllPageBreaks() : s.PageSetup.PrintTitleRows = "$1:$4" : s.Range(s.Cells(5, 5), s.Cells(row, useNames.Count + 5)).NumberFormat = "#,##0"
        ' Location rows start at 5 and step by 2, and row is odd when totals are written, so the
        ' even rows from 6 up to row - 1 are the count rows, total count included. These rows are
        ' given a plain integer format.
        For i = 6 To row - 1 Step 2 : s.Range(s.Cells(i, 5), s.Cells(i, useNames.Count + 5)).NumberFormat = "0" : Next
    End Sub
End Class
