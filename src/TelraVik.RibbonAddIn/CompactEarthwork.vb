' Keeps an earthwork quantity sheet in a compact A:W layout, with three extra area columns beside
' it in AA:AC, and fills it from CAD sections. The sheet is either built new from the embedded
' template or merged into an existing sheet. Matrix folds the wider CadQuantityTable.Matrix rows
' into this layout, and ToLegacy unfolds a compact sheet back into the 25-column layout that the
' Mass macro reads. Generate chains ToLegacy, the macro and CompactResult, which folds the macro's
' result sheets back into the compact layout using the template's headers and formats. Station
' cells A (number), B ("+") and C (offset) combine as A × interval + C, and ValidateInput enforces
' that rule before any conversion or merge.
Option Explicit On
Imports System.Globalization
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Friend NotInheritable Class CompactEarthwork

    ''' <summary>
    ''' True only when the G1 and W1 headers, after passing through CadQuantityTable.Key, equal the
    ''' two fixed header texts; Run uses this to choose between the compact path and handing the
    ''' sheet straight to the Mass macro.
    ''' </summary>
    Friend Shared Function IsCompact(s As Excel.Worksheet) As Boolean
        Return CadQuantityTable.Key(Convert.ToString(s.Range("G1").Value2)) = "표토제거" AndAlso
            CadQuantityTable.Key(Convert.ToString(s.Range("W1").Value2)) = "비고"
    End Function

    ''' <summary>
    ''' The embedded template is written to a uniquely named temp file because Workbooks.Open needs
    ''' a path. Excel holds the open file, so CloseTemplate deletes it once it is closed; a failed
    ''' open deletes it at once.
    ''' </summary>
    Private Shared Function OpenTemplate(app As Excel.Application) As Excel.Workbook
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "WS-Compact-" & Guid.NewGuid().ToString("N") & ".xlsx")
        Using input = GetType(CompactEarthwork).Assembly.GetManifestResourceStream("AdditionalIntegrated.e001.xlsx")
            Using output = IO.File.Create(path)
                input.CopyTo(output)
            End Using
        End Using
        Try
            Return app.Workbooks.Open(path, UpdateLinks:=0, ReadOnly:=True)
        Catch
            Try : IO.File.Delete(path) : Catch : End Try
            Throw
        End Try
    End Function

    ''' <summary>A failed delete is ignored so it cannot fail the work already done.</summary>
    Private Shared Sub CloseTemplate(template As Excel.Workbook)
        ' FullName is read before Close because the closed workbook can no longer be asked for it.
        Dim path = template.FullName
        template.Close(False)
        Try : IO.File.Delete(path) : Catch : End Try
    End Sub

    ''' <summary>
    ''' Prints A:W down to the last row and repeats rows 1 and 2 on every page. Zoom must be False
    ''' for FitToPagesWide to apply, and FitToPagesTall = False lets the height run over as many
    ''' pages as needed.
    ''' </summary>
    Private Shared Sub Fit(s As Excel.Worksheet, last As Integer)
        s.PageSetup.PrintArea = "$A$1:$W$" & last
        s.PageSetup.PrintTitleRows = "$1:$2"
        s.PageSetup.PaperSize = Excel.XlPaperSize.xlPaperA4
        s.PageSetup.Orientation = Excel.XlPageOrientation.xlLandscape
        s.PageSetup.Zoom = False
        s.PageSetup.FitToPagesWide = 1
        s.PageSetup.FitToPagesTall = False
    End Sub

    Private Shared Sub InputHeaders(s As Excel.Worksheet)
        ' The parenthesised unit in each row-2 header from E to V is replaced: the listed columns
        ' get (m) and all others get (㎡). For example, column 5 (E) becomes (㎡) and column 7 (G)
        ' becomes (m). A header without parentheses stays unchanged.
        For i = 5 To 22
            Dim area = Not {7, 8, 9, 10, 11, 12, 14, 15, 16, 20, 22}.Contains(i)
            Dim head = Convert.ToString(s.Cells(2, i).Value2)
            s.Cells(2, i).Value2 = Text.RegularExpressions.Regex.Replace(head, "\([^)]*\)", If(area, "(㎡)", "(m)"))
        Next
        ' Labels and units for the AA:AC area columns, and the AE1 label for the interval stored
        ' in AF1. The fill covers the fixed block AA3:AC200 whatever the row count.
        s.Range("AA1:AC1").Value2 = New Object(,) {{"토사 DT 단면적", "리핑암 단면적", "발파암 단면적"}}
        s.Range("AA2:AC2").Value2 = New Object(,) {{"㎡", "㎡", "㎡"}}
        s.Columns("AA:AC").ColumnWidth = 18
        s.Range("AE1").Value2 = "측점 간격(m)"
        s.Range("AA1:AC2").Font.Bold = True
        s.Range("AA3:AC200").Interior.Color = 10092543
        s.PageSetup.CenterHeader = "토적표(단면적)"
    End Sub

    ''' <summary>
    ''' CadQuantityTable.Matrix must give at least 25 columns. A:E are copied as they are. F gets
    ''' base 5 + base 6, and stays empty when both are Nothing. Base 7 and 8 are dropped, and base
    ''' 9..24 shift left by three into G:V. Column W is never filled here. Example: base 5 = 12 and
    ''' base 6 = 3 give F = 15.
    ''' </summary>
    Friend Shared Function Matrix(rows As List(Of CadQuantityTable.Section), interval As Double) As Object(,)
        Dim base = CadQuantityTable.Matrix(rows, interval)
        Dim result(rows.Count - 1, 22) As Object
        For row = 0 To rows.Count - 1
            For col = 0 To 4
                result(row, col) = base(row, col)
            Next
            If base(row, 5) IsNot Nothing OrElse base(row, 6) IsNot Nothing Then
                result(row, 5) = Number(base(row, 5)) + Number(base(row, 6))
            End If
            For col = 9 To 24
                result(row, col - 3) = base(row, col)
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Nothing and empty text count as 0. Anything that does not parse in the invariant culture
    ''' (thousands separators allowed), or is negative, NaN or infinite, throws. Callers therefore
    ''' also use this purely as a validator.
    ''' </summary>
    Private Shared Function Number(v As Object) As Double
        If v Is Nothing OrElse Convert.ToString(v) = "" Then Return 0
        Dim value As Double
        If Not Double.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, value) OrElse
            value < 0 OrElse Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New InvalidOperationException("수량에는 0 이상의 숫자를 입력하세요.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Rows start..last take the formats of row 3, AA:AC take base columns 6..8, then the headers
    ''' are rewritten and the interval is stored in AF1. All sections must share one Side and none
    ''' may be in the 호안 group; both checks throw before anything is written.
    ''' </summary>
    Friend Shared Sub WriteInput(s As Excel.Worksheet, rows As List(Of CadQuantityTable.Section), interval As Double, start As Integer)
        Dim clean = CadQuantityTable.Ordered(rows, interval)
        If clean.Select(Function(x) x.Side).Distinct().Count() <> 1 Then Throw New InvalidOperationException("좌·우안은 별도 토적표에 작성하세요.")
        If clean.Any(Function(x) x.StructureGroup = "호안") Then
            Throw New InvalidOperationException("선택한 CAD는 측구 대신 호안 터파기·되메우기를 사용하는 형식입니다. 측구 열에 합치지 않으므로 측구 형식 수량표를 선택하세요.")
        End If
        Dim output = Matrix(clean, interval)
        Dim last = start + clean.Count - 1
        ' When appending below existing rows, the first new row's distance is measured from the
        ' station above. Example: at interval 20, a previous row with A=5 and C=10 gives 110, so a
        ' first new chainage of 130 yields D=20, while 110 or less throws.
        If start > 3 Then
            Dim previous = Number(s.Cells(start - 1, 1).Value2) * interval + Number(s.Cells(start - 1, 3).Value2)
            If clean(0).Chainage(interval) <= previous Then Throw New InvalidOperationException("기존 마지막 측점보다 뒤의 측점만 추가하세요.")
            output(0, 3) = clean(0).Chainage(interval) - previous
        End If
        ' Row 3 is the format pattern. Copy mode is reset afterwards so Excel leaves the copy
        ' selection.
        s.Range("A3:W3").Copy()
        s.Range("A" & start & ":W" & last).PasteSpecial(Excel.XlPasteType.xlPasteFormats)
        s.Application.CutCopyMode = CType(0, Excel.XlCutCopyMode)
        s.Range("A" & start & ":W" & last).Value2 = output
        ' Base columns 6..8 are kept here as well as folded into F, so ToLegacy can subtract AA
        ' back out of F.
        Dim base = CadQuantityTable.Matrix(clean, interval)
        Dim area(clean.Count - 1, 2) As Object
        For row = 0 To clean.Count - 1 : For col = 0 To 2 : area(row, col) = base(row, col + 6) : Next : Next
        s.Range("AA" & start & ":AC" & last).Value2 = area
        InputHeaders(s)
        s.Range("AF1").Value2 = interval
        Fit(s, last)
    End Sub

    ''' <summary>
    ''' Worksheet.Copy without arguments creates a new workbook, which becomes the active one. At
    ''' least rows 3..17 are cleared before writing. If any step fails, that new workbook is closed
    ''' unsaved, and the template is closed in every case.
    ''' </summary>
    Friend Shared Function NewFromCad(app As Excel.Application, rows As List(Of CadQuantityTable.Section), items As List(Of CadQuantityTable.TextItem), interval As Double) As Excel.Workbook
        Dim template = OpenTemplate(app)
        Dim work As Excel.Workbook = Nothing
        Try
            CType(template.Worksheets("토적(단면적)"), Excel.Worksheet).Copy()
            work = app.ActiveWorkbook
            Dim sheet = CType(work.Worksheets(1), Excel.Worksheet)
            sheet.Name = "토적(단면적)"
            sheet.Range("A3:W" & Math.Max(17, rows.Count + 2)).ClearContents()
            WriteInput(sheet, rows, interval, 3)
            EarthworkWorkbook.WriteExtras(work, rows)
            sheet.Activate()
            Return work
        Catch
            If work IsNot Nothing Then work.Close(False)
            Throw
        Finally
            CloseTemplate(template)
        End Try
    End Function

    ''' <summary>
    ''' Accepts the area sheet, whose stations are merged, or an empty volume sheet, which is
    ''' duplicated into a new area sheet. It throws for a protected sheet, a volume sheet with
    ''' values in E3:V, an area sheet already present beside the volume sheet, or any other sheet.
    ''' </summary>
    Friend Shared Sub Append(s As Excel.Worksheet, rows As List(Of CadQuantityTable.Section), items As List(Of CadQuantityTable.TextItem), interval As Double)
        If s.ProtectContents Then Throw New InvalidOperationException("보호된 시트에는 입력할 수 없습니다.")
        Dim book = CType(s.Parent, Excel.Workbook)
        If s.Name = "토적(체적)" Then
            If s.Application.WorksheetFunction.CountA(s.Range("E3:V" & Math.Max(17, s.UsedRange.Rows.Count))) > 0 Then
                Throw New InvalidOperationException("계산된 체적에는 단면적을 덮어쓸 수 없습니다. 토적(단면적) 시트를 선택하세요.")
            End If
            If book.Worksheets.Cast(Of Excel.Worksheet)().Any(Function(x) x.Name = "토적(단면적)") Then
                Throw New InvalidOperationException("이미 있는 토적(단면적) 시트를 선택하세요.")
            End If
            ' Copy(s) places the duplicate before s and activates it, so ActiveSheet is the new
            ' sheet. If filling it fails, it is deleted with alerts off so no prompt appears, and
            ' the error is rethrown.
            s.Copy(s)
            s = CType(book.ActiveSheet, Excel.Worksheet)
            s.Name = "토적(단면적)"
            Try
                s.Range("A3:W" & Math.Max(17, rows.Count + 2)).ClearContents()
                WriteInput(s, rows, interval, 3)
            Catch
                Dim old = s.Application.DisplayAlerts
                Try
                    s.Application.DisplayAlerts = False
                    s.Delete()
                Finally
                    s.Application.DisplayAlerts = old
                End Try
                Throw
            End Try
        ElseIf s.Name = "토적(단면적)" Then
            Dim skipped = MergeStations(s, rows, interval)
            If skipped > 0 Then MessageBox.Show("기존 계산식 " & skipped & "개는 덮어쓰지 않고 유지했습니다.", "CAD 수량표 가져오기")
        Else
            Throw New InvalidOperationException("토적(단면적) 또는 비어 있는 토적(체적)을 선택하세요.")
        End If
        EarthworkWorkbook.WriteExtras(book, rows)
        s.Activate()
    End Sub

    ''' <summary>
    ''' Returns how many values were not written because their target cell holds a formula. Existing
    ''' stations are matched by chainage rounded to 8 decimals, so floating noise does not create
    ''' duplicates. Unmatched stations get a new row at their sorted position. The sheet is
    ''' validated before and after, and any failure removes the inserted rows and restores the
    ''' original formulas.
    ''' </summary>
    Friend Shared Function MergeStations(s As Excel.Worksheet, rows As List(Of CadQuantityTable.Section), interval As Double) As Integer
        Dim clean = CadQuantityTable.Ordered(rows, interval)
        Dim last = LastStation(s)
        ValidateInput(s, last, interval)
        If s.ProtectContents Then Throw New InvalidOperationException("보호된 시트에는 입력할 수 없습니다.")
        If clean.Select(Function(x) x.Side).Distinct().Count() <> 1 Then Throw New InvalidOperationException("좌·우안은 별도 표로 가져오세요.")
        If clean.Any(Function(x) x.StructureGroup = "호안") Then Throw New InvalidOperationException("호안 전용 수량은 측구 열에 입력할 수 없습니다.")
        Dim output = Matrix(clean, interval)
        Dim basic = CadQuantityTable.Matrix(clean, interval)
        ' Add cannot meet a duplicate here, because ValidateInput has already required strictly
        ' increasing chainages.
        Dim rowByChainage As New Dictionary(Of Double, Integer)
        For row = 3 To last
            rowByChainage.Add(Math.Round(Number(s.Cells(row, 1).Value2) * interval + Number(s.Cells(row, 3).Value2), 8), row)
        Next
        ' Snapshot of A3:AC for rollback, taken before any row is inserted.
        Dim old = s.Range("A3:AC" & last).Formula
        Dim inserted As New List(Of Integer)
        Dim formulaSkipped = 0
        Dim events = s.Application.EnableEvents
        Try
            s.Application.EnableEvents = False
            For i = 0 To clean.Count - 1
                Dim chainage = Math.Round(clean(i).Chainage(interval), 8)
                Dim target As Integer
                If rowByChainage.ContainsKey(chainage) Then
                    target = rowByChainage(chainage)
                Else
                    target = 3
                    ' Finds the first row whose chainage is not below the new one. If none is
                    ' found, target becomes last + 1 and the row goes at the end.
                    Do While target <= last AndAlso Number(s.Cells(target, 1).Value2) * interval + Number(s.Cells(target, 3).Value2) < chainage : target += 1 : Loop
                    s.Rows(target).Insert(Excel.XlInsertShiftDirection.xlShiftDown)
                    inserted.Add(target)
                    ' Formulas come from the row above, or from row 4 (the old row 3) when
                    ' inserting at the top. Every non-formula cell is then cleared, so only
                    ' formulas carry over.
                    Dim template = If(target = 3, 4, target - 1)
                    s.Range("A" & template & ":AC" & template).Copy(s.Range("A" & target))
                    s.Rows(target).RowHeight = s.Rows(template).RowHeight
                    For col = 1 To 29
                        Dim cell = CType(s.Cells(target, col), Excel.Range)
                        If Not CBool(cell.HasFormula) Then cell.ClearContents()
                    Next
                    ' Rows at or below the insertion point moved down by one, so their entries
                    ' shift before the new station is added.
                    For Each distance In rowByChainage.Keys.ToList()
                        If rowByChainage(distance) >= target Then rowByChainage(distance) += 1
                    Next
                    rowByChainage.Add(chainage, target)
                    last += 1
                    s.Cells(target, 1).Value2 = clean(i).Number
                    s.Cells(target, 2).Value2 = "+"
                    s.Cells(target, 3).Value2 = clean(i).Offset
                    ' Example: at interval 20, a row with A=3, C=5 under A=2, C=10 gets
                    ' (3-2)*20+5-10 = 15.
                    s.Cells(target, 4).Formula = If(
                        target = 3, "=0",
                        "=(A" & target & "-A" & (target - 1) & ")*" & interval.ToString(CultureInfo.InvariantCulture) &
                        "+C" & target & "-C" & (target - 1))
                End If
                ' output index col-1 covers E..V, and basic indices 6..8 cover AA..AC. Nothing
                ' values are skipped, and formula cells are counted instead of overwritten.
                For col = 5 To 22
                    Dim cell = CType(s.Cells(target, col), Excel.Range), value = output(i, col - 1)
                    If value Is Nothing Then Continue For
                    If CBool(cell.HasFormula) Then formulaSkipped += 1 Else cell.Value2 = value
                Next
                For col = 27 To 29
                    Dim cell = CType(s.Cells(target, col), Excel.Range), value = basic(i, col - 21)
                    If value Is Nothing Then Continue For
                    If CBool(cell.HasFormula) Then formulaSkipped += 1 Else cell.Value2 = value
                Next
            Next
            ' Plain-value distances are recomputed on every row, since inserts change which row
            ' sits above.
            For row = 3 To last
                Dim cell = CType(s.Cells(row, 4), Excel.Range)
                If CBool(cell.HasFormula) Then Continue For
                cell.Value2 = If(row = 3, 0, (Number(s.Cells(row, 1).Value2) - Number(s.Cells(row - 1, 1).Value2)) * interval +
                    Number(s.Cells(row, 3).Value2) - Number(s.Cells(row - 1, 3).Value2))
            Next
            s.Calculate()
            ' A formula distance that no longer matches the station gap within 1e-6 is rewritten.
            ' Example: stations 1+0 and 3+0 at interval 20 show 40. After 2+0 is inserted between
            ' them, the shifted formula still spans both rows and still reads 40, while 20 is now
            ' expected.
            For row = 3 To last
                Dim cell = CType(s.Cells(row, 4), Excel.Range)
                Dim expected = If(row = 3, 0, (Number(s.Cells(row, 1).Value2) - Number(s.Cells(row - 1, 1).Value2)) * interval +
                    Number(s.Cells(row, 3).Value2) - Number(s.Cells(row - 1, 3).Value2))
                If CBool(cell.HasFormula) AndAlso Math.Abs(Number(cell.Value2) - expected) > 0.000001 Then
                    cell.Formula = If(row = 3, "=0", "=(A" & row & "-A" & (row - 1) & ")*" & interval.ToString(CultureInfo.InvariantCulture) &
                        "+C" & row & "-C" & (row - 1))
                End If
            Next
            s.Calculate()
            ValidateInput(s, last, interval)
            Fit(s, last)
            Return formulaSkipped
        Catch
            ' Inserted rows are deleted highest first so the lower row numbers stay valid. last
            ' minus the insert count is the original last row, which matches the snapshot's size.
            For Each row In inserted.OrderByDescending(Function(x) x) : s.Rows(row).Delete() : Next
            s.Range("A3:AC" & (last - inserted.Count)).Formula = old
            Throw
        Finally
            s.Application.EnableEvents = events
            s.Application.CutCopyMode = CType(0, Excel.XlCutCopyMode)
        End Try
    End Function

    ''' <summary>
    ''' The last non-empty cell in column A, searched upward from the bottom of the sheet; this may
    ''' be a total row, which CompactResult checks for.
    ''' </summary>
    Private Shared Function LastStation(s As Excel.Worksheet) As Integer
        Return CInt(s.Cells(s.Rows.Count, 1).End(Excel.XlDirection.xlUp).Row)
    End Function

    ''' <summary>
    ''' Example: at interval 20, stations 0+0, 0+15 and 1+5 give chainages 0, 15 and 25, so D must
    ''' read 0, 15 and 10. An offset of 20 is rejected, as is any A that is not a whole number.
    ''' </summary>
    Private Shared Sub ValidateInput(s As Excel.Worksheet, last As Integer, interval As Double)
        If last < 3 OrElse last > 20000 OrElse interval <= 0 Then Throw New InvalidOperationException("측점과 간격을 확인하세요.")
        Dim previous As Double = -1
        For row = 3 To last
            Dim a = s.Cells(row, 1).Value2, c = s.Cells(row, 3).Value2
            If a Is Nothing OrElse c Is Nothing OrElse Convert.ToString(s.Cells(row, 2).Value2) <> "+" Then
                Throw New InvalidOperationException(row & "행 측점이 누락되었습니다.")
            End If
            Dim chainage = Number(a) * interval + Number(c)
            If Number(a) <> Math.Floor(Number(a)) OrElse Number(c) >= interval OrElse chainage <= previous Then
                Throw New InvalidOperationException(row & "행 측점 중복·역순·추가거리를 확인하세요.")
            End If
            If s.Cells(row, 4).Value2 Is Nothing OrElse
                Math.Abs(Number(s.Cells(row, 4).Value2) - If(row = 3, 0, chainage - previous)) > 0.000001 Then
                Throw New InvalidOperationException(row & "행 거리와 측점 간격이 다릅니다.")
            End If
            For col = 5 To 22
                Call Number(s.Cells(row, col).Value2)
            Next
            For col = 27 To 29
                Call Number(s.Cells(row, col).Value2)
            Next
            ' AA is part of F, and ToLegacy writes F − AA, so this check keeps that result
            ' non-negative.
            If Number(s.Cells(row, 27).Value2) > Number(s.Cells(row, 6).Value2) Then
                Throw New InvalidOperationException(row & "행 토사 DT가 흙깎기 합계보다 큽니다.")
            End If
            previous = chainage
        Next
    End Sub

    ''' <summary>
    ''' F becomes F − AA, the AA:AC areas move to G:I, and G:V move to J:Y. Example: F = 15 with AA
    ''' = 3 gives F = 12 and G = 3, which undoes Matrix. Column W is not carried over.
    ''' </summary>
    Friend Shared Function ToLegacy(app As Excel.Application, source As Excel.Worksheet, interval As Double) As Excel.Workbook
        Dim last = LastStation(source)
        ValidateInput(source, last, interval)
        If last < 4 Then Throw New InvalidOperationException("측점이 2개 이상 필요합니다.")
        source.Copy()
        Dim book = app.ActiveWorkbook
        Dim legacy = CType(book.Worksheets(1), Excel.Worksheet)
        Dim output(last - 3, 24) As Object
        For row = 3 To last
            For col = 1 To 5 : output(row - 3, col - 1) = source.Cells(row, col).Value2 : Next
            output(row - 3, 5) = Number(source.Cells(row, 6).Value2) - Number(source.Cells(row, 27).Value2)
            For col = 6 To 8 : output(row - 3, col) = Number(source.Cells(row, col + 21).Value2) : Next
            For col = 9 To 24 : output(row - 3, col) = source.Cells(row, col - 2).Value2 : Next
        Next
        ' The copied sheet is unmerged and cleared, so only the written headers and values remain.
        legacy.Cells.UnMerge() : legacy.Cells.Clear() : legacy.Name = "토적(단면적)"
        legacy.Range("A1:Y1").Value2 = New Object(,) {{
            "측점", "", "", "거리", "흙쌓기", "흙깎기", "", "", "", "표토제거", "", "면고르기", "",
            "비탈면보호공", "", "층따기", "법면다짐", "벌목", "벌개재근", "측구", "", "", "호안길이", "사석부설", "필터매트"}}
        legacy.Range("A2:Y2").Value2 = New Object(,) {{
            "(NO.)", "", "", "(m)", "(㎡)", "토사DZ(㎡)", "토사DT(㎡)", "리핑암(㎡)", "발파암(㎡)", "답(m)",
            "답외(m)", "성토부(m)", "절토부(m)", "줄떼(m)", "거적떼(m)", "(㎡)", "(m)", "(m)", "(m)",
            "터파기(㎡)", "되메우기(㎡)", "둑쌓기(㎡)", "(m)", "(㎡)", "(m)"}}
        legacy.Range("A3:Y" & last).Value2 = output
        Return book
    End Function

    Friend Shared Sub CompactResult(book As Excel.Workbook)
        Dim template = OpenTemplate(book.Application)
        Try
            Dim master = CType(template.Worksheets("토적(단면적)"), Excel.Worksheet)
            For Each name In {"토적(단면적)", "토적(체적)"}
                Dim sheet = CType(book.Worksheets(name), Excel.Worksheet)
                Dim last = LastStation(sheet)
                Dim total = Convert.ToString(sheet.Cells(last, 1).Value2) = "전체 합계"
                Dim lastData = If(total, last - 1, last)
                Dim area(lastData - 3, 2) As Object
                For row = 3 To lastData
                    For col = 0 To 2 : area(row - 3, col) = sheet.Cells(row, col + 7).Value2 : Next
                    ' Example: F = 12 with G = 3 becomes F = 15, the same fold Matrix performs.
                    sheet.Cells(row, 6).Value2 = Number(sheet.Cells(row, 6).Value2) + Number(sheet.Cells(row, 7).Value2)
                Next
                sheet.Range("A1:Y2").UnMerge()
                sheet.Columns("G:I").Delete()
                master.Range("A1:W2").Copy(sheet.Range("A1"))
                master.Range("A3:W3").Copy()
                sheet.Range("A3:W" & last).PasteSpecial(Excel.XlPasteType.xlPasteFormats)
                For col = 1 To 23 : sheet.Columns(col).ColumnWidth = master.Columns(col).ColumnWidth : Next
                sheet.Rows("3:" & last).RowHeight = master.Rows(3).RowHeight
                sheet.Range("AA3:AC" & lastData).Value2 = area
                InputHeaders(sheet)
                ' The volume sheet has its units replaced column by column: (m) for column 20, (㎡)
                ' for the listed columns and (㎥) for the rest.
                If name = "토적(체적)" Then
                    master.Range("A1:W2").Copy(sheet.Range("A1"))
                    For col = 5 To 22
                        Dim unit = If(col = 20, "m", If({9, 10, 11, 12, 14, 15, 16, 22}.Contains(col), "㎡", "㎥"))
                        sheet.Cells(2, col).Value2 = Text.RegularExpressions.Regex.Replace(
                            Convert.ToString(sheet.Cells(2, col).Value2), "\([^)]*\)", "(" & unit & ")")
                    Next
                    sheet.Range("AA1:AC2").Value2 = New Object(,) {{"토사 DT", "리핑암", "발파암"}, {"㎥", "㎥", "㎥"}}
                    sheet.PageSetup.CenterHeader = "토적표(체적)"
                End If
                If total Then
                    ' ChrW(64 + col) gives D through V here, which works only because col stays
                    ' within single-letter columns.
                    For col = 4 To 22 : sheet.Cells(last, col).Formula = "=SUM(" & ChrW(64 + col) & "3:" & ChrW(64 + col) & lastData & ")" : Next
                    sheet.Range("A" & last & ":W" & last).Font.Bold = True
                End If
                Fit(sheet, last)
            Next
        Finally
            CloseTemplate(template)
        End Try
    End Sub

    ''' <summary>
    ''' When the active workbook has no area sheet, the user picks a file, which is opened through
    ''' EarthworkWorkbook.OpenSource. A non-compact sheet goes to the Mass macro unchanged.
    ''' Otherwise five comma-separated invariant numbers feed Generate. Any exception, including a
    ''' failed Double.Parse, ends in a message box.
    ''' </summary>
    Friend Shared Sub Run(app As Excel.Application)
        Try
            Dim book = app.ActiveWorkbook
            If book Is Nothing OrElse Not book.Worksheets.Cast(Of Excel.Worksheet)().Any(Function(s) s.Name = "토적(단면적)") Then
                Using dialog As New OpenFileDialog()
                    dialog.Title = "토적 단면적 입력파일 선택"
                    dialog.Filter = "Excel|*.xlsx;*.xlsm;*.xls"
                    If dialog.ShowDialog() <> DialogResult.OK Then Return
                    book = EarthworkWorkbook.OpenSource(app, dialog.FileName)
                End Using
            End If
            Dim source = CType(book.Worksheets("토적(단면적)"), Excel.Worksheet)
            If Not IsCompact(source) Then
                app.Run("'TelraVik.xlsm'!Mass")
                Return
            End If
            ' A cancelled InputBox returns "", which ends the run.
            Dim input = InputBox("측점 간격(m), 토량환산계수, 표토제거두께(m), 표토유용률, 층따기유용률", "토적표 계산 설정", "40,0.9,0.2,0.8,0.9")
            If input = "" Then Return
            Dim values = input.Split(","c)
            If values.Length <> 5 Then Throw New InvalidOperationException("설정값 다섯 개를 쉼표로 구분하세요.")
            Dim numbers = values.Select(Function(x) Double.Parse(x.Trim(), CultureInfo.InvariantCulture)).ToArray()
            Using dialog As New SaveFileDialog()
                dialog.Filter = "Excel|*.xlsx"
                dialog.FileName = "축제공_토적표_결과.xlsx"
                If dialog.ShowDialog() <> DialogResult.OK Then Return
                Generate(app, source, dialog.FileName, numbers(0), numbers(1), numbers(2), numbers(3), numbers(4))
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, "토적표 작성", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Refuses to overwrite an existing path. Everything else runs in a fresh temp folder: the
    ''' macro must return "OK" and leave result.xlsx open. That result is then compacted, given the
    ''' W notes and any 토공규준틀 sheet, and saved.
    ''' </summary>
    Friend Shared Sub Generate(app As Excel.Application, area As Excel.Worksheet, path As String, interval As Double, factor As Double, depth As Double, reuse As Double, bench As Double)
        If IO.File.Exists(path) Then Throw New InvalidOperationException("기존 파일을 보존하기 위해 다른 파일명을 지정하세요.")
        Dim work = IO.Path.Combine(IO.Path.GetTempPath(), "WS-Mass-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(work)
        Dim legacyBook As Excel.Workbook = Nothing
        Dim result As Excel.Workbook = Nothing
        Dim input = work & "\input-" & Guid.NewGuid().ToString("N") & ".xlsx"
        Try
            legacyBook = ToLegacy(app, area, interval)
            legacyBook.SaveAs(input, Excel.XlFileFormat.xlOpenXMLWorkbook)
            legacyBook.Close(False)
            legacyBook = Nothing
            Dim status = CStr(app.Run("'TelraVik.xlsm'!Mass", input, work & "\result.xlsx", factor, depth, reuse, bench))
            If status <> "OK" Then Throw New InvalidOperationException(status)
            ' Single throws unless exactly one open workbook has that full name.
            result = app.Workbooks.Cast(Of Excel.Workbook)().Single(Function(b) String.Equals(b.FullName, work & "\result.xlsx", StringComparison.OrdinalIgnoreCase))
            CompactResult(result)
            Dim last = LastStation(area)
            For Each sheetName In {"토적(단면적)", "토적(체적)"}
                CType(result.Worksheets(sheetName), Excel.Worksheet).Range("W3:W" & last).Value2 = area.Range("W3:W" & last).Value2
            Next
            Dim book = CType(area.Parent, Excel.Workbook)
            For Each projectSheet As Excel.Worksheet In book.Worksheets
                If projectSheet.Name = "토공규준틀" Then projectSheet.Copy(result.Worksheets(1))
            Next
            CType(result.Worksheets("토적(단면적)"), Excel.Worksheet).Range("AF1").Value2 = interval
            CType(result.Worksheets("토적(체적)"), Excel.Worksheet).Activate()
            app.Calculate()
            result.SaveAs(path, Excel.XlFileFormat.xlOpenXMLWorkbook)
            ' Clearing result keeps the saved workbook open, because Finally closes only what is
            ' still assigned.
            result = Nothing
        Finally
            If legacyBook IsNot Nothing Then legacyBook.Close(False)
            If result IsNot Nothing Then result.Close(False)
            ' Temp files are removed on every exit, and delete failures are ignored, for example
            ' when a file is still held open.
            For Each file In IO.Directory.GetFiles(work)
                Try : IO.File.Delete(file) : Catch : End Try
            Next
            Try : IO.Directory.Delete(work) : Catch : End Try
        End Try
    End Sub

End Class
