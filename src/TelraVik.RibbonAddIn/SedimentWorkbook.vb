' Builds the Excel workbooks for a soil-erosion and sediment-yield estimate that covers the three
' development stages, and turns a filled input workbook into a separate result workbook made of
' formulas. There are two input layouts: a legacy one where all stages share one soil sheet, and a
' stage one where each stage sheet carries its own soil columns. The workbook name
' WS_SedimentInput tells them apart, and Calculate uses it to dispatch. A result build copies the
' input sheets as frozen values and queues every formula through Form into the shared pending
' buffer. FlushFormulas then writes each sheet's queue in one range assignment. The sheets chain
' rainfall R, soil K, slope LS and cover VM into erosion, then delivery ratio and unit weight into
' sediment volume, and add a separate unit-rate method and a stage comparison.
Imports Microsoft.Office.Interop.Excel
Imports System.IO

Public NotInheritable Class SedimentWorkbook
    Public Const Revision As String = "Sediment-20261019.9-SingleRate"
    ''' <summary>
    ''' Eighteen columns A..R. CalculateStages rejects a stage sheet whose row 6 differs from this
    ''' list in any position. BuildStageK and BuildIndependentResults read soil from K..R by fixed
    ''' offsets, so the order here must not change.
    ''' </summary>
    Private Shared ReadOnly StageHeaders As String() = {"유역명", "유역면적 (㎡)", "농경지 (㎡)", "나지 (㎡)", "영구초지 (㎡)", "산림 (㎡)", "불투수 (㎡)", "수면 (㎡)", "표고차 (m)", "수평 사면길이 (m)", "자갈 >2mm (%)", "모래 2~0.1mm (%)", "극세사 0.1~0.05mm (%)", "실트 0.05~0.002mm (%)", "점토 <0.002mm (%)", "유기물 (%)", "토양구조 S1 (1~4)", "투수등급 P1 (1~6)"}
    ''' <summary>
    ''' Stage names, used as suffixes of the input sheet names and as block labels on the result
    ''' sheets. The index 0..2 also picks the comparison column B..D.
    ''' </summary>
    Public Shared ReadOnly Stages As String() = {"개발전", "개발중", "개발후"}
    Private Shared ReadOnly SoilHeaders As String() = {"유역명", "자갈 >2mm (%)", "모래 2~0.1mm (%)", "극세사 0.1~0.05mm (%)", "실트 0.05~0.002mm (%)", "점토 <0.002mm (%)", "유기물 (%)", "토양구조 S1 (1~4)", "투수등급 P1 (1~6)"}
    ''' <summary>
    ''' Twelve columns A..L for legacy stage sheets. K holds the unit rate and L its basis text,
    ''' which BuildStageResults reads by column letter.
    ''' </summary>
    Private Shared ReadOnly InputHeaders As String() = {"유역명", "유역면적 (㎡)", "농경지 (㎡)", "나지 (㎡)", "영구초지 (㎡)", "산림 (㎡)", "불투수 (㎡)", "수면 (㎡)", "표고차 (m)", "수평 사면길이 (m)", "원단위 (㎥/ha/년)", "원단위 근거"}
    ''' <summary>
    ''' The order matches input columns C..H, the VM rows P7..P12 and the unit-rate rows 7..12. VM
    ''' and unit-rate formulas pair these by position, not by name.
    ''' </summary>
    Private Shared ReadOnly LandNames As String() = {"농경지", "나지", "영구초지", "산림", "불투수", "수면"}

    ''' <summary>
    ''' ConfigureIdf writes to fixed cells in columns L:N. If the block has already been compacted
    ''' into A:E (A6 holds the label), it is first cut back to L1, rewritten, and then moved to A1
    ''' again by CompactSettings. Stamping the name as "6" keeps the workbook recognised by
    ''' IsStageInput. Throws when the settings sheet is missing.
    ''' </summary>
    Public Shared Sub RefreshStageSettings(ByVal b As Workbook)
        Dim s As Worksheet = Sheet(b, "공통설정")
        If s Is Nothing Then Throw New InvalidDataException("공통설정 시트가 없습니다.")
        If CStr(s.Range("A6").Value2) = "항목" Then
            s.Range("A1:E53").Cut(s.Range("L1"))
        End If
        ConfigureIdf(s, False, True)
        CompactSettings(b)
        b.Names.Item("WS_SedimentInput").RefersTo = "=""6"""
    End Sub
    ''' <summary>
    ''' When L6 shows the coefficient block still sits at L1:P53, A:K is unmerged and cleared over
    ''' at least 54 rows, and the block is cut into A1. Excel rewrites references to cut cells, so
    ''' formulas elsewhere that point at L:P (rain durations, intensities, VM in P7:P12) follow the
    ''' block to A:E. This is why CalculateStages calls this only after FlushFormulas has placed
    ''' those formulas.
    ''' </summary>
    Public Shared Sub CompactSettings(ByVal b As Workbook)
        Dim s As Worksheet = Sheet(b, "공통설정")
        If s Is Nothing Then Throw New InvalidDataException("공통설정 시트가 없습니다.")
        If CStr(s.Range("L6").Value2) = "항목" Then
            s.Range("A1:K" & Math.Max(54, s.UsedRange.Rows.Count)).UnMerge()
            s.Range("A1:K" & Math.Max(54, s.UsedRange.Rows.Count)).Clear()
            s.Range("L1:P53").Cut(s.Range("A1"))
        End If
        s.Range("A24:E33").UnMerge()
        s.Range("A24:E33").Clear()
        ' Five notes, each merged over two rows: i = 0..4 gives rows 24, 26, 28, 30 and 32 (each
        ' with the row below). A24:E33 is cleared first so that text and merges from the moved
        ' block do not collide.
        Dim notes As String() = {"전기간: B열 계수만 사용 / 장단기: 분리시간 미만 B열, 이상 C열 사용", "화천군 방식: 강우강도 2자리·e 3자리 반올림, 전달률은 Sand·100%의 평균(최소 50%).", "단계별 유역·토양을 입력합니다. 면적은 ㎡, 해당 없는 토지이용은 0.", "원단위법은 토지이용 면적으로 자동 산정. 결과 원단위기준에서 적용값·근거를 확인하세요.", "단위중량은 실제 모래 구성비, K는 해당 유역 토양을 사용해 기존 참조 오류를 수정합니다."}
        For i As Integer = 0 To notes.Length - 1
            Dim r As Integer = 24 + i * 2
            s.Range("A" & r & ":E" & (r + 1)).Merge()
            Put(s, "A" & r, notes(i))
            s.Range("A" & r).WrapText = True
        Next
        Put(s, "A1", "강우 설정 및 VM 계수")
        Put(s, "A50", "일반식의 시간단위는 분, 전대수 6차는 시간(자연로그). 강우 구간은 10·30·60·120·180·360·540·720·900·1080·1440분입니다. 토지이용별 면적(ha)×VM의 합을 소수 3자리로 반올림해 침식량에 적용합니다.")
        s.Columns("A").ColumnWidth = 29 : s.Columns("B:C").ColumnWidth = 26 : s.Columns("D:E").ColumnWidth = 18
        s.Rows("1:53").RowHeight = 15 : s.Rows(1).RowHeight = 25 : s.Rows(10).RowHeight = 25
        s.PageSetup.PrintArea = "$A$1:$E$53" : s.PageSetup.PrintTitleRows = "" : s.PageSetup.Orientation = XlPageOrientation.xlPortrait : s.PageSetup.Zoom = False : s.PageSetup.FitToPagesWide = 1 : s.PageSetup.FitToPagesTall = 1
        s.Activate() : s.Application.ActiveWindow.ScrollColumn = 1
    End Sub

    ''' <summary>
    ''' Convenience form that gives all three stages the same basin count.
    ''' </summary>
    Public Shared Function CreateInput(ByVal app As Application, ByVal count As Integer) As Workbook
        Return CreateStageInput(app, count, count, count)
    End Function

    ''' <summary>
    ''' Builds the stage-layout input by creating the legacy workbook sized for the largest stage
    ''' and then rewiring its sheets. Events and screen updating are off while building and are
    ''' restored in Finally, even on failure. On any exception the half-built workbook is closed
    ''' unsaved before the error is rethrown.
    ''' </summary>
    Public Shared Function CreateStageInput(ByVal app As Application, ByVal before As Integer, ByVal during As Integer, ByVal after As Integer) As Workbook
        Dim counts As Integer() = {before, during, after}
        ' Each stage must have 1..500 basins. Data runs from row 7, so this matches the cap of row
        ' 506 in LastInput.
        If counts.Any(Function(v) v < 1 OrElse v > 500) Then Throw New ArgumentException("각 단계의 유역 수는 1~500개입니다.")
        Dim b As Workbook = Nothing, oldEvents As Boolean = app.EnableEvents, oldScreen As Boolean = app.ScreenUpdating
        Try
            app.EnableEvents = False : app.ScreenUpdating = False
            b = CreateLegacyInput(app, counts.Max())
            Dim common As Worksheet = Sheet(b, "공통_토양")
            ' The existing table is unlisted before clearing so that the range can be cleared and
            ' a new table can be laid over the sheet.
            common.ListObjects(1).Unlist()
            common.Range("A1:I" & Math.Max(54, counts.Max() + 6)).UnMerge() : common.Range("A1:I" & Math.Max(54, counts.Max() + 6)).Clear()
            common.Name = "공통설정"
            common.Range("A1:I2").Merge() : Put(common, "A1", "토사유출량 공통설정") : common.Range("A1").Font.Size = 19 : common.Range("A1").Font.Bold = True
            common.Range("A5:I8").Merge()
            Put(common, "A5", "강우강도식과 VM 계수는 오른쪽에 입력합니다. 토양은 공통자료가 아니며 개발 전·중·후 각 입력 시트에 유역별로 작성합니다.") : common.Range("A5").WrapText = True
            common.Range("A10:I14").Merge()
            Put(common, "A10", "단계별 유역 수·유역명·면적·사면·토양자료를 각각 입력하세요. 유역 경계가 달라도 계산할 수 있습니다. 결과의 전중후비교는 단계별 전체 합계로 비교합니다.") : common.Range("A10").WrapText = True
            common.Range("A16:I20").Merge() : Put(common, "A16", "입력 면적: ㎡ / 출력 면적: ha. 원단위와 근거는 입력자료에 작성하지 않습니다. 계산 후 결과 파일의 원단위법 시트에서 노란 C열·E열을 작성하면 연간 토사유출량이 계산됩니다.") : common.Range("A16").WrapText = True
            For s As Integer = 0 To 2
                ' Headers sit in row 6 and data starts at row 7, so a stage with 3 basins ends at
                ' row 9.
                Dim ws As Worksheet = Sheet(b, "입력_" & Stages(s)), last As Integer = counts(s) + 6
                ws.ListObjects(1).Unlist() : ws.UsedRange.UnMerge() : ws.UsedRange.Clear()
                Heading(ws, StageHeaders, last, "이 단계의 유역명·면적·사면·토양을 입력하세요. 토지이용 면적합계는 유역면적과 같아야 하며 사용하지 않는 항목은 0으로 입력합니다.")
                ws.Range("A7:A" & last).NumberFormat = "@" : Yellow(ws, "A7:R" & last)
                Dim p As String = (New String() {"전", "중", "후"})(s)
                For r As Integer = 7 To last
                    ' Default names are the stage prefix plus a three-digit serial, e.g. stage 0,
                    ' row 9 gives "전-003". Column A is text-formatted, so the leading zeros stay.
                    Put(ws, "A" & r, p & "-" & (r - 6).ToString("000"))
                Next
                ' B..J (areas, height, length) accept 0..1e12. K..P (grain sizes, organic matter)
                ' accept 0..100 percent. S1 accepts whole numbers 1..4 and P1 accepts whole
                ' numbers 1..6.
                ValidateDecimal(ws, "B7:J" & last, 0, 1000000000000.0#) : ValidateDecimal(ws, "K7:P" & last, 0, 100) : ValidateDecimal(ws, "Q7:Q" & last, 1, 4, True) : ValidateDecimal(ws, "R7:R" & last, 1, 6, True)
                Dim t As ListObject = ws.ListObjects.Add(XlListObjectSourceType.xlSrcRange, ws.Range("A6:R" & last), , XlYesNoGuess.xlYes)
                t.Name = "WSStage" & s : t.TableStyle = "TableStyleLight9" : t.HeaderRowRange.Font.Color = 0
                ws.Range("A5:J5").Merge() : Put(ws, "A5", "유역·토지이용·사면") : ws.Range("K5:R5").Merge() : Put(ws, "K5", Stages(s) & " 토양자료") : ws.Range("A5:R5").Font.Bold = True
            Next
            ' M8 = 360 sets the short/long split before ConfigureIdf rewrites the duration rows
            ' with the hwacheon option (11 durations, row 48 cleared). The coefficient block is
            ' still at L:P here, which is the position ConfigureIdf addresses. CompactSettings
            ' then moves it, and version "6" marks the stage layout.
            Put(common, "M8", 360) : ConfigureIdf(common, False, True) : CompactSettings(b) : b.Names.Item("WS_SedimentInput").RefersTo = "=""6"""
            common.Activate()
            Return b
        Catch
            If b IsNot Nothing Then b.Close(False)
            Throw
        Finally
            app.EnableEvents = oldEvents : app.ScreenUpdating = oldScreen
        End Try
    End Function

    Private Shared Function IsStageInput(ByVal b As Workbook) As Boolean
        If b Is Nothing Then Return False
        ' Accepts only the stage versions "4", "5" and "6" together with a settings sheet. Any COM
        ' error, such as a missing name, yields False instead of throwing.
        Try : Return (New String() {"=""4""", "=""5""", "=""6"""}).Contains(CStr(b.Names.Item("WS_SedimentInput").RefersTo)) AndAlso Sheet(b, "공통설정") IsNot Nothing : Catch : Return False : End Try
    End Function

    ''' <summary>
    ''' Result build for the stage layout. It validates each stage sheet, copies inputs as values,
    ''' queues all formulas, flushes them, compacts settings and recalculates fully. Calculation
    ''' mode, events and screen updating are saved and restored in Finally. pending is cleared there
    ''' as well, so a failed build leaves Form writing directly again.
    ''' </summary>
    Private Shared Function CalculateStages(ByVal app As Application, ByVal source As Workbook) As Workbook
        Dim oldEvents As Boolean = app.EnableEvents, oldScreen As Boolean = app.ScreenUpdating, oldCalc As XlCalculation = app.Calculation, result As Workbook = Nothing
        Try
            app.EnableEvents = False : app.ScreenUpdating = False
            Dim counts As Integer() = New Integer(2) {}
            For s As Integer = 0 To 2
                Dim ws As Worksheet = Sheet(source, "입력_" & Stages(s))
                If ws Is Nothing Then Throw New InvalidDataException("단계별 입력 시트가 없습니다.")
                ' Basin counts may differ between stages. Each is the last filled row in column A
                ' minus the 6 header rows.
                counts(s) = LastInput(ws) - 6
                For i As Integer = 0 To StageHeaders.Length - 1
                    If CStr(ws.Cells(6, i + 1).Value2) <> StageHeaders(i) Then Throw New InvalidDataException(ws.Name & ": 열의 항목이나 순서가 양식과 다릅니다.")
                Next
            Next
            ' The source is recalculated before copying, so the values frozen into the result are
            ' current.
            source.Application.Calculate()

            result = app.Workbooks.Add(XlWBATemplate.xlWBATWorksheet)
            CType(result.Worksheets(1), Worksheet).Name = "전중후비교"
            For Each name In {"토사유출량", "토양침식량", "R_산출", "K_산출", "LS_산출", "VM_산출", "전달률_단위중량", "원단위법", "원단위기준"}
                Add(result, name)
            Next
            For Each name In {"공통설정", "입력_개발전", "입력_개발중", "입력_개발후"}
                Sheet(source, name).Copy(, result.Worksheets(result.Worksheets.Count))
                ' Writing Value2 back onto itself replaces formulas with their values. This breaks
                ' links to the source workbook, which the LinkSources check at the end requires.
                With Sheet(result, name) : .UsedRange.Value2 = .UsedRange.Value2 : End With
            Next
            Dim common As Worksheet = Sheet(result, "공통설정")
            ' The copied settings sheet may arrive compacted. It is moved back to L1 so
            ' ConfigureIdf and the formulas that reference L and P cells address the right cells.
            If CStr(common.Range("A6").Value2) = "항목" Then common.Range("A1:E53").Cut(common.Range("L1"))

            app.Calculation = XlCalculation.xlCalculationManual
            ' With pending set, every Form call from here on is buffered rather than written cell
            ' by cell.
            pending = New Dictionary(Of String, Dictionary(Of String, String))
            ConfigureIdf(Sheet(result, "공통설정"), False, True)
            ' The order matters: FlushFormulas must precede CompactSettings, because the buffered
            ' formulas use L:P addresses and only the later cut relocates them.
            BuildStageRain(result, True) : BuildStageK(result, counts) : BuildIndependentResults(result, counts) : FlushFormulas(result) : CompactSettings(result)
            result.Names.Add("WS_SedimentResult", "=""3""", False)
            Try : result.Names.Item("WS_SedimentInput").Delete() : Catch : End Try
            ' Any remaining external link makes the build fail. The Catch then closes the result
            ' unsaved.
            app.CalculateFull() : If result.LinkSources(XlLink.xlExcelLinks) IsNot Nothing Then Throw New InvalidDataException("결과 파일에 외부 참조가 발견되었습니다.")
            Sheet(result, "전중후비교").Activate() : Return result
        Catch
            If result IsNot Nothing Then result.Close(False)
            Throw
        Finally
            pending = Nothing
            app.Calculation = oldCalc : app.EnableEvents = oldEvents : app.ScreenUpdating = oldScreen
        End Try
    End Function

    ''' <summary>
    ''' The stage blocks on the result sheets start at 7 + (basins of earlier stages) + 4 per
    ''' earlier stage. For counts {3, 5, 2}: stage 0 uses rows 7-9 with its total in row 10, stage 1
    ''' uses 14-18 with total 19, and stage 2 uses 23-24 with total 25. Each stage fills one column,
    ''' B..D, read from those total rows.
    ''' </summary>
    Private Shared Sub BuildStageComparison(ByVal b As Workbook, ByVal counts As Integer())
        Dim s As Worksheet = Sheet(b, "전중후비교")
        Heading(s, {"항목", "개발 전", "개발 중", "개발 후", "중 - 전", "후 - 전"}, 18, "유역명이 달라도 단계별 전체 합계로 비교합니다. 원단위법은 원단위기준의 적용값으로 계산한 단일 결과입니다.")
        Dim labels As String() = {"유역 수", "면적 (ha)", "침식량 (t/회)", "RUSLE (㎥/회)", "원단위법 (㎥/년)", "RUSLE 상태", "원단위법 상태"}
        For i As Integer = 0 To labels.Length - 1 : Put(s, "A" & (7 + i), labels(i)) : Next
        s.Columns(1).ColumnWidth = 24 : s.Range("B:F").ColumnWidth = 22
        For si As Integer = 0 To 2
            Dim first As Integer = 7 + counts.Take(si).Sum() + si * 4, last As Integer = first + counts(si) - 1, total As Integer = last + 1, column As String = Col(si + 2)
            ' Area appears only when all basins of the stage have a numeric area above zero;
            ' otherwise it is blank, so a partial sum is not shown.
            Put(s, column & "7", counts(si)) : Form(s, column & "8", "=IF(OR(COUNT('VM_산출'!B" & first & ":B" & last & ")<>" & counts(si) & ",MIN('VM_산출'!B" & first & ":B" & last & ")<=0),"""",SUM('VM_산출'!B" & first & ":B" & last & "))")
            For i As Integer = 0 To 2
                ' Each entry is "sheet|column". Rows 9-11 pull the stage totals of erosion (H),
                ' RUSLE sediment (G) and unit-rate yield (I), blank when the total is blank.
                Dim a As String() = (New String() {"토양침식량|H", "토사유출량|G", "원단위법|I"})(i).Split("|"c), ref As String = "'" & a(0) & "'!" & a(1) & total
                Form(s, column & (9 + i), "=IF(COUNT(" & ref & ")=0,""""," & ref & ")")
            Next
            ' Rows 12 and 13 show the completion text from the status column of each total row.
            Form(s, column & "12", "='토사유출량'!H" & total) : Form(s, column & "13", "='원단위법'!J" & total)
        Next
        ' Differences are given only when both stage values are numeric. Column E is during minus
        ' before and column F is after minus before.
        s.Range("B7:D7").NumberFormat = "0" : For r As Integer = 8 To 11 : Form(s, "E" & r, "=IF(COUNT(B" & r & ":C" & r & ")<2,"""",C" & r & "-B" & r & ")") : Form(s, "F" & r, "=IF(COUNT(B" & r & ",D" & r & ")<2,"""",D" & r & "-B" & r & ")") : Next
        s.Range("A16:F18").Merge() : s.Range("A16").WrapText = True : Put(s, "A16", "RUSLE는 단일호우, 원단위법은 연간 값입니다. 기간이 달라 방법 간 차이는 계산하지 않습니다. 원단위기준의 노란 칸을 변경하면 원단위법과 비교표가 갱신됩니다.")
    End Sub
    ''' <summary>
    ''' Computes R from 11 durations. With coefficientMode, the durations and intensities come from
    ''' the computed rows 37..47 of the settings sheet; otherwise they come from rows 7..17.
    ''' </summary>
    Private Shared Sub BuildStageRain(ByVal b As Workbook, ByVal coefficientMode As Boolean)
        Dim s As Worksheet = Sheet(b, "R_산출")
        Heading(s, {"지속시간 (min)", "시간 (hr)", "강우강도 (mm/hr)", "누가강우량 P (mm)", "증분 ΔP (mm)", "e (10⁷ J/ha/mm)", "E (10⁷ J/ha)", "입력 상태"}, 25, "화천군 방식: I는 소수 2자리, e=0.029[1−0.72 exp(−0.05 I)]는 소수 3자리 반올림. E=e×ΔP, R=ΣE×I30.")
        For r As Integer = 7 To 17
            Dim row As Integer = If(coefficientMode, r + 30, r)
            Form(s, "A" & r, "='공통설정'!L" & row) : Form(s, "B" & r, "=A" & r & "/60")
            Form(s, "C" & r, "=IF(COUNT('공통설정'!M" & row & ")=0,"""",'공통설정'!M" & row & ")")
            ' Cumulative depth P = hours × intensity, and each increment is the difference from
            ' the previous row. For example, 10 min at 100 mm/hr gives 16.67 mm.
            Form(s, "D" & r, "=IF(COUNT(C" & r & ")=0,"""",B" & r & "*C" & r & ")")
            Form(s, "E" & r, If(r = 7, "=IF(COUNT(D7)=0,"""",D7)", "=IF(COUNT(D" & (r - 1) & ":D" & r & ")<2,"""",D" & r & "-D" & (r - 1) & ")"))
            ' Unit energy is rounded to 3 decimals here, unlike BuildRain. For I = 100: 0.029 × (1
            ' − 0.72 × e^−5) ≈ 0.02886, which rounds to 0.029.
            Form(s, "F" & r, "=IF(COUNT(C" & r & ")=0,"""",ROUND(0.029*(1-0.72*EXP(-0.05*C" & r & ")),3))")
            Form(s, "G" & r, "=IF(COUNT(E" & r & ":F" & r & ")<2,"""",E" & r & "*F" & r & ")")
            ' A row is "정상" only when all five values are numeric, intensity and increment are
            ' non-negative, and the duration equals the expected one for that row (row 7 expects
            ' 10, row 17 expects 1440).
            Form(s, "H" & r, "=IF(COUNT(C" & r & ":G" & r & ")<5,""강우자료 누락"",IF(OR(C" & r & "<0,E" & r & "<0,A" & r & "<>" & (New Integer() {10, 30, 60, 120, 180, 360, 540, 720, 900, 1080, 1440})(r - 7) & "),""강우자료 확인"",""정상""))")
        Next
        ' ΣE is given only when all 11 rows are "정상"; one bad row blanks R.
        Put(s, "F20", "ΣE") : Form(s, "G20", "=IF(COUNTIFS(H7:H17,""정상"")<>11,"""",SUM(G7:G17))")
        ' R = ΣE × C8. Row 8 is the 30-minute duration, so C8 is the 30-minute intensity.
        Put(s, "F22", "최종 R") : Form(s, "G22", "=IF(COUNT(G20,C8)<2,"""",G20*C8)")
        Put(s, "A25", "R 단위: 10⁷ J/ha·mm/hr. K와 같은 지침 단위계 사용. 적용식: 2023.08 실무지침 p.147.")
        s.Columns(8).ColumnWidth = 25
        If coefficientMode Then
            s.Range("A27:H29").Merge() : Put(s, "A27", "비교 기준: 사용자 제공 화천군 파일의 30년 RUSLE 계산 방식. 장단기는 분리시간 미만에 단기식, 이상에 장기식을 적용합니다. 입력 계수와 적용 방식은 공통설정에 보존됩니다.") : s.Range("A27").WrapText = True : s.PageSetup.PrintArea = "$A$1:$H$29"
        End If
    End Sub
    ''' <summary>
    ''' Lays out soil K in per-stage blocks using the same row scheme as BuildIndependentResults, so
    ''' K_산출 row r lines up with row r on the other result sheets. Block s reads input row 7 + (r −
    ''' block start).
    ''' </summary>
    Private Shared Sub BuildStageK(ByVal b As Workbook, ByVal counts As Integer())
        Dim s As Worksheet = Sheet(b, "K_산출")
        Heading(s, {"유역명", "자갈 (%)", "모래 (%)", "극세사 (%)", "실트 (%)", "점토 (%)", "M", "유기물 (%)", "S1", "P1", "K", "입력 상태"}, counts.Sum() + 18, "M=(실트+극세사)×(100−점토). K=1.32×[2.1×10⁻⁴(12−OM)M^1.14+3.25(S1−2)+2.5(P1−3)]/100")
        Dim r0 As Integer = 7
        For s0 As Integer = 0 To 2
            Dim last As Integer = r0 + counts(s0) - 1, input As String = "입력_" & Stages(s0)
            Put(s, "A" & (r0 - 2), Stages(s0))
            For r As Integer = r0 To last
                Dim k As Integer = 7 + r - r0
                Form(s, "A" & r, "='" & input & "'!A" & k)
                ' Input soil columns K..O feed B..F (c + 9), and P..R feed H..J (c + 8). Column G
                ' is left for M.
                For c As Integer = 2 To 6 : Form(s, Col(c) & r, "=IF(COUNT('" & input & "'!" & Col(c + 9) & k & ")=0,"""",'" & input & "'!" & Col(c + 9) & k & ")") : Next
                For c As Integer = 8 To 10 : Form(s, Col(c) & r, "=IF(COUNT('" & input & "'!" & Col(c + 8) & k & ")=0,"""",'" & input & "'!" & Col(c + 8) & k & ")") : Next
                Form(s, "G" & r, "=IF(COUNT(D" & r & ":F" & r & ")<3,"""",(D" & r & "+E" & r & ")*(100-F" & r & "))")
                ' Status checks run in order: a blank or duplicate name within this stage's block,
                ' missing values (all 8 must be numeric), out-of-range values or a grain total off
                ' 100 by more than 0.1, very fine sand plus silt over 70, and finally a negative K
                ' bracket. Only "정상" lets column K compute.
                Dim f As String = "=IF(OR(A{r}="""",COUNTIFS(A${start}:A${last},A{r})<>1),""유역명 확인"",IF(COUNT(B{r}:F{r},H{r}:J{r})<8,""토양자료 누락"",IF(OR(MIN(B{r}:F{r})<0,MAX(B{r}:F{r})>100,ABS(SUM(B{r}:F{r})-100)>0.1,H{r}<0,H{r}>12,I{r}<1,I{r}>4,J{r}<1,J{r}>6,INT(I{r})<>I{r},INT(J{r})<>J{r}),""토양 입력범위 확인"",IF(D{r}+E{r}>70,""극세사+실트 70% 초과"",IF(2.1*10^(-4)*(12-H{r})*G{r}^1.14+3.25*(I{r}-2)+2.5*(J{r}-3)<0,""K 음수: 토양자료 확인"",""정상"")))))"
                Form(s, "L" & r, f.Replace("{r}", r.ToString()).Replace("{last}", last.ToString()).Replace("{start}", r0.ToString()))
                ' Worked example: very fine sand + silt = 40 and clay = 20 give M = 3200. With OM
                ' 2, S1 2 and P1 3, the bracket is 2.1e-4 × 10 × 3200^1.14 ≈ 20.8, so K ≈ 1.32 ×
                ' 20.8 / 100 ≈ 0.27.
                Form(s, "K" & r, "=IF(L{r}<>""정상"","""",1.32*(2.1*10^(-4)*(12-H{r})*G{r}^1.14+3.25*(I{r}-2)+2.5*(J{r}-3))/100)".Replace("{r}", r.ToString()))
            Next
            ' Leaves four rows between blocks, so the next block starts at last + 5, which equals
            ' 7 + earlier basins + 4 per stage.
            r0 = last + 5
        Next
        s.Columns(12).ColumnWidth = 34
    End Sub

    ''' <summary>
    ''' Builds the per-basin chain for the stage layout. Names come from each stage's own sheet, and
    ''' slope and area values are found by name through Lookup. Soil and unit-rate areas are read by
    ''' row position. Each stage block ends with a total row that sums only when every basin has a
    ''' value.
    ''' </summary>
    Private Shared Sub BuildIndependentResults(ByVal b As Workbook, ByVal counts As Integer())
        Dim count As Integer = counts(0), last As Integer = count + 6
        ' The formatted range extends three rows past the last total row; for counts {3, 5, 2},
        ' that is 28.
        Dim lastResultRow As Integer = counts.Sum() + 18
        Dim ls As Worksheet = Sheet(b, "LS_산출"), vm As Worksheet = Sheet(b, "VM_산출"), er As Worksheet = Sheet(b, "토양침식량")
        Dim dd As Worksheet = Sheet(b, "전달률_단위중량"), flow As Worksheet = Sheet(b, "토사유출량"), unit As Worksheet = Sheet(b, "원단위법")
        Sheet(b, "전중후비교")

        Heading(ls, {"유역명", "표고차 (m)", "수평길이 (m)", "경사각 θ (°)", "sinθ", "β", "m", "L", "S", "LS"}, lastResultRow, "θ=atan(표고차/수평길이). β=11.16sinθ/[3(sinθ)^0.8+0.56], m=β/(1+β). L=(λ/22.13)^m. S는 sinθ=0.09에서 분기.")
        Heading(vm, {"유역명", "면적 (ha)", "농경지 (ha)", "나지 (ha)", "영구초지 (ha)", "산림 (ha)", "불투수 (ha)", "수면 (ha)", "적용 VM", "입력 상태", "면적×VM (ha)"}, lastResultRow, "화천군 방식: K열=ROUND(Σ[토지이용별 면적(ha)×VM],3). 적용 VM=K열÷유역면적. 총 침식량에는 면적을 한 번만 적용합니다.")
        Heading(er, {"유역명", "면적 (ha)", "R", "K", "LS", "적용 VM", "침식량 (t/ha/회)", "침식량 (t/회)"}, lastResultRow, "총 침식량=R×K×LS×ROUND(Σ[토지이용 면적(ha)×VM],3). 단위면적 침식량=총 침식량÷유역면적.")
        Heading(dd, {"유역명", "면적 (ha)", "자갈 (%)", "모래 (%)", "극세사 (%)", "실트 (%)", "점토 (%)", "모래 비율", "세립분 비율", "Sand SDR (%)", "Clay SDR (%)", "유사전달률", "모래 P (%)", "단위중량 (t/㎥)", "검토"}, lastResultRow, "화천군 방식: Clay=100%, 전달률=MAX(50,(Sand+Clay)/2)/100. 단위중량의 P는 Sand 전달률이 아닌 실제 모래 구성비(자갈 제외 정규화)입니다.")
        Heading(flow, {"유역명", "면적 (ha)", "침식량 (t/회)", "유사전달률", "유출질량 (t/회)", "단위중량 (t/㎥)", "토사유출량 (㎥/회)", "입력 상태"}, lastResultRow, "토사유출량=침식량×유사전달률÷단위중량. 유역별 미입력·적용범위 초과 시 공란이며 총합도 미완료로 표시합니다.")
        Heading(unit, {"유역명", "면적 (ha)", "농경지 (ha)", "나지 (ha)", "영구초지 (ha)", "산림 (ha)", "불투수 (ha)", "수면 (ha)", "토사유출량 (㎥/년)", "입력 상태"}, lastResultRow, "토사유출량=Σ[토지이용별 면적(ha)×적용 원단위(㎥/ha/년)]. 나지 400, 농경지·초지 15, 산림 1을 적용합니다. 유사전달률·단위중량을 추가 적용하지 않습니다.")
        BuildUnitRateBasis(b)

        For s As Integer = 0 To 2
            count = counts(s) : last = count + 6
            Dim r0 As Integer = 7 + counts.Take(s).Sum() + s * 4, r1 As Integer = r0 + count - 1, input As String = "입력_" & Stages(s)
            For Each ws In {ls, vm, er, dd, flow, unit} : Put(ws, "A" & (r0 - 2), Stages(s)) : ws.Range("A" & (r0 - 2)).Font.Bold = True : Next
            For x As Integer = 0 To count - 1
                Dim r As Integer = r0 + x, rin As Integer = 7 + x
                For Each ws In {ls, vm, er, dd, flow, unit} : Form(ws, "A" & r, "='" & input & "'!A" & rin) : Next
                Form(ls, "B" & r, Lookup(input, "I", r, last)) : Form(ls, "C" & r, Lookup(input, "J", r, last))
                ' Example: height 10 m and length 100 m give θ ≈ 5.71° and sinθ ≈ 0.0995 (≥ 0.09,
                ' so S = 16.8 × 0.0995 − 0.5 ≈ 1.17). That gives β ≈ 1.07, m ≈ 0.52 and L =
                ' (100/22.13)^0.52 ≈ 2.18, so LS ≈ 2.56. A negative height or a zero length blanks
                ' the whole chain.
                Dim lsf As String() = {"=IF(COUNT(B{r}:C{r})<2,"""",IF(OR(B{r}<0,C{r}<=0),"""",ATAN(B{r}/C{r})*180/PI()))", "=IF(COUNT(D{r})=0,"""",SIN(D{r}*PI()/180))", "=IF(COUNT(E{r})=0,"""",11.16*E{r}/(3*E{r}^0.8+0.56))", "=IF(COUNT(F{r})=0,"""",F{r}/(1+F{r}))", "=IF(COUNT(C{r},G{r})<2,"""",(C{r}/22.13)^G{r})", "=IF(COUNT(E{r})=0,"""",IF(E{r}<0.09,10.8*E{r}+0.03,16.8*E{r}-0.5))", "=IF(COUNT(H{r}:I{r})<2,"""",H{r}*I{r})"}
                ' The seven formulas fill D..J in order (Col(f + 4)).
                For f As Integer = 0 To lsf.Length - 1 : Form(ls, Col(f + 4) & r, lsf(f).Replace("{r}", r.ToString())) : Next
                For c As Integer = 2 To 8
                    ' Input areas in m² are divided by 10,000 to get ha. Substring(1) strips the
                    ' leading "=" from Lookup so its expression can be nested.
                    Dim src As String = Lookup(input, Col(c), r, last) : Form(vm, Col(c) & r, "=IF(COUNT(" & src.Substring(1) & ")=0,"""",(" & src.Substring(1) & ")/10000)")
                Next
                ' Land-use hectares must add up to the basin area within 1e-6 ha, and all six VM
                ' coefficients in P7:P12 must be numeric and within 0..1.
                Form(vm, "J" & r, ("=IF(COUNTIFS('" & input & "'!A$7:A$" & last & ",A{r})<>1,""유역명 중복·누락"",IF(COUNT(B{r}:H{r})<7,""면적·토지이용 미입력"",IF(OR(B{r}<=0,MIN(C{r}:H{r})<0,ABS(SUM(C{r}:H{r})-B{r})>0.000001),""면적합계 확인"",IF(OR(COUNT('공통설정'!P$7:P$12)<6,MIN('공통설정'!P$7:P$12)<0,MAX('공통설정'!P$7:P$12)>1),""VM 계수 확인"",""정상""))))").Replace("{r}", r.ToString()))
                Form(vm, "K" & r, "=IF(J{r}<>""정상"","""",ROUND(C{r}*'공통설정'!P$7+D{r}*'공통설정'!P$8+E{r}*'공통설정'!P$9+F{r}*'공통설정'!P$10+G{r}*'공통설정'!P$11+H{r}*'공통설정'!P$12,3))".Replace("{r}", r.ToString()))
                Form(vm, "I" & r, "=IF(J{r}<>""정상"","""",K{r}/B{r})".Replace("{r}", r.ToString()))
                For Each item In {"B|VM_산출|B", "C|R_산출|G22", "D|K_산출|K" & r, "E|LS_산출|J", "F|VM_산출|I"}
                    ' Refs that contain a digit, such as G22 or K15, are used as they are.
                    ' Column-only refs get the current row appended.
                    Dim a As String() = item.Split("|"c), ref As String = If(a(2).Any(Function(c) Char.IsDigit(c)), a(2), a(2) & r)
                    Form(er, a(0) & r, "=IF(COUNT('" & a(1) & "'!" & ref & ")=0,"""",'" & a(1) & "'!" & ref & ")")
                Next
                Form(er, "G" & r, "=IF(COUNT(C{r}:F{r})<4,"""",PRODUCT(C{r}:F{r}))".Replace("{r}", r.ToString()))
                ' G is the per-hectare product R × K × LS × VM. H multiplies it back by area, so
                ' the total equals R × K × LS × the rounded weighted area.
                Form(er, "H" & r, "=IF(COUNT(B{r},G{r})<2,"""",B{r}*G{r})".Replace("{r}", r.ToString()))
                Form(dd, "B" & r, "=IF(COUNT('VM_산출'!B" & r & ")=0,"""",'VM_산출'!B" & r & ")")
                ' Grain sizes come from the stage sheet's K..O by row position (c + 8).
                For c As Integer = 3 To 7 : Form(dd, Col(c) & r, "=IF(COUNT('" & input & "'!" & Col(c + 8) & rin & ")=0,"""",'" & input & "'!" & Col(c + 8) & rin & ")") : Next
                ' The watershed area must fall within 0.1..1000 ha for the sand delivery curve to
                ' be used.
                Form(dd, "O" & r, "=IF(COUNT(B{r}:G{r})<6,""面積·입도 미입력"",IF(OR(MIN(C{r}:G{r})<0,ABS(SUM(C{r}:G{r})-100)>0.1,SUM(D{r}:G{r})<=0),""입도 구성비 확인"",IF(OR(B{r}<0.1,B{r}>1000),""SDR 도표범위 초과"",""정상"")))".Replace("面積", "면적").Replace("{r}", r.ToString()))
                ' The sand share excludes gravel. With sand 30, very fine sand 10, silt 20, clay
                ' 20 and gravel 20, it is 40/80 = 0.5.
                Form(dd, "H" & r, "=IF(O{r}<>""정상"","""",SUM(D{r}:E{r})/SUM(D{r}:G{r}))".Replace("{r}", r.ToString()))
                Form(dd, "I" & r, "=IF(COUNT(H{r})=0,"""",1-H{r})".Replace("{r}", r.ToString()))
                Form(dd, "J" & r, "=IF(O{r}<>""정상"","""",52.94*B{r}^(-0.2776))".Replace("{r}", r.ToString()))
                Form(dd, "K" & r, "=IF(O{r}<>""정상"","""",100)".Replace("{r}", r.ToString()))
                ' The clay side is fixed at 100 %, and the ratio has a floor of 50 %. At 10 ha,
                ' sand SDR = 52.94 × 10^−0.2776 ≈ 27.9, so L = max(50, 63.97) / 100 ≈ 0.640.
                Form(dd, "L" & r, "=IF(COUNT(J{r}:K{r})<2,"""",MAX(50,AVERAGE(J{r}:K{r}))/100)".Replace("{r}", r.ToString()))
                Form(dd, "M" & r, "=IF(COUNT(H{r})=0,"""",H{r}*100)".Replace("{r}", r.ToString()))
                ' The unit weight uses the sand share as a percentage. For M = 50, 0.82 × 52^0.13
                ' ≈ 1.37 t/m³.
                Form(dd, "N" & r, "=IF(COUNT(M{r})=0,"""",0.82*(M{r}+2)^0.13)".Replace("{r}", r.ToString()))
                For Each item In {"B|토양침식량|B", "C|토양침식량|H", "D|전달률_단위중량|L", "F|전달률_단위중량|N"}
                    Dim a As String() = item.Split("|"c), ref As String = "'" & a(1) & "'!" & a(2) & r
                    Form(flow, a(0) & r, "=IF(COUNT(" & ref & ")=0,""""," & ref & ")")
                Next
                ' The status reports the first failing stage in the chain — VM, K (same row), R,
                ' LS, then delivery. Mass and volume are computed only when the status is "계산됨".
                Form(flow, "H" & r, "=IF('VM_산출'!J{r}<>""정상"",'VM_산출'!J{r},IF('K_산출'!L{r}<>""정상"",'K_산출'!L{r},IF(COUNT('R_산출'!G22)=0,""강우자료 확인"",IF(COUNT('LS_산출'!J{r})=0,""사면자료 확인"",IF('전달률_단위중량'!O{r}<>""정상"",'전달률_단위중량'!O{r},""계산됨"")))))".Replace("{r}", r.ToString()).Replace("{sr}", rin.ToString()))
                Form(flow, "E" & r, "=IF(H{r}<>""계산됨"","""",C{r}*D{r})".Replace("{r}", r.ToString()))
                Form(flow, "G" & r, "=IF(H{r}<>""계산됨"","""",E{r}/F{r})".Replace("{r}", r.ToString()))
                ' Unit-rate areas are read by row position from input B..H and converted from m²
                ' to ha.
                For c As Integer = 2 To 8 : Form(unit, Col(c) & r, "=IF(COUNT('" & input & "'!" & Col(c) & rin & ")=0,"""",'" & input & "'!" & Col(c) & rin & "/10000)") : Next
                Form(unit, "J" & r, ("=IF(OR(A{r}="""",COUNTIFS('" & input & "'!A$7:A$" & last & ",A{r})<>1),""유역명 확인"",IF(COUNT(B{r}:H{r})<7,""면적·토지이용 미입력"",IF(OR(B{r}<=0,MIN(C{r}:H{r})<0,ABS(SUM(C{r}:H{r})-B{r})>0.000001),""면적합계 확인"",IF(COUNTIFS('원단위기준'!E$7:E$12,""정상"")<>6,""원단위기준 확인"",""계산됨""))))").Replace("{r}", r.ToString()))
                Dim products As New List(Of String)
                ' C..H are paired with rows 7..12 of the basis sheet (c + 4). This holds only
                ' while LandNames, the input columns and the basis rows share one order.
                For c As Integer = 3 To 8 : products.Add(Col(c) & r & "*'원단위기준'!C$" & (c + 4)) : Next
                Form(unit, "I" & r, "=IF(J" & r & "<>""계산됨"",""""," & String.Join("+", products) & ")")
            Next
            For Each item In {"토사유출량|G|H", "토양침식량|H|A", "원단위법|I|J"}
                Dim a As String() = item.Split("|"c), ws As Worksheet = Sheet(b, a(0)), total As String = a(1) & r0 & ":" & a(1) & r1
                ' The sum appears only when the number of numeric cells equals the basin count.
                ' Otherwise the status cell gives the number still missing, e.g. "미완료: 2개 유역 확인".
                Put(ws, "A" & (r1 + 1), "합계") : Form(ws, a(1) & (r1 + 1), "=IF(COUNT(" & total & ")<>" & count & ","""",SUM(" & total & "))")
                If a(2) <> "A" Then Form(ws, a(2) & (r1 + 1), "=IF(COUNT(" & total & ")=" & count & ",""완료"",""미완료: ""&(" & count & "-COUNT(" & total & "))&""개 유역 확인"")")
            Next
        Next

        BuildStageComparison(b, counts)
        flow.Columns(8).ColumnWidth = 33 : vm.Columns(10).ColumnWidth = 30 : dd.Columns(15).ColumnWidth = 28 : unit.Columns(10).ColumnWidth = 28
        flow.Range("D7:D" & lastResultRow).NumberFormat = "0.0%" : dd.Range("H7:I" & lastResultRow).NumberFormat = "0.0%" : dd.Range("L7:L" & lastResultRow).NumberFormat = "0.0%"
    End Sub
    ''' <summary>
    ''' Writes the six editable unit rates in LandNames order in rows 7..12. A row is "정상" only with
    ''' a non-negative numeric rate and a non-blank basis, and the unit-rate method needs all six
    ''' rows to be "정상".
    ''' </summary>
    Private Shared Sub BuildUnitRateBasis(ByVal b As Workbook)
        Dim s As Worksheet = Sheet(b, "원단위기준")
        Heading(s, {"입력 토지이용", "적용 분류", "적용 원단위 (㎥/ha/년)", "적용 근거·가정", "검토"}, 20, "출처: 사용자 제공 토사유출 원단위 표. 노란 C:D열은 현장 적용값과 근거입니다. 나지는 사용자 지정값 400을 적용합니다.")
        Dim categories As String() = {"배벌지·초지", "나지·황폐지", "배벌지·초지", "산림", "비침식면", "수면"}, values As Integer() = {15, 400, 15, 1, 0, 0}, notes As String() = {"사용자 지정: 농경지를 초지로 분류하여 15 적용", "제공 표의 나지·황폐지 200~400 중 사용자 지정 400 적용", "제공 표의 배벌지·초지 15: 식재 완료, 활착 전", "제공 표의 산림 1", "표에 없음: 불투수면의 직접 토사 발생 0 가정", "표에 없음: 수면의 직접 토사 발생 0 가정"}
        For i As Integer = 0 To 5
            Dim r As Integer = i + 7
            Put(s, "A" & r, LandNames(i)) : Put(s, "B" & r, categories(i)) : Put(s, "C" & r, values(i)) : Put(s, "D" & r, notes(i)) : Yellow(s, "C" & r & ":D" & r)
            Form(s, "E" & r, "=IF(COUNT(C{r})<1,""원단위 누락"",IF(C{r}<0,""원단위 확인"",IF(D{r}="""",""근거 누락"",""정상"")))".Replace("{r}", r.ToString()))
        Next
        ValidateDecimal(s, "C7:C12", 0, 1000000) : s.Columns(4).ColumnWidth = 58 : s.Range("D7:D12").WrapText = True : s.Rows("7:12").RowHeight = 35 : s.PageSetup.FitToPagesTall = 1
        s.Range("A15:E17").Merge() : s.Range("A15").WrapText = True : Put(s, "A15", "배벌지·초지는 식재 완료 후 활착 전, 택벌지는 활착이 어느 정도 진행된 상태입니다. 농경지와 영구초지는 15, 나지는 400을 적용하여 결과값 하나를 산정합니다.")
        s.Range("A19:E20").Merge() : s.Range("A19").WrapText = True : Put(s, "A19", "근거: 사용자 제공 원단위 표(나지·황폐지 200~400, 배벌지·초지 15, 택벌지 2, 산림 1). 원문 출판물 정보는 제공되지 않았습니다.")
    End Sub


    Private Shared Function Col(ByVal i As Integer) As String
        ' Maps 1 to A and 26 to Z. It yields a single letter only, and FlushFormulas parses
        ' addresses under the same one-letter assumption.
        Return ChrW(64 + i).ToString()
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match on the sheet name; returns Nothing when no sheet matches.
    ''' </summary>
    Public Shared Function Sheet(ByVal b As Workbook, ByVal name As String) As Worksheet
        For Each s As Worksheet In b.Worksheets
            If s.Name = name Then Return s
        Next
        Return Nothing
    End Function

    Private Shared Function Add(ByVal b As Workbook, ByVal name As String) As Worksheet
        ' New sheets are appended after the current last sheet, so the call order sets the tab
        ' order.
        Dim s As Worksheet = CType(b.Worksheets.Add(, b.Worksheets(b.Worksheets.Count)), Worksheet)
        s.Name = name
        Return s
    End Function

    Private Shared Sub Put(ByVal s As Worksheet, ByVal cell As String, ByVal value As Object)
        s.Range(cell).Value2 = value
    End Sub

    ''' <summary>
    ''' Process-wide formula queue, keyed by sheet name and then by cell address. When it is
    ''' Nothing, Form writes immediately. The calculate paths set it, and FlushFormulas or their
    ''' Finally blocks reset it.
    ''' </summary>
    Private Shared pending As Dictionary(Of String, Dictionary(Of String, String))

    ''' <summary>
    ''' Later calls for the same cell replace earlier queued formulas. Addresses must be one column
    ''' letter followed by a row number, because FlushFormulas splits them that way.
    ''' </summary>
    Private Shared Sub Form(ByVal s As Worksheet, ByVal cell As String, ByVal value As String)
        If pending Is Nothing Then
            s.Range(cell).Formula = value
            Return
        End If
        Dim name As String = s.Name
        If Not pending.ContainsKey(name) Then pending.Add(name, New Dictionary(Of String, String))
        pending(name)(cell) = value
    End Sub

    ''' <summary>
    ''' For each sheet, the target block spans from A1 to the larger of the used range and the
    ''' furthest queued cell. It reads the block's existing formulas as a 1-based array, overlays
    ''' the queue, and writes the array back in one assignment, which keeps headings and notes
    ''' intact. For example, queued cells J40 and C7 on a sheet used to row 30 give A1:J40.
    ''' </summary>
    Private Shared Sub FlushFormulas(ByVal b As Workbook)
        For Each item In pending
            Dim s As Worksheet = Sheet(b, item.Key), rows As Integer = s.UsedRange.Rows.Count, cols As Integer = s.UsedRange.Columns.Count
            For Each key In item.Value.Keys
                rows = Math.Max(rows, Integer.Parse(key.Substring(1)))
                cols = Math.Max(cols, AscW(key(0)) - 64)
            Next
            Dim rng As Range = s.Range("A1:" & Col(cols) & rows), f(,) As Object = CType(rng.Formula, Object(,))
            For Each fm In item.Value
                f(Integer.Parse(fm.Key.Substring(1)), AscW(fm.Key(0)) - 64) = fm.Value
            Next
            rng.Formula = f
        Next
        pending = Nothing
    End Sub

    Private Shared Sub Heading(ByVal s As Worksheet, ByVal headers As String(), ByVal last As Integer, Optional ByVal note As String = "")
        Dim c As Integer = headers.Length
        ' The title comes from the sheet name with underscores shown as spaces. Rows 1-2 and 3-4
        ' are merged across the header width.
        s.Range("A1:" & Col(c) & "2").Merge() : Put(s, "A1", s.Name.Replace("_", " ")) : s.Range("A1").Font.Size = 19 : s.Range("A1").Font.Bold = True
        s.Range("A3:" & Col(c) & "4").Merge() : Put(s, "A3", note) : s.Range("A3").WrapText = True : s.Range("A3").Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(113, 83, 32))
        Dim values(0, c - 1) As Object
        For i As Integer = 0 To c - 1 : values(0, i) = headers(i) : Next
        s.Range("A6:" & Col(c) & "6").Value2 = values
        ' Formatting covers at least through row 7, even when last is smaller.
        s.Range("A1:" & Col(c) & Math.Max(7, last)).Font.Name = "맑은 고딕"
        s.Range("A6:" & Col(c) & "6").Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(222, 234, 228)) : s.Range("A6:" & Col(c) & "6").Font.Bold = True : s.Range("A6:" & Col(c) & "6").WrapText = True : s.Rows(6).RowHeight = 46
        s.Range("A7:" & Col(c) & Math.Max(7, last)).RowHeight = 23
        s.Range("A6:" & Col(c) & Math.Max(7, last)).Borders.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(214, 224, 219))
        s.Range("A:" & Col(c)).ColumnWidth = 16 : s.Range("B7:" & Col(c) & Math.Max(7, last)).NumberFormat = "#,##0.0000;-#,##0.0000;0.0000"
        s.PageSetup.Orientation = XlPageOrientation.xlLandscape
        s.PageSetup.Zoom = False
        s.PageSetup.FitToPagesWide = 1
        ' The sheet prints one page wide with any height, and rows 1-6 repeat on each page.
        s.PageSetup.FitToPagesTall = False
        s.PageSetup.PrintTitleRows = "$1:$6"
        s.PageSetup.PrintArea = "$A$1:$" & Col(c) & "$" & Math.Max(7, last)
    End Sub

    Private Shared Sub Yellow(ByVal s As Worksheet, ByVal address As String)
        s.Range(address).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(255, 248, 222))
    End Sub

    ''' <summary>
    ''' Existing validation is deleted first, because adding one to a range that already has
    ''' validation would fail. With integerOnly, whole numbers are required; blanks are allowed.
    ''' </summary>
    Private Shared Sub ValidateDecimal(ByVal s As Worksheet, ByVal address As String, ByVal min As Double, ByVal max As Double, Optional ByVal integerOnly As Boolean = False)
        With s.Range(address).Validation
            .Delete()
            .Add(If(integerOnly, XlDVType.xlValidateWholeNumber, XlDVType.xlValidateDecimal), XlDVAlertStyle.xlValidAlertStop, XlFormatConditionOperator.xlBetween, min, max)
            .IgnoreBlank = True : .ShowError = True : .ErrorTitle = "입력 범위 확인"
            .ErrorMessage = min & " ~ " & max & " 범위로 입력하세요."
        End With
    End Sub

    ''' <summary>
    ''' Builds the legacy input: one shared soil sheet with rainfall and VM settings on the right,
    ''' plus three stage sheets whose names follow the soil sheet. CreateStageInput also uses it as
    ''' a scaffold.
    ''' </summary>
    Private Shared Function CreateLegacyInput(ByVal app As Application, ByVal count As Integer) As Workbook
        If count < 1 OrElse count > 500 Then Throw New ArgumentException("유역 수는 1~500개입니다.")
        Dim b As Workbook = Nothing, oldEvents As Boolean = app.EnableEvents, oldScreen As Boolean = app.ScreenUpdating
        Try
            app.EnableEvents = False : app.ScreenUpdating = False
            b = app.Workbooks.Add(XlWBATemplate.xlWBATWorksheet)
            Dim s As Worksheet = CType(b.Worksheets(1), Worksheet)
            s.Name = "공통_토양"
            Dim last As Integer = count + 6
            Heading(s, SoilHeaders, last, "노란 칸 입력. 토양자료는 개발 전·중·후 공통입니다. 오른쪽 L열부터 강우자료·공통 설정을 작성하세요.")
            s.Range("A7:A" & last).NumberFormat = "@" : Yellow(s, "A7:I" & last)
            ' Default basin names are "유역1", "유역2" and so on. The stage sheets link to these
            ' cells.
            For r As Integer = 7 To last : Put(s, "A" & r, "유역" & (r - 6)) : Next
            Dim t As ListObject = s.ListObjects.Add(XlListObjectSourceType.xlSrcRange, s.Range("A6:I" & last), , XlYesNoGuess.xlYes)
            t.Name = "WSSoil" : t.TableStyle = "TableStyleLight9" : t.HeaderRowRange.Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black)
            ValidateDecimal(s, "B7:G" & last, 0, 100) : ValidateDecimal(s, "H7:H" & last, 1, 4, True) : ValidateDecimal(s, "I7:I" & last, 1, 6, True)

            Put(s, "L1", "R 산정용 강우강도") : Put(s, "L3", "같은 관측소·재현기간의 10분~24시간 자료") : Put(s, "L6", "지속시간 (min)") : Put(s, "M6", "강우강도 (mm/hr)")
            Dim durations As Integer() = {10, 30, 60, 120, 180, 240, 300, 360, 540, 720, 1080, 1440}
            For i As Integer = 0 To 11 : Put(s, "L" & (i + 7), durations(i)) : Next
            Yellow(s, "M7:M18") : ValidateDecimal(s, "M7:M18", 0, 100000)
            Put(s, "L20", "관측소·자료출처") : Put(s, "L21", "재현기간 (년)") : Put(s, "L22", "사업명") : Yellow(s, "M20:M22")

            Put(s, "O1", "토지이용별 VM") : Put(s, "O6", "토지이용") : Put(s, "P6", "VM")
            Dim vmValues As Double() = {0.02, 0.8, 0.01, 0.01, 0, 0}
            ' Default VM values go in LandNames order in P7:P12, which is where the VM formulas
            ' read them.
            For i As Integer = 0 To 5 : Put(s, "O" & (i + 7), LandNames(i)) : Put(s, "P" & (i + 7), vmValues(i)) : Next
            Yellow(s, "P7:P12") : ValidateDecimal(s, "P7:P12", 0, 1)

            s.Range("L24:P26").Merge() : Put(s, "L24", "VM은 예시 기본값입니다. 현장 조건에 맞게 확인하세요. RUSLE는 단일호우(㎥/회), 원단위법은 연간(㎥/년)입니다.")
            s.Range("L24").WrapText = True
            s.Range("L28:P31").Merge() : Put(s, "L28", "근거: 행정안전부 재해영향평가 실무지침(2023.08) 4.3.3. K는 극세사+실트≤70%에 적용. 전달률은 TRB 모래·점토 곡선(실트는 점토), 단위중량은 Lane & Koelzer 식을 사용합니다.") : s.Range("L28").WrapText = True
            Put(s, "L33", "https://law.go.kr/LSW/flDownload.do?flSeq=132232153")
            s.Range("L:P").ColumnWidth = 21 : s.Range("L6:M6").Font.Bold = True : s.Range("O6:P6").Font.Bold = True
            ' A fresh ConfigureIdf clears L6:N18 and replaces the direct intensity table written
            ' above with the coefficient-entry layout. Computed intensities then sit in rows
            ' 37..48.
            ConfigureIdf(s, True) : s.PageSetup.PrintArea = "$A$1:$P$" & Math.Max(54, last)

            For Each stage In Stages
                Dim stageSheet As Worksheet = Add(b, "입력_" & stage)
                Heading(stageSheet, InputHeaders, last, "면적은 ㎡. 사용하지 않는 토지이용은 0 입력. 해당 단계 전체가 미작성일 때는 계산하지 않습니다. 원단위법은 K열과 L열을 작성하세요.")
                Yellow(stageSheet, "B7:L" & last)
                stageSheet.Range("L7:L" & last).NumberFormat = "@"
                stageSheet.Columns(12).ColumnWidth = 32
                ' pending is Nothing here, so these links are written directly.
                For r As Integer = 7 To last : Form(stageSheet, "A" & r, "='공통_토양'!A" & r) : Next
                ValidateDecimal(stageSheet, "B7:K" & last, 0, 1000000000000.0#)
                Dim table As ListObject = stageSheet.ListObjects.Add(XlListObjectSourceType.xlSrcRange, stageSheet.Range("A6:L" & last), , XlYesNoGuess.xlYes)
                table.Name = "WS" & stage : table.TableStyle = "TableStyleLight9" : table.HeaderRowRange.Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black)
            Next
            ' Version "3" marks the current legacy order, which UsesIdf and NormalizeLandOrder
            ' read.
            b.Names.Add("WS_SedimentInput", "=""3""", False)
            s.Activate() : app.ActiveWindow.DisplayGridlines = False
            Return b
        Catch
            If b IsNot Nothing Then b.Close(False)
            Throw
        Finally
            app.EnableEvents = oldEvents : app.ScreenUpdating = oldScreen
        End Try
    End Function

    Public Shared Function IsInput(ByVal b As Workbook) As Boolean
        If b Is Nothing Then Return False
        ' A soil or settings sheet plus the input name is enough. The version value is not checked
        ' here, and a missing name is caught as False.
        Try : Return (Sheet(b, "공통_토양") IsNot Nothing OrElse Sheet(b, "공통설정") IsNot Nothing) AndAlso b.Names.Item("WS_SedimentInput") IsNot Nothing : Catch : Return False : End Try
    End Function

    Private Shared Function UsesIdf(ByVal b As Workbook) As Boolean
        Try
            Dim value As String = CStr(b.Names.Item("WS_SedimentInput").RefersTo)
            ' Only versions "2" and "3" carry coefficient-based rainfall. Version "1" keeps direct
            ' intensities in rows 7..18.
            Return value = "=""2""" OrElse value = "=""3"""
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on the copied result sheets. Versions "1" and "2" store land use in an older column
    ''' order; it is verified by header text and rewritten into LandNames order, both in C..H of
    ''' each stage sheet and in the VM list O7:P12. Version "3" is only verified. Any header
    ''' mismatch throws instead of guessing.
    ''' </summary>
    Private Shared Sub NormalizeLandOrder(ByVal b As Workbook, ByVal source As Workbook, ByVal last As Integer)
        Dim version As String = CStr(source.Names.Item("WS_SedimentInput").RefersTo)
        If version <> "=""1""" AndAlso version <> "=""2""" AndAlso version <> "=""3""" Then Throw New InvalidDataException("지원하지 않는 입력자료 버전입니다. 새 양식을 생성하세요.")
        Dim legacy As Boolean = version <> "=""3"""
        Dim legacyNames As String() = {"불투수", "수계", "삼림", "영구초지", "농경지", "나지"}
        ' The new column c takes old position fromLegacy(c). For example, farmland (new 1st) comes
        ' from old 5th, and impervious (new 5th) from old 1st.
        Dim fromLegacy As Integer() = {5, 6, 4, 3, 1, 2}
        For Each stage In Stages
            Dim ws As Worksheet = Sheet(b, "입력_" & stage)
            For i As Integer = 0 To 5
                Dim expected As String = If(legacy, legacyNames(i), LandNames(i)) & " (㎡)"
                If CStr(ws.Cells(6, i + 3).Value2) <> expected Then Throw New InvalidDataException(ws.Name & ": 토지이용 열의 순서가 양식과 다릅니다. 새 양식에 항목별로 복사하세요.")
            Next
            If legacy Then
                ' Value2 returns a 1-based array, hence the index r + 1, while the 0-based target
                ' array can still be assigned back.
                Dim values As Object(,) = CType(ws.Range("C7:H" & last).Value2, Object(,)), normalized(last - 7, 5) As Object
                For r As Integer = 0 To last - 7
                    For c As Integer = 0 To 5 : normalized(r, c) = values(r + 1, fromLegacy(c)) : Next
                Next
                ws.Range("C7:H" & last).Value2 = normalized
                For i As Integer = 0 To 5 : ws.Cells(6, i + 3).Value2 = LandNames(i) & " (㎡)" : Next
            End If
        Next
        Dim common As Worksheet = Sheet(b, "공통_토양")
        For i As Integer = 0 To 5
            If CStr(common.Cells(i + 7, 15).Value2) <> If(legacy, legacyNames(i), LandNames(i)) Then Throw New InvalidDataException("공통_토양: VM 항목 순서가 양식과 다릅니다.")
        Next
        If legacy Then
            Dim v As Object(,) = CType(common.Range("P7:P12").Value2, Object(,))
            For i As Integer = 0 To 5
                Put(common, "O" & (i + 7), LandNames(i)) : Put(common, "P" & (i + 7), v(fromLegacy(i), 1))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds one intensity expression for the coefficients in column c (M or N) and the duration
    ''' cell t in minutes. Row 9 names the formula, rows 11..13 hold A, B and n, and rows 11..17
    ''' hold the seven log-polynomial coefficients. Each form returns blank when coefficients are
    ''' missing or a denominator is not positive.
    ''' </summary>
    Private Shared Function IdfExpression(ByVal c As String, ByVal t As String) As String
        Dim a As String = "$" & c & "$11", b As String = "$" & c & "$12", n As String = "$" & c & "$13", fn As String = "$" & c & "$9"
        Dim log As String = "$" & c & "$17"
        ' Horner form: starting with the coefficient in row 17, each step multiplies by ln(t/60)
        ' and adds the next lower row, ending at row 11. This gives a + b·x + … + g·x⁶ with x =
        ' ln(hours).
        For i As Integer = 16 To 11 Step -1
            log = "(" & log & "*LN(" & t & "/60)+$" & c & "$" & i & ")"
        Next
        Dim missing2 As String = "COUNT(" & a & ":" & b & ")<2", missing3 As String = "COUNT(" & a & ":" & n & ")<3"
        Dim talbot As String = "IF(OR(" & missing2 & "," & a & "<=0," & t & "+" & b & "<=0),""""," & a & "/(" & t & "+" & b & "))"
        Dim sherman As String = "IF(OR(" & missing2 & "," & a & "<=0),""""," & a & "/" & t & "^" & b & ")"
        Dim japanese As String = "IF(OR(" & missing2 & "," & a & "<=0,SQRT(" & t & ")+" & b & "<=0),""""," & a & "/(SQRT(" & t & ")+" & b & "))"
        Dim general As String = "IF(OR(" & missing3 & "," & a & "<=0," & t & "^" & n & "+" & b & "<=0),""""," & a & "/(" & t & "^" & n & "+" & b & "))"
        Dim fullLog As String = "IF(COUNT($" & c & "$11:$" & c & "$17)<7,"""",EXP(" & log & "))"
        ' An unknown or blank formula name falls through to blank.
        Return "IF(" & fn & "=""Talbot""," & talbot & ",IF(" & fn & "=""Sherman""," & sherman & ",IF(" & fn & "=""Japanese""," & japanese & ",IF(" & fn & "=""General""," & general & ",IF(" & fn & "=""전대수 6차""," & fullLog & ","""")))))"
    End Function

    ''' <summary>
    ''' With fresh set, writes the coefficient-entry block and its list validations. In every case
    ''' it fills the duration list from row 37 with intensity and status formulas. hwacheon selects
    ''' 11 durations (and clears row 48), a strict "&lt;" split and rounding to 2 decimals.
    ''' </summary>
    Private Shared Sub ConfigureIdf(ByVal s As Worksheet, ByVal fresh As Boolean, Optional ByVal hwacheon As Boolean = False)
        If fresh Then
            s.Range("L6:N18").ClearContents() : s.Range("M7:M18").Validation.Delete() : s.Range("L6:N18").Interior.Pattern = XlPattern.xlPatternNone
            Put(s, "L1", "강우강도식 계수 입력") : Put(s, "L3", "기존 강우강도식의 같은 관측소·재현기간 계수")
            Put(s, "L6", "항목") : Put(s, "M6", "전기간 / 단기") : Put(s, "N6", "장기")
            Put(s, "L7", "적용 방식") : Put(s, "M7", "전기간")
            Put(s, "L8", "분리시간 (분)") : Put(s, "M8", 120)
            Put(s, "L9", "강우강도식") : Put(s, "M9", "General") : Put(s, "N9", "General") : Put(s, "L10", "계수 ↓ / 시간 단위 →") : Put(s, "M10", "분 (전대수는 시간)") : s.Rows(10).RowHeight = 34
            Dim labels As String() = {"A / a", "B / b", "n (General) / c", "d (전대수)", "e (전대수)", "f (전대수)", "g (전대수)"}
            For i As Integer = 0 To 6 : Put(s, "L" & (11 + i), labels(i)) : Next
            Yellow(s, "M7:M9") : Yellow(s, "N9") : Yellow(s, "M11:N17")
            With s.Range("M7").Validation : .Add(XlDVType.xlValidateList, , , "전기간,장단기") : .ShowError = True : End With
            With s.Range("M9:N9").Validation : .Add(XlDVType.xlValidateList, , , "Talbot,Sherman,Japanese,General,전대수 6차") : .ShowError = True : End With
            ValidateDecimal(s, "M8", 10, 1440) : s.Range("M11:N17").NumberFormat = "0.0000000000"
            s.Range("L35:N35").Merge() : Put(s, "L35", "자동 계산 강우강도 · 직접 입력하지 않습니다") : Put(s, "L36", "지속시간 (분)") : Put(s, "M36", "강우강도 (mm/hr)") : Put(s, "N36", "계수 검토")
            s.Range("L50:P53").Merge() : Put(s, "L50", "Talbot: I=A/(t+B), Sherman: I=A/t^B, Japanese: I=A/(√t+B), General: I=A/(t^n+B). 위 4식의 t는 분. 전대수: I=exp[a+b·ln(h)+c·ln(h)^2+…+g·ln(h)^6], h=t/60(시간). 장단기는 t≤분리시간에 단기식을 적용. 전대수의 0 계수도 반드시 입력합니다.") : s.Range("L50").WrapText = True
            s.Range("L6:N6").Font.Bold = True : s.Range("L36:N36").Font.Bold = True : s.Range("L6:N6").WrapText = True : s.Range("L10:N10").WrapText = True : s.Range("M37:M48").Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(235, 243, 247)) : s.Range("M37:M48").NumberFormat = "0.0000"
        End If
        Dim durations As Integer() = If(hwacheon, New Integer() {10, 30, 60, 120, 180, 360, 540, 720, 900, 1080, 1440}, New Integer() {10, 30, 60, 120, 180, 240, 300, 360, 540, 720, 1080, 1440})
        If hwacheon Then s.Range("L48:N48").ClearContents()
        For i As Integer = 0 To durations.Length - 1
            Dim row As Integer = 37 + i, ref As String = "L" & row
            Put(s, ref, durations(i))
            Dim fullOrShort As String = IdfExpression("M", ref), longTerm As String = IdfExpression("N", ref)
            ' With split time 360 and the 360-minute row, hwacheon compares 360 < 360 and uses the
            ' long-term coefficients in column N. Otherwise 360 <= 360 uses the short-term
            ' coefficients in column M. A split outside 10..1440 gives blank.
            Dim calculation As String = "IF($M$7=""전기간""," & fullOrShort & ",IF(AND($M$7=""장단기"",COUNT($M$8)=1,$M$8>=10,$M$8<=1440),IF(" & ref & If(hwacheon, "<", "<=") & "$M$8," & fullOrShort & "," & longTerm & "),""""))"
            ' Rounding is applied only to a numeric result, so the blank text stays blank.
            If hwacheon Then calculation = "IF(ISNUMBER(" & calculation & "),ROUND(" & calculation & ",2),"""")"
            Form(s, "M" & row, "=IFERROR(" & calculation & ","""")")
            Form(s, "N" & row, "=IF(COUNT(M" & row & ")=0,""식·필수 계수 확인"",IF(M" & row & "<=0,""강우강도 확인"",""정상""))")
        Next
    End Sub

    Public Shared Function IsResult(ByVal b As Workbook) As Boolean
        If b Is Nothing Then Return False
        Try : Return Sheet(b, "전중후비교") IsNot Nothing AndAlso b.Names.Item("WS_SedimentResult") IsNot Nothing : Catch : Return False : End Try
    End Function

    ''' <summary>
    ''' Finds the last non-empty cell in column A from the bottom. A result below 7 means no data
    ''' rows, and above 506 means more than 500 basins; both throw.
    ''' </summary>
    Private Shared Function LastInput(ByVal s As Worksheet) As Integer
        Dim last As Integer = CInt(s.Cells(s.Rows.Count, 1).End(XlDirection.xlUp).Row)
        If last < 7 OrElse last > 506 Then Throw New InvalidDataException(s.Name & ": 유역 수는 1~500개여야 합니다.")
        Return last
    End Function

    ''' <summary>
    ''' Stage inputs go to CalculateStages. Other recognised inputs follow the legacy path, where
    ''' all three stages share the soil sheet's basin rows and the same count. The same value-copy,
    ''' buffering, flush and full-recalculation sequence applies, with state restored in Finally.
    ''' </summary>
    Public Shared Function Calculate(ByVal app As Application, ByVal source As Workbook) As Workbook
        If IsStageInput(source) Then Return CalculateStages(app, source)
        If Not IsInput(source) Then Throw New InvalidDataException("토사유출량 > 입력자료 만들기에서 생성한 파일을 선택하세요.")
        Dim oldEvents As Boolean = app.EnableEvents, oldScreen As Boolean = app.ScreenUpdating, oldCalculation As XlCalculation = app.Calculation, result As Workbook = Nothing
        Try
            app.EnableEvents = False : app.ScreenUpdating = False
            Dim basinCount As Integer = LastInput(Sheet(source, "공통_토양")) - 6, last As Integer = basinCount + 6
            For Each stage In Stages
                Dim s As Worksheet = Sheet(source, "입력_" & stage)
                ' Each stage sheet must end on the same row as the soil sheet, because results
                ' pair basins by row position.
                If s Is Nothing OrElse LastInput(s) <> last Then Throw New InvalidDataException(stage & ": 공통 토양자료와 유역 행 수를 맞추세요.")
            Next
            source.Application.Calculate()

            result = app.Workbooks.Add(XlWBATemplate.xlWBATWorksheet)
            CType(result.Worksheets(1), Worksheet).Name = "전중후비교"
            For Each name In {"토사유출량", "토양침식량", "R_산출", "K_산출", "LS_산출", "VM_산출", "전달률_단위중량", "원단위법"}
                Add(result, name)
            Next

            For Each name In {"공통_토양", "입력_개발전", "입력_개발중", "입력_개발후"}
                Sheet(source, name).Copy(, result.Worksheets(result.Worksheets.Count))
                With Sheet(result, name) : .UsedRange.Value2 = .UsedRange.Value2 : End With
            Next
            app.Calculation = XlCalculation.xlCalculationManual
            ' Runs before any formulas are queued, so the formulas read the normalised column
            ' order.
            NormalizeLandOrder(result, source, last)
            pending = New Dictionary(Of String, Dictionary(Of String, String))
            Dim idf As Boolean = UsesIdf(source)
            ' Only coefficient-based versions get the computed intensity rows, and BuildRain then
            ' reads rows 37..48.
            If idf Then ConfigureIdf(Sheet(result, "공통_토양"), False)
            BuildRain(result, idf) : BuildK(result, last) : BuildStageResults(result, basinCount) : FlushFormulas(result)
            result.Names.Add("WS_SedimentResult", "=""1""", False)
            Try : result.Names.Item("WS_SedimentInput").Delete() : Catch : End Try
            app.CalculateFull() : If result.LinkSources(XlLink.xlExcelLinks) IsNot Nothing Then Throw New InvalidDataException("결과 파일에 외부 참조가 발견되었습니다.")
            Dim comparison As Worksheet = Sheet(result, "전중후비교")
            ' Assigning one value to A3:F4 overwrites the merged note that Heading placed there.
            comparison.Range("A3:F4").Value2 = "입력: " & source.Name & " / RUSLE 단일호우 ㎥/회, 원단위법 ㎥/년. 서로 기간이 달라 직접 차이를 비교하지 않습니다."
            comparison.Activate() : app.ActiveWindow.DisplayGridlines = False
            Return result
        Catch
            If result IsNot Nothing Then result.Close(False)
            Throw
        Finally
            pending = Nothing
            app.Calculation = oldCalculation : app.EnableEvents = oldEvents : app.ScreenUpdating = oldScreen
        End Try
    End Function

    ''' <summary>
    ''' Legacy variant of BuildStageRain: 12 durations (rows 7..18) and unit energy left unrounded.
    ''' ΣE therefore needs all 12 rows to be "정상".
    ''' </summary>
    Private Shared Sub BuildRain(ByVal b As Workbook, ByVal coefficientMode As Boolean)
        Dim s As Worksheet = Sheet(b, "R_산출")
        Heading(s, {"지속시간 (min)", "시간 (hr)", "강우강도 (mm/hr)", "누가강우량 P (mm)", "증분 ΔP (mm)", "e (10⁷ J/ha/mm)", "E (10⁷ J/ha)", "입력 상태"}, 25, "e=0.029[1−0.72 exp(−0.05 I)], E=e×ΔP, R=ΣE×I30. 30분 강우강도는 입력자료의 30분 행을 사용합니다.")
        For r As Integer = 7 To 18
            Dim row As Integer = If(coefficientMode, r + 30, r)
            Form(s, "A" & r, "='공통_토양'!L" & row) : Form(s, "B" & r, "=A" & r & "/60")
            Form(s, "C" & r, "=IF(COUNT('공통_토양'!M" & row & ")=0,"""",'공통_토양'!M" & row & ")")
            Form(s, "D" & r, "=IF(COUNT(C" & r & ")=0,"""",B" & r & "*C" & r & ")")
            Form(s, "E" & r, If(r = 7, "=IF(COUNT(D7)=0,"""",D7)", "=IF(COUNT(D" & (r - 1) & ":D" & r & ")<2,"""",D" & r & "-D" & (r - 1) & ")"))
            Form(s, "F" & r, "=IF(COUNT(C" & r & ")=0,"""",0.029*(1-0.72*EXP(-0.05*C" & r & ")))")
            Form(s, "G" & r, "=IF(COUNT(E" & r & ":F" & r & ")<2,"""",E" & r & "*F" & r & ")")
            Form(s, "H" & r, "=IF(COUNT(C" & r & ":G" & r & ")<5,""강우자료 누락"",IF(OR(C" & r & "<0,E" & r & "<0,A" & r & "<>" & (New Integer() {10, 30, 60, 120, 180, 240, 300, 360, 540, 720, 1080, 1440})(r - 7) & "),""강우자료 확인"",""정상""))")
        Next
        Put(s, "F20", "ΣE") : Form(s, "G20", "=IF(COUNTIFS(H7:H18,""정상"")<>12,"""",SUM(G7:G18))")
        Put(s, "F22", "최종 R") : Form(s, "G22", "=IF(COUNT(G20,C8)<2,"""",G20*C8)")
        Put(s, "A25", "R 단위: 10⁷ J/ha·mm/hr. K와 같은 지침 단위계 사용. 적용식: 2023.08 실무지침 p.147.")
        s.Columns(8).ColumnWidth = 25
        If coefficientMode Then
            s.Range("A27:H29").Merge() : Put(s, "A27", "강우강도는 공통_토양의 강우강도식·계수로 계산합니다. Talbot/Sherman/Japanese/General은 분, 전대수 6차는 자연로그 ln(시간)을 사용합니다. 식별 계수와 장·단기 분리시간은 입력자료 사본에 보존됩니다. 강우강도는 중간 반올림 없이 R에 반영합니다.") : s.Range("A27").WrapText = True : s.PageSetup.PrintArea = "$A$1:$H$29"
        End If
    End Sub


    ''' <summary>
    ''' One K row per basin in rows 7..last, shared by all three stages. Soil comes from the soil
    ''' sheet B..F and G..I (Col(c − 1)), and names must be unique across the whole list.
    ''' </summary>
    Private Shared Sub BuildK(ByVal b As Workbook, ByVal last As Integer)
        Dim s As Worksheet = Sheet(b, "K_산출")
        Heading(s, {"유역명", "자갈 (%)", "모래 (%)", "극세사 (%)", "실트 (%)", "점토 (%)", "M", "유기물 (%)", "S1", "P1", "K", "입력 상태"}, last + 3, "M=(실트+극세사)×(100−점토). K=1.32×[2.1×10⁻⁴(12−OM)M^1.14+3.25(S1−2)+2.5(P1−3)]/100")
        For r As Integer = 7 To last
            Form(s, "A" & r, "='공통_토양'!A" & r)
            For c As Integer = 2 To 6 : Form(s, Col(c) & r, "=IF(COUNT('공통_토양'!" & Col(c) & r & ")=0,"""",'공통_토양'!" & Col(c) & r & ")") : Next
            For c As Integer = 8 To 10 : Form(s, Col(c) & r, "=IF(COUNT('공통_토양'!" & Col(c - 1) & r & ")=0,"""",'공통_토양'!" & Col(c - 1) & r & ")") : Next
            Form(s, "G" & r, "=IF(COUNT(D" & r & ":F" & r & ")<3,"""",(D" & r & "+E" & r & ")*(100-F" & r & "))")
            Dim f As String = "=IF(OR(A{r}="""",COUNTIFS(A$7:A${last},A{r})<>1),""유역명 확인"",IF(COUNT(B{r}:F{r},H{r}:J{r})<8,""토양자료 누락"",IF(OR(MIN(B{r}:F{r})<0,MAX(B{r}:F{r})>100,ABS(SUM(B{r}:F{r})-100)>0.1,H{r}<0,H{r}>12,I{r}<1,I{r}>4,J{r}<1,J{r}>6,INT(I{r})<>I{r},INT(J{r})<>J{r}),""토양 입력범위 확인"",IF(D{r}+E{r}>70,""극세사+실트 70% 초과"",IF(2.1*10^(-4)*(12-H{r})*G{r}^1.14+3.25*(I{r}-2)+2.5*(J{r}-3)<0,""K 음수: 토양자료 확인"",""정상"")))))"
            Form(s, "L" & r, f.Replace("{r}", r.ToString()).Replace("{last}", last.ToString()))
            Form(s, "K" & r, "=IF(L{r}<>""정상"","""",1.32*(2.1*10^(-4)*(12-H{r})*G{r}^1.14+3.25*(I{r}-2)+2.5*(J{r}-3))/100)".Replace("{r}", r.ToString()))
        Next
        Put(s, "A" & (last + 3), "K 적용: 극세사+실트≤70%. SI 환산계수를 추가로 곱하지 않습니다. 원자료 구성비 사용.")
        s.Columns(12).ColumnWidth = 34
    End Sub

    Private Shared Function Lookup(ByVal input As String, ByVal c As String, ByVal r As Integer, ByVal last As Integer, Optional ByVal numeric As Boolean = True) As String
        ' Finds the basin by name in the stage sheet's rows 7..last. Missing names and errors
        ' become blank through IFERROR. numeric chooses whether "empty" means no number or a blank
        ' text.
        Dim source As String = "INDEX('" & input & "'!" & c & "$7:" & c & "$" & last & ",MATCH(A" & r & ",'" & input & "'!A$7:A$" & last & ",0))"
        Return "=IFERROR(IF(" & If(numeric, "COUNT(" & source & ")=0", source & "=""""") & ",""""," & source & "),"""")"
    End Function

    ''' <summary>
    ''' Legacy per-basin chain: blocks start at 7 + s × (n + 4). Names, soil and K come from the
    ''' shared row rin, while slope, area and unit rate are looked up by name per stage. The
    ''' comparison sheet gets one row per basin instead of stage totals.
    ''' </summary>
    Private Shared Sub BuildStageResults(ByVal b As Workbook, ByVal n As Integer)
        ' For n = 3, the blocks start at rows 7, 14 and 21, and formatting runs to row 27.
        Dim last As Integer = n + 6, lastResultRow As Integer = 6 + 3 * (n + 4)
        Dim ls As Worksheet = Sheet(b, "LS_산출"), vm As Worksheet = Sheet(b, "VM_산출"), er As Worksheet = Sheet(b, "토양침식량")
        Dim dd As Worksheet = Sheet(b, "전달률_단위중량"), flow As Worksheet = Sheet(b, "토사유출량")
        Dim unit As Worksheet = Sheet(b, "원단위법"), comp As Worksheet = Sheet(b, "전중후비교")

        Heading(ls, {"유역명", "표고차 (m)", "수평길이 (m)", "경사각 θ (°)", "sinθ", "β", "m", "L", "S", "LS"}, lastResultRow, "θ=atan(표고차/수평길이). β=11.16sinθ/[3(sinθ)^0.8+0.56], m=β/(1+β). L=(λ/22.13)^m. S는 sinθ=0.09에서 분기.")
        Heading(vm, {"유역명", "면적 (ha)", "농경지 (ha)", "나지 (ha)", "영구초지 (ha)", "산림 (ha)", "불투수 (ha)", "수면 (ha)", "VM", "입력 상태"}, lastResultRow, "토지이용 면적가중 VM. 입력 면적 ㎡를 10,000으로 나누어 ha로 변환합니다.")
        Heading(er, {"유역명", "면적 (ha)", "R", "K", "LS", "VM", "침식량 (t/ha/회)", "침식량 (t/회)"}, lastResultRow, "단위면적 침식량=R×K×LS×VM. 총 침식량=단위면적 침식량×면적(ha).")
        Heading(dd, {"유역명", "면적 (ha)", "자갈 (%)", "모래 (%)", "극세사 (%)", "실트 (%)", "점토 (%)", "모래 비율", "세립분 비율", "Sand SDR (%)", "Clay SDR (%)", "유사전달률", "P (%)", "단위중량 (t/㎥)", "검토"}, lastResultRow, "자갈 제외 입도를 100%로 정규화. 실트는 Clay 곡선 적용. 입도별 SDR은 100% 상한. 도표 범위 0.1~1,000ha 밖은 산정하지 않습니다.")
        Heading(flow, {"유역명", "면적 (ha)", "침식량 (t/회)", "유사전달률", "유출질량 (t/회)", "단위중량 (t/㎥)", "토사유출량 (㎥/회)", "입력 상태"}, lastResultRow, "토사유출량=침식량×유사전달률÷단위중량. 유역별 미입력·적용범위 초과 시 공란이며 총합도 미완료로 표시합니다.")
        Heading(unit, {"유역명", "면적 (ha)", "원단위 (㎥/ha/년)", "토사유출량 (㎥/년)", "근거", "입력 상태"}, lastResultRow, "원단위법은 면적(ha)×원단위. 연간 값으로 RUSLE 단일호우 결과와 직접 비교하지 않습니다.")
        Heading(comp, {"유역명", "개발 전", "개발 중", "개발 후", "중 - 전", "후 - 전"}, 2 * n + 15)
        Put(comp, "A5", "RUSLE 토사유출량 (㎥/회)")
        ' For n = 3, RUSLE rows 7-9 have their total in 10, the annual label is in row 13, headers
        ' are copied to row 14, and annual rows 15-17 have their total in 18.
        Dim annualStart As Integer = n + 12
        Put(comp, "A" & (annualStart - 2), "원단위법 토사유출량 (㎥/년)") : comp.Range("A6:F6").Copy(comp.Range("A" & (annualStart - 1) & ":F" & (annualStart - 1)))

        For s As Integer = 0 To 2
            Dim r0 As Integer = 7 + s * (n + 4), r1 As Integer = r0 + n - 1, input As String = "입력_" & Stages(s)
            For Each ws In {ls, vm, er, dd, flow, unit} : Put(ws, "A" & (r0 - 2), Stages(s)) : ws.Range("A" & (r0 - 2)).Font.Bold = True : Next
            For x As Integer = 0 To n - 1
                Dim r As Integer = r0 + x, rin As Integer = 7 + x
                For Each ws In {ls, vm, er, dd, flow, unit} : Form(ws, "A" & r, "='공통_토양'!A" & rin) : Next
                Form(ls, "B" & r, Lookup(input, "I", r, last)) : Form(ls, "C" & r, Lookup(input, "J", r, last))
                Dim lsf As String() = {"=IF(COUNT(B{r}:C{r})<2,"""",IF(OR(B{r}<0,C{r}<=0),"""",ATAN(B{r}/C{r})*180/PI()))", "=IF(COUNT(D{r})=0,"""",SIN(D{r}*PI()/180))", "=IF(COUNT(E{r})=0,"""",11.16*E{r}/(3*E{r}^0.8+0.56))", "=IF(COUNT(F{r})=0,"""",F{r}/(1+F{r}))", "=IF(COUNT(C{r},G{r})<2,"""",(C{r}/22.13)^G{r})", "=IF(COUNT(E{r})=0,"""",IF(E{r}<0.09,10.8*E{r}+0.03,16.8*E{r}-0.5))", "=IF(COUNT(H{r}:I{r})<2,"""",H{r}*I{r})"}
                For f As Integer = 0 To lsf.Length - 1 : Form(ls, Col(f + 4) & r, lsf(f).Replace("{r}", r.ToString())) : Next
                For c As Integer = 2 To 8
                    Dim source As String = Lookup(input, Col(c), r, last) : Form(vm, Col(c) & r, "=IF(COUNT(" & source.Substring(1) & ")=0,"""",(" & source.Substring(1) & ")/10000)")
                Next
                Form(vm, "J" & r, ("=IF(COUNTIFS('" & input & "'!A$7:A$" & last & ",A{r})<>1,""유역명 중복·누락"",IF(COUNT(B{r}:H{r})<7,""면적·토지이용 미입력"",IF(OR(B{r}<=0,MIN(C{r}:H{r})<0,ABS(SUM(C{r}:H{r})-B{r})>0.000001),""면적합계 확인"",IF(OR(COUNT('공통_토양'!P$7:P$12)<6,MIN('공통_토양'!P$7:P$12)<0,MAX('공통_토양'!P$7:P$12)>1),""VM 계수 확인"",""정상""))))").Replace("{r}", r.ToString()))
                ' Unrounded area-weighted VM: Σ(ha × coefficient) / area, unlike the rounded form
                ' in BuildIndependentResults.
                Form(vm, "I" & r, "=IF(J{r}<>""정상"","""",(C{r}*'공통_토양'!P$7+D{r}*'공통_토양'!P$8+E{r}*'공통_토양'!P$9+F{r}*'공통_토양'!P$10+G{r}*'공통_토양'!P$11+H{r}*'공통_토양'!P$12)/B{r})".Replace("{r}", r.ToString()))
                ' K is taken from row rin, the single shared soil row, not from the block row r.
                For Each item In {"B|VM_산출|B", "C|R_산출|G22", "D|K_산출|K" & rin, "E|LS_산출|J", "F|VM_산출|I"}
                    Dim a As String() = item.Split("|"c), ref As String = If(a(2).Any(Function(c) Char.IsDigit(c)), a(2), a(2) & r)
                    Form(er, a(0) & r, "=IF(COUNT('" & a(1) & "'!" & ref & ")=0,"""",'" & a(1) & "'!" & ref & ")")
                Next
                Form(er, "G" & r, "=IF(COUNT(C{r}:F{r})<4,"""",PRODUCT(C{r}:F{r}))".Replace("{r}", r.ToString()))
                Form(er, "H" & r, "=IF(COUNT(B{r},G{r})<2,"""",B{r}*G{r})".Replace("{r}", r.ToString()))
                Form(dd, "B" & r, "=IF(COUNT('VM_산출'!B" & r & ")=0,"""",'VM_산출'!B" & r & ")")
                ' Grain sizes come from the shared soil sheet B..F (Col(c − 1)).
                For c As Integer = 3 To 7 : Form(dd, Col(c) & r, "=IF(COUNT('공통_토양'!" & Col(c - 1) & rin & ")=0,"""",'공통_토양'!" & Col(c - 1) & rin & ")") : Next
                Form(dd, "O" & r, "=IF(COUNT(B{r}:G{r})<6,""面積·입도 미입력"",IF(OR(MIN(C{r}:G{r})<0,ABS(SUM(C{r}:G{r})-100)>0.1,SUM(D{r}:G{r})<=0),""입도 구성비 확인"",IF(OR(B{r}<0.1,B{r}>1000),""SDR 도표범위 초과"",""정상"")))".Replace("面積", "면적").Replace("{r}", r.ToString()))
                Form(dd, "H" & r, "=IF(O{r}<>""정상"","""",SUM(D{r}:E{r})/SUM(D{r}:G{r}))".Replace("{r}", r.ToString()))
                Form(dd, "I" & r, "=IF(COUNT(H{r})=0,"""",1-H{r})".Replace("{r}", r.ToString()))
                Form(dd, "J" & r, "=IF(O{r}<>""정상"","""",52.94*B{r}^(-0.2776))".Replace("{r}", r.ToString()))
                Form(dd, "K" & r, "=IF(O{r}<>""정상"","""",107.03*B{r}^(-0.0964))".Replace("{r}", r.ToString()))
                ' Delivery weights each curve by its share, capped at 100 %. With sand share 0.6
                ' at 10 ha (sand SDR ≈ 27.9, clay SDR ≈ 85.7), the ratio is 0.6 × 0.279 + 0.4 ×
                ' 0.857 ≈ 0.51.
                Form(dd, "L" & r, "=IF(COUNT(H{r}:K{r})<4,"""",H{r}*MIN(100,J{r})/100+I{r}*MIN(100,K{r})/100)".Replace("{r}", r.ToString()))
                Form(dd, "M" & r, "=IF(COUNT(H{r})=0,"""",H{r}*100)".Replace("{r}", r.ToString()))
                Form(dd, "N" & r, "=IF(COUNT(M{r})=0,"""",0.82*(M{r}+2)^0.13)".Replace("{r}", r.ToString()))
                For Each item In {"B|토양침식량|B", "C|토양침식량|H", "D|전달률_단위중량|L", "F|전달률_단위중량|N"}
                    Dim a As String() = item.Split("|"c), ref As String = "'" & a(1) & "'!" & a(2) & r
                    Form(flow, a(0) & r, "=IF(COUNT(" & ref & ")=0,""""," & ref & ")")
                Next
                Form(flow, "H" & r, "=IF('VM_산출'!J{r}<>""정상"",'VM_산출'!J{r},IF('K_산출'!L{sr}<>""정상"",'K_산출'!L{sr},IF(COUNT('R_산출'!G22)=0,""강우자료 확인"",IF(COUNT('LS_산출'!J{r})=0,""사면자료 확인"",IF('전달률_단위중량'!O{r}<>""정상"",'전달률_단위중량'!O{r},""계산됨"")))))".Replace("{r}", r.ToString()).Replace("{sr}", rin.ToString()))
                Form(flow, "E" & r, "=IF(H{r}<>""계산됨"","""",C{r}*D{r})".Replace("{r}", r.ToString()))
                Form(flow, "G" & r, "=IF(H{r}<>""계산됨"","""",E{r}/F{r})".Replace("{r}", r.ToString()))
                Form(unit, "B" & r, "=IF(COUNT('VM_산출'!B" & r & ")=0,"""",'VM_산출'!B" & r & ")")
                Form(unit, "C" & r, Lookup(input, "K", r, last))
                ' The basis is looked up as text (numeric = False), so a blank basis stops the
                ' calculation with its own status.
                Form(unit, "E" & r, Lookup(input, "L", r, last, False))
                Form(unit, "F" & r, ("=IF(OR(COUNTIFS('" & input & "'!A$7:A$" & last & ",A{r})<>1,A{r}=""""),""유역명 확인"",IF(COUNT(B{r}:C{r})<2,""면적·原단위 미입력"",IF(OR(B{r}<=0,C{r}<0),""입력범위 확인"",IF(E{r}="""",""원단위 근거 미입력"",""계산됨""))))").Replace("原", "원").Replace("{r}", r.ToString()))
                Form(unit, "D" & r, "=IF(F{r}<>""계산됨"","""",B{r}*C{r})".Replace("{r}", r.ToString()))
                ' Comparison rows use input row numbers, so basin x of every stage shares one row,
                ' with stage s in column B..D.
                Form(comp, "A" & rin, "='공통_토양'!A" & rin) : Form(comp, "A" & (annualStart + x), "='공통_토양'!A" & rin) : Form(comp, Col(s + 2) & rin, "=IF(COUNT('토사유출량'!G" & r & ")=0,"""",'토사유출량'!G" & r & ")")
                Form(comp, Col(s + 2) & (annualStart + x), "=IF(COUNT('원단위법'!D" & r & ")=0,"""",'원단위법'!D" & r & ")")
            Next
            For Each item In {"토사유출량|G|H", "토양침식량|H|A", "원단위법|D|F"}
                Dim a As String() = item.Split("|"c), ws As Worksheet = Sheet(b, a(0)), total As String = a(1) & r0 & ":" & a(1) & r1
                Put(ws, "A" & (r1 + 1), "합계") : Form(ws, a(1) & (r1 + 1), "=IF(COUNT(" & total & ")<>" & n & ",""""," & "SUM(" & total & "))")
                If a(2) <> "A" Then Form(ws, a(2) & (r1 + 1), "=IF(COUNT(" & total & ")=" & n & ",""완료"",""미완료: ""&(" & n & "-COUNT(" & total & "))&""개 유역 확인"")")
            Next
        Next

        ' Fills the differences and totals for both the RUSLE table (from row 7) and the annual
        ' table. A total is blank unless all n rows of that column are numeric.
        For Each start As Integer In {7, annualStart}
            For r As Integer = start To start + n - 1
                Form(comp, "E" & r, "=IF(COUNT(B" & r & ":C" & r & ")<2,"""",C" & r & "-B" & r & ")")
                Form(comp, "F" & r, "=IF(COUNT(B" & r & ",D" & r & ")<2,"""",D" & r & "-B" & r & ")")
            Next
            Put(comp, "A" & (start + n), "합계")
            For c As Integer = 2 To 6
                Dim total As String = Col(c) & start & ":" & Col(c) & (start + n - 1)
                Form(comp, Col(c) & (start + n), "=IF(COUNT(" & total & ")<>" & n & ",""""," & "SUM(" & total & "))")
            Next
        Next
        flow.Columns(8).ColumnWidth = 33 : vm.Columns(10).ColumnWidth = 30 : dd.Columns(15).ColumnWidth = 28 : unit.Columns(6).ColumnWidth = 28 : unit.Columns(5).ColumnWidth = 32
        flow.Range("D7:D" & lastResultRow).NumberFormat = "0.0%" : dd.Range("H7:I" & lastResultRow).NumberFormat = "0.0%" : dd.Range("L7:L" & lastResultRow).NumberFormat = "0.0%"
    End Sub

End Class
