' Ties a weir quantity workbook together through workbook names prefixed WSW_, and later rebuilds
' it at a different weir height. Configure reads the template id and primary sheet, picks the
' input cells for that layout, and names them. It also writes a settings panel below the used
' range and rewrites dependent cells on other sheets as a baseline plus a delta plus a correction.
' IsHeightEdit, given an edited range, spots a change to the height cell, puts the stored base
' height back and validates the request. SwitchHeight relies on those same names to copy inputs
' into a new workbook built from the matching catalog entry.
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Excel = Microsoft.Office.Interop.Excel

Friend NotInheritable Class WeirLinkWorkflow
    ''' <summary>
    ''' Single quotes in the sheet name are doubled so any name forms a valid reference, e.g. sheet
    ''' A'B and V4 give 'A''B'!V4.
    ''' </summary>
    Private Shared Function Q(ByVal sheet As String, ByVal address As String) As String
        Return "'" & sheet.Replace("'", "''") & "'!" & address
    End Function

    ''' <summary>
    ''' Round-trip format with the invariant culture keeps formulas parseable in any locale, e.g.
    ''' 1.5 becomes "1.5" and never "1,5".
    ''' </summary>
    Private Shared Function Number(ByVal value As Double) As String
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub NameCell(ByVal book As Excel.Workbook, ByVal name As String,
                                ByVal sheet As Excel.Worksheet, ByVal address As String)
        ' Range.Address is absolute by default, so the name points at a fixed cell such as $V$4 on
        ' the given sheet.
        book.Names.Add("WSW_" & name, "=" & Q(sheet.Name, sheet.Range(address).Address), False)
    End Sub

    Private Shared Sub NameText(ByVal book As Excel.Workbook, ByVal name As String, ByVal value As String)
        ' The text is stored as a quoted formula constant with inner quotes doubled; TextValue
        ' reverses this.
        book.Names.Add("WSW_" & name, "=" & Chr(34) & value.Replace(Chr(34), Chr(34) & Chr(34)) & Chr(34), False)
    End Sub

    Friend Shared Function TextValue(ByVal book As Excel.Workbook, ByVal name As String) As String
        ' Substring(2) drops the leading =" and TrimEnd the closing quote, then doubled quotes are
        ' undone, e.g. ="A""B" gives A"B.
        Return Convert.ToString(book.Names.Item("WSW_" & name).RefersTo).Substring(2) _
            .TrimEnd(Chr(34)).Replace(Chr(34) & Chr(34), Chr(34))
    End Function

    Friend Shared Function Cell(ByVal book As Excel.Workbook, ByVal name As String) As Excel.Range
        ' Callers rely on this throwing when the name is absent, which is how IsHeightEdit and
        ' SwitchHeight detect optional names.
        Return book.Names.Item("WSW_" & name).RefersToRange
    End Function

    Private Shared Sub PanelRow(ByVal book As Excel.Workbook, ByVal sheet As Excel.Worksheet,
                                ByVal row As Integer, ByVal name As String, ByVal label As String,
                                ByVal value As Object, ByVal editable As Boolean)
        ' Label spans B:L and value spans M:Q; the name points at M, the top-left cell that holds
        ' the merged value.
        sheet.Range("B" & row & ":L" & row).Merge()
        sheet.Range("B" & row).Value2 = label
        sheet.Range("M" & row & ":Q" & row).Merge()
        Dim target As Excel.Range = sheet.Range("M" & row)
        target.Value2 = value
        target.NumberFormat = "0.000"
        ' Light yellow marks the cells the user is meant to edit.
        If editable Then target.MergeArea.Interior.Color = ColorTranslator.ToOle(Color.LightYellow)
        NameCell(book, name, sheet, "M" & row)
    End Sub

    Friend Shared Sub Configure(ByVal book As Excel.Workbook, ByVal entry As QuantityTemplateWorkflow.Entry,
                                ByVal primaryName As String)
        Dim sh As Excel.Worksheet = book.Worksheets(primaryName)
        ' Id must be one leading character followed by an integer, or Parse throws. Example: "X13"
        ' gives orderNo 13, which makes formIndex (13-1)\6 = 2.
        Dim orderNo As Integer = Integer.Parse(entry.Id.Substring(1), CultureInfo.InvariantCulture)
        ' Ids fall into forms of six, e.g. orderNo 7 to 12 give formIndex 1.
        Dim formIndex As Integer = (orderNo - 1) \ 6
        ' Only forms 1 and 2 add a length from the second sheet 복합식가동보 to the total.
        Dim hasPair As Boolean = (formIndex = 1 OrElse formIndex = 2)
        ' Id number 2 has its inputs one or two columns further right than every other id.
        Dim upLength As String = If(orderNo = 2, "W4", "V4")
        Dim upWidth As String = If(orderNo = 2, "W5", "V5")
        Dim count As String = If(orderNo = 2, "AB5", "Z5")
        Dim upSpan As String
        If orderNo <> 2 Then
            ' Example: orderNo 13 gives formIndex 2, so the upstream span is read from F7.
            Select Case formIndex
                Case 4, 6, 8
                    upSpan = "E7"
                Case 0, 2
                    upSpan = "F7"
                Case Else
                    upSpan = "G7"
            End Select
        Else
            upSpan = "H7"
        End If
        Dim downSpan As String = If(orderNo = 2, "N7", "M7")
        ' The fishway type comes from the primary sheet name and later picks the fishway sheet and
        ' the file name.
        Dim fishway As String = If(primaryName.Contains("아이스하버식"), "아이스하버식", "계단식")
        ' Span defaults are read before any formula is rewritten; they become the baselines of the
        ' wall and side deltas.
        Dim upSpanDefault As Double =
            CDbl(sh.Range(upSpan).Value2)
        Dim downSpanDefault As Double =
            CDbl(sh.Range(downSpan).Value2)
        Dim totalFormula As String = Q(primaryName, upLength)

        NameCell(book, "Length", sh, upLength)
        NameCell(book, "Width", sh, upWidth)
        NameCell(book, "Count", sh, count)
        NameCell(book, "UpSpan", sh, upSpan)
        NameCell(book, "DownSpan", sh, downSpan)
        NameText(book, "Template", entry.Id)
        NameText(book, "Fishway", fishway)
        NameText(book, "Primary", primaryName)

        If hasPair Then
            Dim other As Excel.Worksheet = book.Worksheets("복합식가동보")
            ' Form 1 takes the other sheet's length from V4, form 2 from V5; the primary V3 then
            ' shows the sum.
            Dim otherLength As String = If(formIndex = 1, "V4", "V5")
            NameCell(book, "OtherLength", other, otherLength)
            totalFormula &= "+" & Q(other.Name, otherLength)
            sh.Range("V3").Formula = "=" & totalFormula
            If fishway = "아이스하버식" Then
                ' UsedRange.Formula is a 1-based array, so row and column are shifted by the used
                ' range origin to reach the real cell; matching formulas are repointed at the
                ' primary sheet.
                Dim otherFormulas As Object(,) = CType(other.UsedRange.Formula, Object(,))
                For row As Integer = 1 To otherFormulas.GetLength(0)
                    For col As Integer = 1 To otherFormulas.GetLength(1)
                        Dim formula As String = Convert.ToString(otherFormulas(row, col))
                        If formula.StartsWith("=") AndAlso formula.Contains("고정형(계단식)") Then _
                            CType(other.Cells(other.UsedRange.Row + row - 1,
                                              other.UsedRange.Column + col - 1), Excel.Range).Formula =
                                formula.Replace("고정형(계단식)", primaryName)
                    Next
                Next
            End If
        End If

        ' Taken from plain values, so it equals the total before any change and is the baseline
        ' for the temporary works.
        Dim baseTotalLength As Double = CDbl(sh.Range(upLength).Value2)
        If hasPair Then baseTotalLength += CDbl(Cell(book, "OtherLength").Value2)
        ' The panel starts five rows below the last used row, e.g. used rows 1 to 40 give start 46
        ' and a block through row 61.
        Dim start As Integer = sh.UsedRange.Row + sh.UsedRange.Rows.Count + 5
        Dim panel As Excel.Range = sh.Range("B" & start & ":AF" & (start + 15))
        panel.Font.Name = "맑은 고딕"
        panel.Font.Size = 10
        panel.RowHeight = 24
        sh.Range("B" & start & ":AF" & start).Merge()
        sh.Range("B" & start).Value2 = "본체 연동 설정 — 높이 변경 시 해당 원본으로 새 파일 생성"
        sh.Range("B" & start).Font.Bold = True
        ' Base height is the first decimal number in the size text, e.g. "H1.5m" gives 1.5; a size
        ' with no decimal point makes Parse throw.
        Dim baseHeight As Double = Double.Parse(Regex.Match(entry.Size, "[0-9]+\.[0-9]+").Value,
                                                CultureInfo.InvariantCulture)
        PanelRow(book, sh, start + 1, "Height", "보 높이 (m)", baseHeight, True)
        With Cell(book, "Height").Validation
            ' The old rule is removed first so Add does not collide with any existing validation.
            .Delete()
            .Add(Excel.XlDVType.xlValidateList, Excel.XlDVAlertStyle.xlValidAlertStop,
                 , "0.8,1.0,1.2,1.5,1.8,2.0")
            .ShowError = True
            .ErrorMessage = "원본이 있는 0.8, 1.0, 1.2, 1.5, 1.8, 2.0m 중 선택하세요."
        End With
        ' Kept as text so IsHeightEdit can restore the cell after the user types a new height.
        NameText(book, "BaseHeight", Number(baseHeight))
        PanelRow(book, sh, start + 2, "TotalLength", "본체 총길이 (도형 치수와 연결)", 0, False)
        ' Same sum as the primary V3 formula, so the panel follows the diagram dimensions.
        Cell(book, "TotalLength").Formula = "=" & totalFormula
        PanelRow(book, sh, start + 3, "WallUp", "상류 옹벽 길이 보정 (m)", 0, True)
        PanelRow(book, sh, start + 4, "WallDown", "하류 옹벽 길이 보정 (m)", 0, True)
        PanelRow(book, sh, start + 5, "Side", "측면보호공 구간 길이 보정 (m)", 0, True)
        PanelRow(book, sh, start + 6, "Coffer1", "1차 가물막이 연장 보정 (m)", 0, True)
        PanelRow(book, sh, start + 7, "Coffer2", "2차 가물막이 연장 보정 (m)", 0, True)
        PanelRow(book, sh, start + 8, "RoadUp", "상류 가도 연장 보정 (m)", 0, True)
        PanelRow(book, sh, start + 9, "RoadDown", "하류 가도 연장 보정 (m)", 0, True)
        ' Notes go on offsets 11 to 15; offset 10 stays blank between inputs and notes.
        For Each rowText As KeyValuePair(Of Integer, String) In New Dictionary(Of Integer, String) From {
            {11, "어도 폭·개수는 본체 도형 입력값을 따릅니다."},
            {12, "옹벽·측면 구간은 본체 종방향 길이 증감 + 원본 여유 + 보정값입니다."},
            {13, "가설공 연장 = 원본 연장 + 본체 총길이 증감 + 현장 보정값"},
            {14, "높이 전환: TelraVik 필요. 기존 파일 유지, 공통 입력·보정값 승계."},
            {15, "세부 수정값도 승계합니다. 불확실한 값은 입력승계 확인 시트에서 확인하세요."}}
            sh.Range("B" & (start + rowText.Key) & ":AF" & (start + rowText.Key)).Merge()
            sh.Range("B" & (start + rowText.Key)).Value2 = rowText.Value
            sh.Range("B" & (start + rowText.Key)).MergeArea.WrapText = True
            sh.Range("B" & (start + rowText.Key)).RowHeight = 32
        Next
        ' An empty address with a sub-address makes AG1 jump to the panel inside this workbook.
        sh.Hyperlinks.Add(sh.Range("AG1"), "", Q(primaryName, "B" & start), ,
                          "본체 연동 설정 / 높이 변경")
        ' The diagram cell is named only when it holds a constant equal to the base height, so
        ' editing it also counts as a height edit.
        If formIndex <= 2 Then
            Dim diagramCell As String = If(orderNo = 2, "U9", "U11")
            If Not CBool(sh.Range(diagramCell).HasFormula) AndAlso
               Math.Abs(CDbl(sh.Range(diagramCell).Value2) - baseHeight) < 0.000001 _
                Then NameCell(book, "DiagramHeight", sh, diagramCell)
        End If
        ' Fishway width and count now follow the primary sheet's width and count cells.
        With CType(book.Worksheets(fishway & "어도"), Excel.Worksheet)
            .Range("X4").Formula = "=WSW_Width"
            .Range("X5").Formula = "=WSW_Count"
        End With
        ' Only sheets named 상류측 or 하류측 followed by exactly two digits get their V12 tied to the
        ' span deltas.
        For Each name As String In entry.Sheets
            If Regex.IsMatch(name, "^상류측\d{2}$") Then
                LinkDelta(book.Worksheets(name), "V12", "WSW_UpSpan", upSpanDefault, "WallUp")
            ElseIf Regex.IsMatch(name, "^하류측\d{2}$") Then
                LinkDelta(book.Worksheets(name), "V12", "WSW_DownSpan", downSpanDefault, "WallDown")
            End If
        Next
        Dim side As Excel.Worksheet = book.Worksheets("측면보호공(이월)")
        Dim baseSide As Double = CDbl(side.Range("M8").Value2)
        ' Example: M8 was 10, upstream default 3; if UpSpan becomes 4 and all corrections are 0,
        ' M8 shows 11.
        side.Range("M8").Formula =
            "=" & Number(baseSide) & "+(WSW_UpSpan-" & Number(upSpanDefault) & ")+(WSW_DownSpan-" &
            Number(downSpanDefault) & ")+WSW_WallUp+WSW_WallDown+WSW_Side"
        Dim coffer As Excel.Worksheet = book.Worksheets("가물막이")
        ' Temporary works lengths move with the change in total weir length plus their own
        ' correction.
        LinkDelta(coffer, "H23", "WSW_TotalLength", baseTotalLength, "Coffer1")
        LinkDelta(coffer, "L23", "WSW_TotalLength", baseTotalLength, "Coffer2")
        Dim road As Excel.Worksheet = book.Worksheets("공사용가도")
        LinkDelta(road, "H22", "WSW_TotalLength", baseTotalLength, "RoadUp")
        LinkDelta(road, "L22", "WSW_TotalLength", baseTotalLength, "RoadDown")
    End Sub

    Private Shared Sub LinkDelta(ByVal sheet As Excel.Worksheet, ByVal address As String,
                                 ByVal driver As String, ByVal baseline As Double,
                                 ByVal correction As String)
        ' The cell's current value is frozen as a constant, so any formula it held is replaced.
        ' Example: value 25, baseline 40, driver later 42, correction 1 gives 28.
        Dim baseValue As Double = CDbl(sheet.Range(address).Value2)
        sheet.Range(address).Formula = "=" & Number(baseValue) & "+(" & driver & "-" &
                                       Number(baseline) & ")+WSW_" & correction
    End Sub

    Friend Shared Function IsHeightEdit(ByVal sheet As Excel.Worksheet, ByVal target As Excel.Range,
                                        ByRef requested As Double) As Boolean
        Dim book As Excel.Workbook = CType(sheet.Parent, Excel.Workbook)
        ' Height and DiagramHeight are both checked; a name that does not exist is skipped through
        ' the catch.
        For Each name As String In New String() {"Height", "DiagramHeight"}
            Dim candidate As Excel.Range = Nothing
            Try
                candidate = Cell(book, name)
            Catch
                Continue For
            End Try
            If candidate.Worksheet.Name = sheet.Name AndAlso
               sheet.Application.Intersect(candidate, target) IsNot Nothing Then
                Dim baseHeight As Double = Double.Parse(TextValue(book, "BaseHeight"),
                                                         CultureInfo.InvariantCulture)
                ' requested is set here even when the method later returns False.
                Dim parsed As Boolean = Double.TryParse(
                    Convert.ToString(candidate.Value2), requested)
                ' Events are turned off for the restore so it raises no change event, and the
                ' prior setting is put back afterwards.
                Dim eventsEnabled As Boolean = sheet.Application.EnableEvents
                Try
                    sheet.Application.EnableEvents = False
                    ' The cell always reverts to the base height; a new height only takes effect
                    ' through a new workbook.
                    candidate.Value2 = baseHeight
                Finally
                    sheet.Application.EnableEvents = eventsEnabled
                End Try
                ' The cell is already restored when this throws, so an invalid entry leaves the
                ' sheet unchanged.
                If Not parsed OrElse
                   Not {0.8R, 1.0R, 1.2R, 1.5R, 1.8R, 2.0R}.Contains(requested) _
                    Then Throw New InvalidOperationException(
                        "보 높이는 0.8·1.0·1.2·1.5·1.8·2.0m 중 선택하세요.")
                ' True only when the requested height differs from the base, e.g. base 1.5 and
                ' request 1.5 returns False.
                Return Math.Abs(requested - baseHeight) > 0.000001
            End If
        Next
        ' No named height cell on this sheet intersects the edit.
        Return False
    End Function

    Friend Shared Function SwitchHeight(ByVal source As Excel.Workbook,
                                        ByVal height As Double) As Excel.Workbook
        Dim entries As List(Of QuantityTemplateWorkflow.Entry) =
            QuantityTemplateWorkflow.ReadCatalog()
        Dim sourceEntry As QuantityTemplateWorkflow.Entry =
            entries.Single(Function(e) e.Id = TextValue(source, "Template"))
        ' The target must be a weir of the same form whose size parses to the requested height;
        ' more than one match makes SingleOrDefault throw.
        Dim matching As QuantityTemplateWorkflow.Entry = entries.SingleOrDefault(
            Function(e) e.Facility = "보" AndAlso e.Form = sourceEntry.Form AndAlso
                Math.Abs(Double.Parse(Regex.Match(e.Size, "[0-9]+\.[0-9]+").Value,
                                      CultureInfo.InvariantCulture) - height) < 0.000001)
        If matching Is Nothing Then Throw New InvalidOperationException("해당 높이의 원본 양식이 없습니다.")
        Dim fishway As String = TextValue(source, "Fishway")
        ' Seconds plus six hex digits keep file names distinct even for two switches in the same
        ' second.
        Dim stamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss") & "_" &
                              Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim stem As String = "보_" & matching.Form & "_H" & Number(height) & "_" &
                             fishway & "_" & stamp
        Dim targetPath As String = Path.Combine(source.Path, stem & ".xlsx")
        ' Captured from the source before anything is created or written.
        Dim oldValidInputs As XElement = WeirInputCarry.Baseline(source, sourceEntry, fishway)
        Dim corrections As New Dictionary(Of String, Double)()
        ' OtherLength exists only for paired forms, so only its absence is tolerated; any other
        ' missing name aborts before files are written.
        For Each name As String In New String() {"Length", "OtherLength", "Width", "Count",
                                                 "WallUp", "WallDown", "Side", "Coffer1", "Coffer2",
                                                 "RoadUp", "RoadDown"}
            Try
                corrections(name) = CDbl(Cell(source, name).Value2)
            Catch ex As System.Runtime.InteropServices.COMException
                If name <> "OtherLength" Then Throw
            End Try
        Next
        ' The backup is saved before the new workbook is created, so entered values survive any
        ' later failure.
        source.SaveCopyAs(Path.Combine(source.Path, stem & "_변경전입력보관.xlsx"))
        Dim changed As Excel.Workbook = QuantityTemplateWorkflow.CreateWorkbook(
            source.Application, matching, targetPath,
            QuantityTemplateWorkflow.ResolveFishwaySheet(matching, fishway))
        Dim eventsEnabled As Boolean = source.Application.EnableEvents
        Try
            source.Application.EnableEvents = False
            ' The new workbook must carry the same WSW_ names, or Cell throws and the catch closes
            ' it unsaved.
            For Each item As KeyValuePair(Of String, Double) In corrections
                Cell(changed, item.Key).Value2 = item.Value
            Next
            WeirInputCarry.Apply(source, changed, oldValidInputs)
            ' Full recalculation before saving so stored results reflect the carried inputs.
            source.Application.CalculateFull()
            changed.Save()
        Catch
            ' A failed carry leaves no half-made book open; the entered values stay in the backup.
            changed.Close(False)
            Throw
        Finally
            source.Application.EnableEvents = eventsEnabled
        End Try
        ' The new workbook is returned open, and the source workbook stays open too.
        Return changed
    End Function
End Class
