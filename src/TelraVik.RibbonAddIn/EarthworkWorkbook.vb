' Builds and recalculates earthwork workbooks in Excel through interop. One path turns
' CAD-extracted cross sections into one cross-section sheet per side, using an embedded template,
' and adds a settings sheet. The other path (Run, then ReadSettings and ReadSections, then
' Generate) reads those sheets back and runs EarthworkModel.Calculate. It then writes a new
' workbook of linked formulas: quantity takeoff, volume sheets, a Mass balance, haul movements, a
' check sheet and cumulative charts. Writers and readers agree through sheet names with the
' "토적(단면적)" prefix plus a side suffix, and through fixed settings cells 산출설정!B2:B12 that the
' generated formulas reference absolutely. Entry points switch off Excel events (Generate also
' screen updating) while working, restore them in Finally, and close a half-built output workbook
' unsaved on failure.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Shared-only helper class; every member works on workbooks passed in, and the only shared state
''' is the SettingNames table.
''' </summary>
Friend NotInheritable Class EarthworkWorkbook
    ''' <summary>
    ''' Labels for settings rows 2 to 12, in the same order as WriteSettings' value and guidance
    ''' arrays and ReadSettings' index mapping. ReadSettings rejects a sheet whose column A text
    ''' differs from these exactly, so renaming or reordering an entry breaks previously saved
    ''' workbooks and the $B$3 to $B$9 references in Generate's formulas.
    ''' </summary>
    Private Shared ReadOnly SettingNames() As String = {
        "측점 간격(m)", "표토제거 두께(m)", "다짐체적 / 자연체적", "토사 재사용 비율",
        "리핑암 재사용 비율", "발파암 재사용 비율", "답외 표토 재사용 비율", "층따기 재사용 비율",
        "운반거리 보정계수", "최대 운반거리(m)", "빈 수량을 0으로 계산 승인(1=승인)"}

    ''' <summary>
    ''' Builds a new workbook with one cross-section sheet per side from the embedded template, then
    ''' an extras sheet when any section has extra items, and a settings sheet seeded with the given
    ''' interval. With legacyOnly, the work goes to CompactEarthwork after checking that all
    ''' sections share one side. The template is written to a temp file because Workbooks.Open needs
    ''' a path. Once the Try block is entered, Finally closes the template and deletes that file,
    ''' and on error the partly built output is closed unsaved before rethrowing.
    ''' </summary>
    Friend Shared Function NewFromCad(app As Excel.Application, sections As List(Of CadQuantityTable.Section), items As List(Of CadQuantityTable.TextItem), interval As Double, Optional legacyOnly As Boolean = False, Optional progress As Action(Of String) = Nothing) As Excel.Workbook
        ' The distinct count of Side must be exactly 1; a mix of left and right bank sections
        ' gives 2 and is refused.
        If legacyOnly AndAlso sections.Select(Function(x) x.Side).Distinct().Count() <> 1 Then
            Throw New InvalidOperationException("기존 토적표 계산은 한 번에 한 안의 자료를 사용합니다.")
        End If
        If legacyOnly Then Return CompactEarthwork.NewFromCad(app, sections, items, interval)
        ' The GUID in "N" format keeps separate runs from colliding on the same temp file name.
        Dim tmp = Path.Combine(Path.GetTempPath(), "WS-Earthwork-" & Guid.NewGuid().ToString("N") & ".xlsx")
        ' GetManifestResourceStream returns Nothing when no resource with this exact name is
        ' embedded, which the next line turns into an error.
        Using stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("EarthworkTemplate.xlsx")
            If stream Is Nothing Then Throw New InvalidOperationException("토적표 기본 양식이 없습니다.")
            Using fileStream = File.Create(tmp) : stream.CopyTo(fileStream) : End Using
        End Using
        Dim source As Excel.Workbook = Nothing
        Dim output As Excel.Workbook = Nothing
        ' Remembers the user's EnableEvents value so Finally can restore it.
        Dim enabled = app.EnableEvents
        Try
            ' Events are off so workbook and sheet event handlers don't fire while template sheets
            ' are copied and filled.
            app.EnableEvents = False
            If progress IsNot Nothing Then progress("엑셀 양식을 준비하고 있습니다")
            ' 읽기 전용, 갱신 안 함
            source = app.Workbooks.Open(tmp, UpdateLinks:=0, [ReadOnly]:=True)
            ' modelTemplate is copied once per side; the template workbook itself is never
            ' modified.
            Dim modelTemplate = CType(source.Worksheets("토적(단면적)"), Excel.Worksheet)
            ' The ordinal sort gives the side sheets a stable order regardless of culture; the
            ' empty key sorts first.
            For Each side In sections.GroupBy(Function(x) x.Side).OrderBy(Function(g) g.Key, StringComparer.Ordinal)
                ' Worksheet.Copy with no destination creates a new workbook that becomes active.
                ' That is how the output workbook is created for the first side; later sides are
                ' appended after its last sheet.
                If output Is Nothing Then
                    modelTemplate.Copy()
                    output = app.ActiveWorkbook
                Else
                    modelTemplate.Copy(After:=output.Worksheets(output.Worksheets.Count))
                End If
                ' The copy always lands as the last sheet, so the last index is the new side's
                ' sheet.
                Dim sheet = CType(output.Worksheets(output.Worksheets.Count), Excel.Worksheet)
                ' An empty side key gives the bare name; side "좌안" yields "토적(단면적)_좌안", the form
                ' ReadSections splits apart again.
                sheet.Name = "토적(단면적)" & If(legacyOnly OrElse side.Key = "", "", "_" & side.Key)
                ' 템플릿의 기존 입력칸 제거
                sheet("A3:Z" & Math.Max(5, sheet.UsedRange.Rows.Count)).ClearContents()
                ' Each ordered section becomes one row starting at row 3, so last = count + 2; for
                ' example, 10 stations fill rows 3 to 12.
                Dim ordered = CadQuantityTable.Ordered(side, interval)
                Dim last = ordered.Count + 2
                ' Collects nonempty StructureGroup values for this side. More than one distinct
                ' group is refused, exactly one is stamped into T1, and none leaves T1 as the
                ' template had it.
                Dim structureGroups = ordered.Where(Function(s) s.StructureGroup <> "").Select(Function(s) s.StructureGroup).Distinct().ToList()
                If structureGroups.Count > 1 Then
                    Throw New InvalidOperationException("측구 표와 호안 표는 각각 별도 토적표로 가져오세요. 같은 계산 열에 합치지 않습니다.")
                End If
                If structureGroups.Count = 1 Then sheet("T1").Value2 = structureGroups(0)
                ' Row 3's template formatting is copied down through the last data row before
                ' values are written, so every station row is formatted like the template's first
                ' row.
                sheet("A3:Z3").Copy()
                sheet("A3:Z" & last).PasteSpecial(Excel.XlPasteType.xlPasteFormats)
                ' Setting CutCopyMode to 0 ends the copy selection left by the Copy above.
                app.CutCopyMode = CType(0, Excel.XlCutCopyMode)
                If progress IsNot Nothing Then progress(ordered.Count & "개 측점의 수량을 입력하고 있습니다")
                ' Matrix returns the A:Y values for all rows as one 2D array, written in a single
                ' interop call rather than cell by cell.
                sheet("A3:Y" & last).Value2 = CadQuantityTable.Matrix(ordered, interval)
                sheet.PageSetup.PrintArea = "$A$1:$Z$" & last
                sheet.PageSetup.PrintTitleRows = "$1:$2"
                FitTemplate(sheet, last)
            Next
            If progress IsNot Nothing Then progress("입력 결과를 정리하고 있습니다")
            ' The extras sheet is added only when some section carries extra items; its return
            ' value is not needed here.
            WriteExtras(output, sections)
            ' Only the interval comes from the caller; the other settings keep
            ' EarthworkModel.Settings defaults for the user to review.
            If Not legacyOnly Then WriteSettings(output, New EarthworkModel.Settings With {.Interval = interval})
            CType(output.Worksheets(1), Excel.Worksheet).Activate()
            Return output
        Catch
            ' Closing without saving discards the half-built workbook, so a failed import leaves
            ' no output open.
            If output IsNot Nothing Then output.Close(False)
            Throw
        Finally
            If source IsNot Nothing Then source.Close(False)
            app.EnableEvents = enabled
            ' This runs after source.Close, because a file still open in Excel cannot be deleted.
            If File.Exists(tmp) Then File.Delete(tmp)
        End Try
    End Function

    ''' <summary>
    ''' Appends a sheet with the raw CAD text items, one row per item. The name gets a numeric
    ''' suffix when taken: if "CAD 원자료" exists, the sheet becomes "CAD 원자료_2", then "_3", and so on.
    ''' </summary>
    Friend Shared Function WriteRaw(book As Excel.Workbook, items As List(Of CadQuantityTable.TextItem)) As Excel.Worksheet
        Dim name = "CAD 원자료", n = 1
        Dim existing = New HashSet(Of String)(book.Worksheets.Cast(Of Excel.Worksheet)().Select(Function(x) x.Name))
        While existing.Contains(name)
            n += 1 : name = "CAD 원자료_" & n
        End While
        Dim sheet = AddSheet(book, name)
        Header(sheet, {"원문(수정하지 않음)", "X", "Y", "문자높이", "원본 도면/객체 또는 전송파일", "가져온 시각"})
        ' A 0-based 2D array with 6 columns matching A:F, filled in memory and written with one
        ' assignment.
        Dim raw(items.Count - 1, 5) As Object
        For i = 0 To items.Count - 1
            raw(i, 0) = items(i).Text : raw(i, 1) = items(i).X : raw(i, 2) = items(i).Y
            raw(i, 3) = items(i).Height : raw(i, 4) = items(i).Origin
            ' The timestamp is taken per row at write time, so all rows from one call carry nearly
            ' the same value.
            raw(i, 5) = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
        Next
        ' Text format is set before the values go in, so Excel keeps the original text and origin
        ' strings as typed instead of converting number-like or date-like text.
        sheet.Columns(1).NumberFormat = "@" : sheet.Columns(5).NumberFormat = "@"
        sheet("A2:F" & (items.Count + 1)).Value2 = raw
        sheet.Columns(1).ColumnWidth = 32 : sheet.Columns(5).ColumnWidth = 55
        Return sheet
    End Function

    ''' <summary>
    ''' Flattens every section's Extras into one row each on a new sheet, recording station and side
    ''' from the owning section. Returns Nothing, without adding a sheet, when there are no extras
    ''' at all.
    ''' </summary>
    Friend Shared Function WriteExtras(book As Excel.Workbook, sections As IEnumerable(Of CadQuantityTable.Section)) As Excel.Worksheet
        Dim rows = sections.SelectMany(Function(s) s.Extras.Select(Function(q) New With {.Section = s, .Quantity = q})).ToList()
        If rows.Count = 0 Then Return Nothing
        ' Uses the same unique-name scheme as WriteRaw: "추가 공종 수량", then "_2", "_3", and so on.
        Dim wanted = "추가 공종 수량", number = 1
        Dim existing = New HashSet(Of String)(book.Worksheets.Cast(Of Excel.Worksheet)().Select(Function(x) x.Name))
        While existing.Contains(wanted)
            number += 1 : wanted = "추가 공종 수량_" & number
        End While
        Dim sheet = AddSheet(book, wanted)
        Try
            Header(sheet, {"측점", "좌·우안", "상위 공종", "세부 공종", "단위(원문)", "수량", "처리 안내"})
            Dim raw(rows.Count - 1, 6) As Object
            For i = 0 To rows.Count - 1
                Dim section = rows(i).Section, q = rows(i).Quantity
                raw(i, 0) = section.Station : raw(i, 1) = section.Side : raw(i, 2) = q.Group : raw(i, 3) = q.Name : raw(i, 4) = q.Unit
                ' A quantity with no value leaves the cell empty rather than writing 0.
                If q.Value.HasValue Then raw(i, 5) = q.Value.Value
                raw(i, 6) = "기존 토적표 계산에 포함하지 않음"
            Next
            ' Columns A:E are made text before the write, so station and unit strings stay as
            ' given.
            sheet("A:E").NumberFormat = "@" : sheet("A2:G" & (rows.Count + 1)).Value2 = raw
            sheet.Columns("A:F").ColumnWidth = 18 : sheet.Columns("G").ColumnWidth = 42
            Return sheet
        Catch
            Dim alerts = book.Application.DisplayAlerts
            Try
                book.Application.DisplayAlerts = False
                sheet.Delete()
            Finally
                book.Application.DisplayAlerts = alerts
            End Try
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Appends a sheet after the current last one and names it. Excel raises an error if the name
    ''' is already taken, so callers pass names not yet in the workbook.
    ''' </summary>
    Friend Shared Function AddSheet(book As Excel.Workbook, name As String) As Excel.Worksheet
        Dim sheet = CType(book.Worksheets.Add(After:=book.Worksheets(book.Worksheets.Count)), Excel.Worksheet)
        sheet.Name = name : sheet.Cells.Font.Name = "맑은 고딕" : sheet.Cells.Font.Size = 10 : Return sheet
    End Function

    ''' <summary>
    ''' Writes labels into row 1 and styles them as a header. Also sets landscape printing one page
    ''' wide, with row 1 repeated on each page.
    ''' </summary>
    Private Shared Sub Header(sheet As Excel.Worksheet, labels() As String)
        For i = 0 To labels.Length - 1 : sheet.Cells(1, i + 1).Value2 = labels(i) : Next
        With sheet.Range(sheet.Cells(1, 1), sheet.Cells(1, labels.Length))
            .Font.Bold = True : .Interior.Color = Drawing.ColorTranslator.ToOle(Drawing.Color.FromArgb(218, 232, 243))
            .WrapText = True : .RowHeight = 38
        End With
        ' Sets a default width for all columns; callers widen particular columns afterwards.
        sheet.Columns.ColumnWidth = 15
        sheet.PageSetup.Orientation = Excel.XlPageOrientation.xlLandscape
        ' Zoom must be False for the FitToPages settings to take effect; FitToPagesTall = False
        ' lets the page count grow downward.
        sheet.PageSetup.Zoom = False
        sheet.PageSetup.FitToPagesWide = 1
        sheet.PageSetup.FitToPagesTall = False
        sheet.PageSetup.PrintTitleRows = "$1:$1"
    End Sub

    ''' <summary>
    ''' Writes the settings sheet: names in A2:A12, values in B2:B12 and guidance in C2:C12, in
    ''' SettingNames order. ReadSettings and the absolute $B$ references written by Generate rely on
    ''' these positions; for example, $B$3 is thickness and $B$5 is the soil reuse ratio.
    ''' </summary>
    Friend Shared Sub WriteSettings(book As Excel.Workbook, cfg As EarthworkModel.Settings)
        Dim sheet = AddSheet(book, "산출설정")
        Header(sheet, {"설정", "값", "적용 및 확인"})
        ' The order must match SettingNames. The blank-as-zero flag is stored as 1 or 0 so
        ' ReadSettings can parse it as a number.
        Dim values() As Object = {cfg.Interval, cfg.Thickness, cfg.CompactedPerNatural, cfg.SoilReuse, cfg.RippingReuse,
                                  cfg.BlastReuse, cfg.StrippingReuse, cfg.BenchReuse, cfg.DistanceFactor, cfg.MaxHaul,
                                  If(cfg.BlankAsZero, 1, 0)}
        Dim guidance() As String = {"도면의 측점 번호 1당 거리", "기존 코드의 초기값. 설계조건 확인",
            "자연상태 성토 필요량 = 다짐체적 / 이 값",
            "0~1. 재료의 적합성 확인", "0~1. 기본값 0: 재사용 제외", "0~1. 기본값 0: 재사용 제외", "기존 코드의 초기값. 답 표토는 전량 제외", "기존 코드의 초기값. 토사와 중복 계상 여부 확인", "구간 중심 간 거리 × 계수. 실제 운반경로는 별도 확인",
            "이 거리를 초과한 이동은 배정하지 않고 잔토·부족토로 표시", "0: 빈칸 발견 시 계산 중단 / 1: '-'·빈칸을 0으로 사용"}
        For i = 0 To values.Length - 1
            sheet.Cells(i + 2, 1).Value2 = SettingNames(i)
            sheet.Cells(i + 2, 2).Value2 = values(i)
            sheet.Cells(i + 2, 3).Value2 = guidance(i)
        Next
        sheet("A15").Value2 = "변경 후 TelraVik 토적표 작성 또는 WaterLisp D12에서 저장한 .xlsx를 선택하세요. 새 통합문서로 계산됩니다."
        sheet("A16").Value2 = "좌·우안은 별도 계산하며 서로 토사를 이동하지 않습니다. 한 통합문서에는 하나의 노선만 사용하세요."
        sheet("A17").Value2 = "토공유동은 같은 안에서 가까운 구간부터 배정한 검토용 계획입니다. 최적 운반계획을 보장하지 않습니다."
        sheet("A18").Value2 = "호안길이 W는 단면별 원자료로 보존하며 구간 체적·총수량에 합산하지 않습니다."
        sheet.Columns(1).ColumnWidth = 43 : sheet.Columns(2).ColumnWidth = 15 : sheet.Columns(3).ColumnWidth = 90
        ' Blue font marks the value cells the user is expected to edit.
        sheet("B2:B12").Font.Color = Drawing.ColorTranslator.ToOle(Drawing.Color.Blue)
    End Sub

    ''' <summary>
    ''' Reads the settings back from the 산출설정 sheet, checking each label in A2:A12 against
    ''' SettingNames before parsing the matching B cell. Numeric cells are converted to
    ''' invariant-culture text and reparsed, so an empty or nonnumeric cell fails with a message
    ''' naming the setting. The blank flag must be exactly 0 or 1, and the assembled settings pass
    ''' through Validate before being returned.
    ''' </summary>
    Friend Shared Function ReadSettings(book As Excel.Workbook) As EarthworkModel.Settings
        Dim sheet As Excel.Worksheet = Nothing
        For Each item As Excel.Worksheet In book.Worksheets
            If item.Name = "산출설정" Then sheet = item
        Next
        If sheet Is Nothing Then Throw New InvalidOperationException("산출설정 시트가 없습니다.")
        Dim v(SettingNames.Length - 1) As Double
        ' The fixed upper bound 10 covers all 11 entries of SettingNames.
        For i = 0 To 10
            If Convert.ToString(sheet.Cells(i + 2, 1).Value2) <> SettingNames(i) Then Throw New InvalidOperationException("산출설정 항목 위치가 변경되었습니다.")
            If Not Double.TryParse(Convert.ToString(sheet.Cells(i + 2, 2).Value2, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v(i)) Then Throw New InvalidOperationException(SettingNames(i) & ": 숫자를 입력하세요.")
        Next
        If v(10) <> 0 AndAlso v(10) <> 1 Then Throw New InvalidOperationException("빈 수량 승인은 0 또는 1입니다.")
        Dim cfg As New EarthworkModel.Settings With {.Interval = v(0), .Thickness = v(1), .CompactedPerNatural = v(2),
            .SoilReuse = v(3), .RippingReuse = v(4), .BlastReuse = v(5), .StrippingReuse = v(6),
            .BenchReuse = v(7), .DistanceFactor = v(8), .MaxHaul = v(9), .BlankAsZero = v(10) = 1}
        cfg.Validate() : Return cfg
    End Function

    ''' <summary>
    ''' Collects sections from every sheet whose name starts with "토적(단면적)", tagging each with its
    ''' side and its "sheet!row" origin. The side is the name's tail with leading underscores
    ''' removed ("토적(단면적)_우안" gives "우안"); only empty, 좌안 and 우안 are accepted. Throws when no rows
    ''' at all are found.
    ''' </summary>
    Friend Shared Function ReadSections(book As Excel.Workbook, cfg As EarthworkModel.Settings) As List(Of CadQuantityTable.Section)
        Dim sections As New List(Of CadQuantityTable.Section)
        For Each item As Excel.Worksheet In book.Worksheets
            If Not item.Name.StartsWith("토적(단면적)", StringComparison.Ordinal) Then Continue For
            Call CadQuantityExcelImport.ValidateSheet(item)
            Dim suffix = item.Name.Substring("토적(단면적)".Length).TrimStart("_"c)
            If New String() {"", "좌안", "우안"}.Contains(suffix) = False Then Throw New InvalidOperationException("단면적 시트 이름의 구분은 좌안/우안만 사용하세요.")
            ' Finds the last filled cell in column A by searching upward from the sheet's bottom
            ' row. Rows 3 through it are read, so a sheet with nothing below row 2 contributes no
            ' sections.
            Dim last = item.Cells(item.Rows.Count, 1).End(Excel.XlDirection.xlUp).Row
            For row = 3 To last
                Dim station = Convert.ToString(item.Cells(row, 1).Value2, Globalization.CultureInfo.InvariantCulture)
                Dim number = Convert.ToString(item.Cells(row, 3).Value2, Globalization.CultureInfo.InvariantCulture)
                ' Rebuilds the station text from the column A number and the column C offset; A=12
                ' and C=20 give "NO.12+20". Column B must hold exactly "+".
                Dim section = CadQuantityTable.ParseStation("NO." & station & "+" & number)
                If section Is Nothing OrElse Convert.ToString(item.Cells(row, 2).Value2) <> "+" Then Throw New InvalidOperationException(item.Name & " " & row & "행: 측점 형식을 확인하세요.")
                ' Source records sheet and row; Generate parses the part after the last "!" to
                ' link volume formulas back to this row.
                section.Side = suffix : section.Source = item.Name & "!" & row
                ' Columns E through Y (5 to 25) are parsed into Quantities, keyed by column
                ' number.
                For column = 5 To 25 : section.Quantities(column) = CadQuantityTable.Quantity(Convert.ToString(item.Cells(row, column).Value2, Globalization.CultureInfo.InvariantCulture)) : Next
                sections.Add(section)
            Next
        Next
        If sections.Count = 0 Then Throw New InvalidOperationException("토적(단면적) 시트를 찾지 못했습니다.")
        Return sections
    End Function

    ''' <summary>
    ''' Reads sections and settings, runs EarthworkModel.Calculate, then builds a separate output
    ''' workbook whose figures are live formulas pointing at the copied input sheets and the
    ''' settings sheet. After a full recalculation, it compares the formula totals with the model's
    ''' movement list and throws if either balance is off by more than 1e-6. On any failure the
    ''' output is closed unsaved; the source workbook is only read and copied from.
    ''' </summary>
    Friend Shared Function Generate(app As Excel.Application, source As Excel.Workbook, cfg As EarthworkModel.Settings) As Excel.Workbook
        Trace.WriteLine("ReadSections")
        Dim sections = ReadSections(source, cfg)
        Dim result = EarthworkModel.Calculate(sections, cfg)
        Trace.WriteLine("Calculate passed")
        Dim output As Excel.Workbook = Nothing
        Dim enabled = app.EnableEvents
        Dim updating = app.ScreenUpdating
        Try
            app.EnableEvents = False
            app.ScreenUpdating = False
            ' 기존 제공 양식은 템플릿 바탕색과 계산·서식을 그대로 보존한다.
            For Each raw As Excel.Worksheet In source.Worksheets
                ' Only cross-section sheets and a raw sheet named exactly "CAD 원자료" are carried
                ' over; as in NewFromCad, the first copy creates the output workbook.
                If raw.Name.StartsWith("토적(단면적)") OrElse raw.Name = "CAD 원자료" Then
                    If output Is Nothing Then
                        raw.Copy() : output = app.ActiveWorkbook
                    Else
                        raw.Copy(After:=output.Worksheets(output.Worksheets.Count))
                    End If
                End If
            Next
            Trace.WriteLine("Copied inputs")
            ' Settings are rewritten with the values just read, so the output's B2:B12 hold
            ' exactly what the calculation used.
            WriteSettings(output, cfg)
            Trace.WriteLine("Settings written")
            Dim quantitySheet = AddSheet(output, "수량산출서")
            Header(quantitySheet, {"좌·우안", "시작측점", "끝측점", "거리(m)", "공종", "시작 단면값", "끝 단면값", "두께계수", "산출수량", "단위", "산출근거"})
            Dim volumeSheet = AddSheet(output, "Mass")
            Header(volumeSheet, {"좌·우안", "시작측점", "끝측점", "중심 누가거리(m)", "사용가능 절토(m³)", "성토 필요(자연m³)", "구간내 사용(m³)", "공급(m³)", "부족(m³)", "누가토량(m³)", "재사용 제외(m³)"})
            Trace.WriteLine("Output headers written")
            ' row is the next free row of the quantity sheet and volumeRow the next free row of
            ' Mass; both continue across all sides.
            Dim row = 2, volumeRow = 2
            For Each side In result.Segments.GroupBy(Function(s) s.Side)
                ' The sheet lookup relies on the naming used by NewFromCad and ReadSections: the
                ' bare name for the empty side, otherwise "_" plus the side key.
                Dim table = CType(output.Worksheets("토적(단면적)" & If(side.Key = "", "", "_" & side.Key)), Excel.Worksheet)
                ' The volume sheet starts as a copy of the cross-section sheet to keep the
                ' template layout; its numeric columns are then cleared and refilled with
                ' formulas.
                table.Copy(After:=output.Worksheets(output.Worksheets.Count))
                Dim current = CType(output.Worksheets(output.Worksheets.Count), Excel.Worksheet)
                current.Name = "토적(체적)" & If(side.Key = "", "", "_" & side.Key)
                current("E3:Y" & current.UsedRange.Rows.Count).ClearContents()
                For column = 5 To 25
                    If column = 23 Then Continue For ' W는 단면별 작업도 면적이나 토량 합산 대상이 아니다.
                    ' Replaces whatever is in parentheses in each header with the unit from Unit;
                    ' any parenthesised text in column E becomes "(m³)".
                    current.Cells(2, column).Value2 = Regex.Replace(Convert.ToString(table.Cells(2, column).Value2), "\([^)]*\)", "(" & Unit(column) & ")")
                Next
                ' This side's stations in chainage order. Each occupies one row from row 3, so
                ' FitTemplate gets count + 2 as the last row.
                Dim bySection = sections.Where(Function(s) s.Side = side.Key).OrderBy(Function(s) s.Chainage(cfg.Interval)).ToList()
                FitTemplate(table, bySection.Count + 2) : FitTemplate(current, bySection.Count + 2)
                Dim bankRow As New Dictionary(Of String, Integer)
                ' Maps each station to its row in the cross-section sheet by parsing Source;
                ' "토적(단면적)_좌안!7" gives 7. If two sections share a station name, the later one's
                ' row wins.
                For Each section In bySection : bankRow(section.Station) = Integer.Parse(section.Source.Substring(section.Source.LastIndexOf("!"c) + 1)) : Next
                ' 계산 시의 토적(단면적) 입력 위치와 동일하게 A~D열을 복사한다.
                current("A3:D" & (bySection.Count + 2)).ClearContents()
                ' Columns A–D repeat the station number, "+", the offset and the distance from the
                ' previous station; chainages 0, 20, 45 give distances 0, 20, 25. Column W links
                ' to the W value in the source row.
                For i = 0 To bySection.Count - 1
                    current.Cells(i + 3, 1).Value2 = bySection(i).Number
                    current.Cells(i + 3, 2).Value2 = "+"
                    current.Cells(i + 3, 3).Value2 = bySection(i).Offset
                    current.Cells(i + 3, 4).Value2 = If(i = 0, 0.0, bySection(i).Chainage(cfg.Interval) - bySection(Math.Max(0, i - 1)).Chainage(cfg.Interval))
                    current.Cells(i + 3, 23).Formula = "='" & table.Name & "'!W" & bankRow(bySection(i).Station)
                Next
                Trace.WriteLine("Bank copied " & side.Key)
                ' The first segment's volumes go in row 4, beside the second station, and each
                ' later segment of the side goes one row lower.
                Dim bankVolumeRow = 4
                ' Each segment writes one quantity row per column E to Y except W (20 rows), then
                ' one Mass row.
                For Each segment In side
                    Dim startRow = bankRow(segment.StartStation), endRow = bankRow(segment.EndStation)
                    For column = 5 To 25
                        If column = 23 Then Continue For ' W는 단면별 측정값이며 구간 체적계산에서 제외한다.
                        ' Converts a column number to its letter: 64 + 5 is "E" and 64 + 25 is
                        ' "Y". This is only valid for single-letter columns.
                        Dim letter As Char = ChrW(64 + column)
                        ' Columns J and K are multiplied by the thickness setting in 산출설정!B3; all
                        ' other columns use a factor of 1.
                        Dim thickness = If(column = 10 OrElse column = 11, "='산출설정'!$B$3", "=1")
                        quantitySheet.Cells(row, 1).Value2 = side.Key : quantitySheet.Cells(row, 2).Value2 = segment.StartStation : quantitySheet.Cells(row, 3).Value2 = segment.EndStation
                        quantitySheet.Cells(row, 4).Value2 = segment.Distance : quantitySheet.Cells(row, 5).Value2 = CadQuantityTable.ColumnNames(column - 1)
                        quantitySheet.Cells(row, 6).Formula = "='" & table.Name & "'!" & letter & startRow
                        quantitySheet.Cells(row, 7).Formula = "='" & table.Name & "'!" & letter & endRow
                        quantitySheet.Cells(row, 8).Formula = thickness
                        ' Average end-area method: start 10, end 14, distance 20 and factor 1 give
                        ' (10+14)/2×20×1 = 240.
                        quantitySheet.Cells(row, 9).Formula = "=(F" & row & "+G" & row & ")/2*D" & row & "*H" & row
                        quantitySheet.Cells(row, 10).Value2 = Unit(column)
                        quantitySheet.Cells(row, 11).Value2 = "(시작+끝)/2 × 거리 × 두께계수"
                        ' The volume sheet's cell points at the quantity row, so edits to section
                        ' values or thickness flow through both sheets.
                        current.Cells(bankVolumeRow, column).Formula = "='수량산출서'!I" & row
                        row += 1
                    Next
                    volumeSheet.Cells(volumeRow, 1).Value2 = side.Key
                    volumeSheet.Cells(volumeRow, 2).Value2 = segment.StartStation
                    volumeSheet.Cells(volumeRow, 3).Value2 = segment.EndStation
                    ' Mid-chainage of the segment; 20 and 45 give 32.5.
                    volumeSheet.Cells(volumeRow, 4).Value2 = (segment.StartChain + segment.EndChain) / 2.0
                    Dim bankRef = "'" & current.Name & "'!", settingRef = "'산출설정'!"
                    volumeSheet.Cells(volumeRow, 5).Formula = "=(" & bankRef & "F" & bankVolumeRow &
                        "+" & bankRef & "G" & bankVolumeRow & ")*" & settingRef & "$B$5+" & bankRef &
                        "H" & bankVolumeRow & "*" & settingRef & "$B$6+" & bankRef & "I" & bankVolumeRow &
                        "*" & settingRef & "$B$7+" & bankRef & "K" & bankVolumeRow & "*" & settingRef &
                        "$B$8+" & bankRef & "P" & bankVolumeRow & "*" & settingRef & "$B$9"
                    ' Fill need in natural volume is column E divided by the compacted-per-natural
                    ' ratio in B4; 90 / 0.9 = 100.
                    volumeSheet.Cells(volumeRow, 6).Formula = "=" & bankRef & "E" & bankVolumeRow & "/" & settingRef & "$B$4"
                    ' In-place use is the smaller of cut and fill need; the remainder becomes
                    ' supply (H) or shortage (I). Cut 100 and fill 80 give G 80, H 20, I 0.
                    volumeSheet.Cells(volumeRow, 7).Formula = "=MIN(E" & volumeRow & ",F" & volumeRow & ")"
                    volumeSheet.Cells(volumeRow, 8).Formula = "=MAX(0,E" & volumeRow & "-F" & volumeRow & ")"
                    volumeSheet.Cells(volumeRow, 9).Formula = "=MAX(0,F" & volumeRow & "-E" & volumeRow & ")"
                    ' Running total of cut minus fill. It adds the previous row's J only when that
                    ' row belongs to the same side, so each side's mass curve starts from zero.
                    volumeSheet.Cells(volumeRow, 10).Formula = "=E" & volumeRow & "-F" & volumeRow &
                        If(volumeRow > 2 AndAlso Convert.ToString(volumeSheet.Cells(volumeRow - 1, 1).Value2) = side.Key, "+J" & (volumeRow - 1), "")
                    ' The excluded amount is the sum of F through K plus P on the volume row,
                    ' minus the usable cut in E.
                    volumeSheet.Cells(volumeRow, 11).Formula = "=SUM(" & bankRef & "F" & bankVolumeRow & ":K" & bankVolumeRow & ")+" &
                        bankRef & "P" & bankVolumeRow & "-E" & volumeRow
                    volumeRow += 1 : bankVolumeRow += 1
                Next
            Next
            Trace.WriteLine("Volume formulas written")
            Dim movement = AddSheet(output, "토공유동")
            Header(movement, {"좌·우안", "구분", "출발 구간", "도착 구간", "자연체적(m³)", "예상 거리(m)", "운반량×거리(m³·m)", "검토 사항"})
            Dim moveRow = 2
            ' Movements are written as plain values from the model; the 구분 text must match the
            ' SUMIF criteria in the check sheet.
            For Each item In result.Movements
                movement.Cells(moveRow, 1).Value2 = item.Side : movement.Cells(moveRow, 2).Value2 = item.Kind
                movement.Cells(moveRow, 3).Value2 = item.FromStation : movement.Cells(moveRow, 4).Value2 = item.ToStation
                movement.Cells(moveRow, 5).Value2 = item.Quantity
                ' Only longitudinal moves have a distance, so haul volume × distance is written
                ' just for them.
                If item.Kind = "종방향 이동" Then
                    movement.Cells(moveRow, 6).Value2 = item.Distance
                    movement.Cells(moveRow, 7).Formula = "=E" & moveRow & "*F" & moveRow
                End If
                movement.Cells(moveRow, 8).Value2 = If(item.Kind = "종방향 이동", "구간 중심 기준. 실제 운반경로 확인", "반입·반출 위치 및 거리 확인")
                moveRow += 1
            Next
            Dim check = AddSheet(output, "계산검토")
            Header(check, {"검토항목", "계산값", "판정"})
            ' Cut balance: total usable cut minus in-place use, longitudinal moves and surplus
            ' (잔토) must net to zero.
            check("A2").Value2 = "사용가능 절토 - 구간내 사용 - 이동 - 잔토"
            check("B2").Formula = "=SUM(Mass!E2:E" & (volumeRow - 1) & ")-SUM(Mass!G2:G" & (volumeRow - 1) & ")" &
                "-SUMIF('토공유동'!B:B,""종방향 이동"",'토공유동'!E:E)-SUMIF('토공유동'!B:B,""잔토"",'토공유동'!E:E)"
            ' Fill balance: total fill need minus in-place use, longitudinal moves and shortage
            ' (부족토) must net to zero.
            check("A3").Value2 = "성토 필요 - 구간내 사용 - 이동 - 부족토"
            check("B3").Formula = "=SUM(Mass!F2:F" & (volumeRow - 1) & ")-SUM(Mass!G2:G" & (volumeRow - 1) & ")" &
                "-SUMIF('토공유동'!B:B,""종방향 이동"",'토공유동'!E:E)-SUMIF('토공유동'!B:B,""부족토"",'토공유동'!E:E)"
            ' The 1e-6 tolerance absorbs floating-point rounding between the formula sums and the
            ' model's values.
            check("C2").Formula = "=IF(ABS(B2)<0.000001,""일치"",""재계산 필요"")"
            check("C3").Formula = "=IF(ABS(B3)<0.000001,""일치"",""재계산 필요"")"
            check("A5").Value2 = "빈칸 처리" : check("B5").Value2 = If(cfg.BlankAsZero, "사용자 승인으로 0 적용", "빈칸 없음")
            check("A6").Value2 = "산출기준" : check("B6").Value2 = "측점순 평균단면법 / 양안 독립 / 계산 중 반올림 없음"
            check("A7").Value2 = "토공유동 갱신" : check("B7").Value2 = "단면·설정 수정 후 토적표 작성 재실행 필수"
            check("A8").Value2 = "운반계획" : check("B8").Value2 = "근거리 우선 배분. 최적화·실제 횡운반거리 산정 아님"
            check.Columns(1).ColumnWidth = 56 : check.Columns(2).ColumnWidth = 65
            quantitySheet.Columns(11).ColumnWidth = 38 : movement.Columns(8).ColumnWidth = 48
            ' A summary table in M:O totals the takeoff rows for each work-item name, using SUMIF
            ' over the names in column E.
            quantitySheet("M1:O1").Value2 = New Object(,) {{"공종 합계", "수량", "단위"}}
            Dim sumRow = 2
            For c = 5 To 25
                If c = 23 Then Continue For
                quantitySheet.Cells(sumRow, 13).Value2 = CadQuantityTable.ColumnNames(c - 1)
                quantitySheet.Cells(sumRow, 14).Formula = "=SUMIF(E2:E" & (row - 1) & ",M" & sumRow & ",I2:I" & (row - 1) & ")"
                quantitySheet.Cells(sumRow, 15).Value2 = Unit(c) : sumRow += 1
            Next
            ' The snapshot is taken now, while the copied inputs still hold the values used in
            ' this calculation.
            AddSnapshot(output, check)
            ' J1 here and A1 on the chart sheet mirror the snapshot verdict in 계산검토!C10.
            movement("J1").Formula = "='계산검토'!C10" : movement("J1").Font.Bold = True : movement.Columns(10).ColumnWidth = 48
            For Each item As Excel.Worksheet In output.Worksheets
                ' The number format applies to every sheet except those starting "토적(", which keep
                ' the template's own formats.
                If Not item.Name.StartsWith("토적(") Then item.UsedRange.NumberFormat = "0.00;-0.00;0.00"
            Next
            Trace.WriteLine("Creating charts")
            AddCharts(output, volumeSheet, result)
            ' This must follow AddCharts, which creates the 누가토량도 sheet.
            CType(output.Worksheets("누가토량도"), Excel.Worksheet)("A1").Formula = "='계산검토'!C10"
            Trace.WriteLine("Calculating workbook")
            ' Application.Calculate evaluates all newly written formulas, so B2 and B3 hold
            ' current results even when calculation is set to manual.
            app.Calculate()
            ' A nonzero balance means the worksheet formulas and the model's movement list
            ' disagree; throwing sends control to Catch, which closes the output.
            If Math.Abs(CDbl(check("B2").Value2)) > 0.000001 OrElse Math.Abs(CDbl(check("B3").Value2)) > 0.000001 Then Throw New InvalidOperationException("토량 수지 검증에 실패했습니다.")
            check.Activate() : Return output
        Catch
            If output IsNot Nothing Then output.Close(False)
            Throw
        Finally
            app.EnableEvents = enabled : app.ScreenUpdating = updating
        End Try
    End Function

    ''' <summary>
    ''' Columns L–O, Q–S and Y report m²; every other column reports m³.
    ''' </summary>
    Private Shared Function Unit(c As Integer) As String
        If New Integer() {12, 13, 14, 15, 17, 18, 19, 25}.Contains(c) Then Return "m²"
        Return "m³"
    End Function

    ''' <summary>
    ''' Print setup for a cross-section or volume sheet: A1:Z through the last station row, rows 1–2
    ''' repeated, A3 landscape, one page wide.
    ''' </summary>
    Private Shared Sub FitTemplate(s As Excel.Worksheet, last As Integer)
        s.PageSetup.PrintArea = "$A$1:$Z$" & last : s.PageSetup.PrintTitleRows = "$1:$2"
        s.PageSetup.PaperSize = Excel.XlPaperSize.xlPaperA3 : s.PageSetup.Orientation = Excel.XlPageOrientation.xlLandscape
        s.PageSetup.Zoom = False : s.PageSetup.FitToPagesWide = 1 : s.PageSetup.FitToPagesTall = False
    End Sub

    ''' <summary>
    ''' From row 20 of the check sheet, records every cell of each cross-section sheet's A3:Y block
    ''' and of settings B2:B12 as it was at calculation time, next to a live formula for its current
    ''' value. Column E holds 1 for each changed cell. C10 reports a change when the flags sum above
    ''' zero or the sum errors.
    ''' </summary>
    Private Shared Sub AddSnapshot(book As Excel.Workbook, check As Excel.Worksheet)
        check("A10").Value2 = "입력 변경 검사"
        check("A19:E19").Value2 = New Object(,) {{"계산 시 입력 위치", "계산 시 값", "현재 값", "설명", "변경 여부"}}
        Dim row = 20
        For Each item As Excel.Worksheet In book.Worksheets
            Dim range As Excel.Range = Nothing
            If item.Name.StartsWith("토적(단면적)") Then
                Dim last = item.Cells(item.Rows.Count, 1).End(Excel.XlDirection.xlUp).Row
                range = item.Range("A3:Y" & last)
            ElseIf item.Name = "산출설정" Then
                range = item.Range("B2:B12")
            End If
            If range Is Nothing Then Continue For
            ' Both ranges span more than one cell, so Value2 is a 1-based 2D array; that is why
            ' the loops index from 1.
            Dim expected = CType(range.Value2, Array)
            For rowIndex = 1 To range.Rows.Count
                For columnIndex = 1 To range.Columns.Count
                    Dim cellAddress = CType(item.Cells(range.Row + rowIndex - 1, range.Column + columnIndex - 1), Excel.Range).Address(False, False)
                    Dim formulaRef = "'" & item.Name & "'!" & cellAddress
                    Dim expectedValue = expected.GetValue(rowIndex, columnIndex)
                    check.Cells(row, 1).Value2 = formulaRef
                    check.Cells(row, 2).Value2 = expectedValue
                    ' The ISBLANK wrapper shows an empty cell as "" rather than 0.
                    check.Cells(row, 3).Formula = "=IF(ISBLANK(" & formulaRef & "),""""," & formulaRef & ")"
                    ' A cell that was blank at snapshot time counts as changed once it is filled.
                    ' A filled cell counts as changed if it becomes blank or its value differs
                    ' from column B.
                    check.Cells(row, 5).Formula = If(expectedValue Is Nothing, "=IF(ISBLANK(" & formulaRef & "),0,1)",
                        "=IF(ISBLANK(" & formulaRef & "),1,IF(" & formulaRef & "=B" & row & ",0,1))")
                    row += 1
                Next
            Next
            ' Also compares the number of station rows with a COUNTA of column A from row 3 down,
            ' catching rows added below the recorded block.
            If item.Name.StartsWith("토적(단면적)") Then
                check.Cells(row, 1).Value2 = item.Name & " 측점 행 개수"
                check.Cells(row, 2).Value2 = range.Rows.Count
                check.Cells(row, 3).Formula = "=COUNTA('" & item.Name & "'!A3:A1048576)"
                check.Cells(row, 5).Formula = "=IF(B" & row & "=C" & row & ",0,1)"
                row += 1
            End If
        Next
        ' IFERROR makes an error anywhere in the flags, such as #REF! from a deleted referenced
        ' sheet, count as a change.
        check("C10").Formula = "=IF(IFERROR(SUM(E20:E" & (row - 1) & "),1)=0,""현재 입력과 일치"",""입력 변경: 토적표 작성 재실행"")"
        check("C10").Font.Bold = True : check.Columns(3).ColumnWidth = 44
    End Sub

    ''' <summary>
    ''' Adds the 누가토량도 sheet with one scatter-line chart per side, stacked 340 points apart. The
    ''' first point is the side's first start chainage at zero, then each segment's end chainage
    ''' with the model's cumulative value. The charts hold fixed numbers and do not follow later
    ''' edits.
    ''' </summary>
    Private Shared Sub AddCharts(book As Excel.Workbook, mass As Excel.Worksheet, result As EarthworkModel.Result)
        Dim chart = AddSheet(book, "누가토량도")
        Dim row = 2, top = 15
        For Each side In result.Segments.GroupBy(Function(s) s.Side)
            Dim item = CType(chart.ChartObjects.Add(15, top, 850, 320), Excel.ChartObject)
            item.Chart.ChartType = Excel.XlChartType.xlXYScatterLinesNoMarkers
            item.Chart.HasTitle = True : item.Chart.ChartTitle.Text = (If(side.Key = "", "본선", side.Key)) & " 누가토량도(자연 m³)"
            Dim series = CType(item.Chart.SeriesCollection.NewSeries(), Excel.Series)
            ' The arrays are sized Count + 1 for the extra starting point at zero; 5 segments give
            ' 6 points.
            Dim xValues(side.Count) As Object, yValues(side.Count) As Object
            xValues(0) = side.First().StartChain : yValues(0) = 0
            Dim index = 1
            For Each x In side
                xValues(index) = x.EndChain : yValues(index) = x.Cumulative : index += 1
            Next
            series.XValues = xValues : series.Values = yValues
            series.Name = If(side.Key = "", "본선", side.Key) : top += 340
            row += side.Count
        Next
        chart("A1").Value2 = "입력·설정 변경 후 토적표 작성을 다시 실행하여 도표와 이동계획을 갱신하세요."
    End Sub

    ''' <summary>
    ''' Entry point: picks the source workbook, seeds a settings sheet if it lacks one, and
    ''' otherwise confirms with the user and calls Generate. Any exception ends up as a warning
    ''' message box.
    ''' </summary>
    Friend Shared Sub Run(app As Excel.Application, Optional supplied As Excel.Workbook = Nothing)
        Try
            Dim source As Excel.Workbook = supplied
            Using dialog As New OpenFileDialog()
                dialog.Title = "토적표를 계산할 엑셀 파일 선택" : dialog.Filter = "Excel|*.xlsx;*.xlsm;*.xls"
                Dim active As Excel.Workbook = app.ActiveWorkbook
                ' With no workbook supplied, the active workbook is used when any of its sheet
                ' names starts with "토적(단면적)"; the file dialog is shown only otherwise.
                If source Is Nothing AndAlso active IsNot Nothing Then
                    ' 활성 문서가 실제 토적표 작성 파일이면 선택 대화상자를 생략한다.
                    For Each item As Excel.Worksheet In active.Worksheets
                        If item.Name.StartsWith("토적(단면적)") Then source = active
                    Next
                End If
                If source Is Nothing Then
                    If dialog.ShowDialog() <> DialogResult.OK Then Return
                    source = OpenSource(app, dialog.FileName)
                End If
            End Using
            Dim hasSettings = False
            For Each item As Excel.Worksheet In source.Worksheets
                If item.Name = "산출설정" Then hasSettings = True
            Next
            ' Without a settings sheet, nothing is calculated. The cross-section sheets are copied
            ' into a new workbook with default settings, and the user is asked to review them and
            ' run again.
            If Not hasSettings Then
                Dim newBook As Excel.Workbook = Nothing
                For Each item As Excel.Worksheet In source.Worksheets
                    If item.Name.StartsWith("토적(단면적)") Then
                        If newBook Is Nothing Then
                            item.Copy() : newBook = app.ActiveWorkbook
                        Else
                            item.Copy(After:=newBook.Worksheets(newBook.Worksheets.Count))
                        End If
                    End If
                Next
                If newBook Is Nothing Then Throw New InvalidOperationException("토적(단면적) 시트가 없습니다.")
                WriteSettings(newBook, New EarthworkModel.Settings())
                CType(newBook.Worksheets("산출설정"), Excel.Worksheet).Activate()
                MessageBox.Show("제공 양식을 복사했습니다. 산출설정의 간격·두께·환산계수와 빈 수량 처리를 확인한 뒤 토적표 작성을 다시 실행하세요.", "토적표 작성") : Return
            End If
            Dim cfg = ReadSettings(source)
            If MessageBox.Show("[" & source.Name & "]의 단면 자료와 산출설정으로 새 통합문서에 계산합니다." & vbCrLf &
                "좌·우안 독립 / 토공유동은 구간 중심 거리 기준 검토용입니다.", "토적표 작성", MessageBoxButtons.OKCancel) <> DialogResult.OK Then Return
            ' Generate leaves its new workbook open for the user to check and save; the source is
            ' not saved here.
            Generate(app, source, cfg)
            MessageBox.Show("수량산출서·토적(체적)·Mass·토공유동·누가토량도를 작성하고 토량 수지를 확인했습니다." & vbCrLf &
                "계산검토 및 운반경로를 확인한 후 새 파일로 저장하세요.", "토적표 작성")
        Catch ex As Exception
            MessageBox.Show(ex.Message, "토적표 작성", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an already open workbook with the same full path (case-insensitive). A different
    ''' open workbook with the same file name is refused, because Excel cannot hold two open
    ''' workbooks with one name.
    ''' </summary>
    Friend Shared Function OpenSource(app As Excel.Application, filename As String) As Excel.Workbook
        Dim full = Path.GetFullPath(filename)
        For Each item As Excel.Workbook In app.Workbooks
            If String.Equals(item.FullName, full, StringComparison.OrdinalIgnoreCase) Then Return item
            If String.Equals(item.Name, Path.GetFileName(full), StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("같은 이름의 통합문서가 이미 열려 있습니다. 해당 문서를 활성화하여 TelraVik 토적표 작성을 실행하거나, 저장 후 닫고 다시 선택하세요.")
            End If
        Next
        ' AutomationSecurity is reached late-bound through Object; 3 forces macros off while the
        ' file opens, and Finally restores the user's previous setting even if Open fails.
        Dim lateApp As Object = app
        Dim security = lateApp.AutomationSecurity
        Try
            lateApp.AutomationSecurity = 3 ' msoAutomationSecurityForceDisable
            Return app.Workbooks.Open(full, UpdateLinks:=0, [ReadOnly]:=True)
        Finally
            lateApp.AutomationSecurity = security
        End Try
    End Function
End Class
