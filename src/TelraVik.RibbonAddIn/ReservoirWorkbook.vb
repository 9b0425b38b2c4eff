' Builds, reads and reports the reservoir flood-routing workbooks in Excel. Create lays out a
' blank input workbook with settings, storage, outlet and inflow sheets, and stamps a revision
' code in 저류지설정!A27. IsInput and Read check that stamp. Read turns the sheets into a
' ReservoirModel.Input. Calculate passes that input to ReservoirHec1.Run, then copies the input
' sheets into a new report workbook and adds result, coefficient, riser and run-information
' sheets. ImportCurve and ImportFrom fill the inflow sheet from another open workbook's 수문곡선
' sheet.
Imports Microsoft.Office.Interop.Excel

''' <summary>홍수추적 입력·결과 양식.</summary>
Public NotInheritable Class ReservoirWorkbook
    ''' <summary>
    ''' Revision stamp written to A27 by Create. Read and UpgradePumpInput require this exact value.
    ''' </summary>
    Public Const Revision As String = "WS-Reservoir-1.3"
    Public Shared Function IsInput(b As Workbook) As Boolean
        Try
            ' Accepts the current stamp and the older 1.0 stamp, so older files are still found by
            ' PickInput; Read then rejects them with instructions. A missing sheet or a non-text
            ' value lands in the Catch and counts as not an input.
            Return {Revision, "WS-Reservoir-1.0"}.Contains(CStr(Sheet(b, "저류지설정").Range("A27").Value2))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Chooses the input workbook in this order: the active workbook if it is an input, else the
    ''' only open input, else a numbered choice among several, else a file dialog. Returns Nothing
    ''' when the user cancels.
    ''' </summary>
    Public Shared Function PickInput(app As Application) As Workbook
        If IsInput(app.ActiveWorkbook) Then Return app.ActiveWorkbook
        Dim inputs As New List(Of Workbook)
        For Each w As Workbook In app.Workbooks
            If IsInput(w) Then inputs.Add(w)
        Next
        If inputs.Count = 1 Then Return inputs(0)
        If inputs.Count > 1 Then
            ' Lists the candidates as "1. name", "2. name" and so on, with "1" as the default.
            ' Cancel returns an empty string, which is treated as no selection.
            Dim answer = InputBox("저류지 입력 파일 번호를 선택하세요." & vbCrLf & String.Join(vbCrLf, inputs.Select(Function(b, i) (i + 1).ToString() & ". " & b.Name)), "저류지 입력 파일", "1")
            If answer = "" Then Return Nothing
            Dim n As Integer
            ' The answer must parse as an integer between 1 and the candidate count. For example,
            ' "3" with two candidates fails with an error message.
            ReservoirModel.Require(Integer.TryParse(answer, n) AndAlso n >= 1 AndAlso n <= inputs.Count, "파일 번호를 확인하세요.")
            Return inputs(n - 1)
        End If
        Dim d As New OpenFileDialog() With {.Title = "저류지 입력 파일 선택", .Filter = "Excel 통합문서 (*.xlsx)|*.xlsx"}
        Using d
            If d.ShowDialog() <> DialogResult.OK Then Return Nothing
            ' The 0 argument opens the file without updating external links. The opened file is
            ' only accepted when it carries the revision stamp.
            Dim b As Workbook = app.Workbooks.Open(d.FileName, 0)
            ReservoirModel.Require(IsInput(b), "저류지 입력양식으로 만든 파일을 선택하세요.")
            Return b
        End Using
    End Function

    Private Shared Function Sheet(b As Workbook, name As String) As Worksheet
        ' An unknown sheet name makes the Worksheets indexer throw, so callers use this call as an
        ' existence check as well.
        Return CType(b.Worksheets(name), Worksheet)
    End Function
    Private Shared Function Add(b As Workbook, name As String) As Worksheet
        ' New sheets are always appended after the current last sheet, so the sheet order follows
        ' the order of the calls.
        Dim s = CType(b.Worksheets.Add(After:=b.Worksheets(b.Worksheets.Count)), Worksheet)
        s.Name = name
        Return s
    End Function
    ''' <summary>
    ''' Formats row 1 as a merged banner from A to the given last column. It also resets every
    ''' column width to 16, so any later width changes must come after this call.
    ''' </summary>
    Private Shared Sub Title(s As Worksheet, name As String, last As String)
        s.Cells.Font.Name = "맑은 고딕" : s.Cells.Font.Size = 10
        s.Range("A1:" & last & "1").Merge()
        s.Range("A1").Value2 = name
        s.Range("A1:" & last & "1").Interior.Color = RGB(24, 60, 79)
        s.Range("A1:" & last & "1").Font.Color = RGB(255, 255, 255)
        s.Range("A1").Font.Size = 18
        s.Rows(1).RowHeight = 38
        s.Columns.ColumnWidth = 16
    End Sub
    Private Shared Sub Header(s As Worksheet, row As Integer, labels As String())
        ' Builds a 1×n two-dimensional array so all labels are written in a single Range
        ' assignment rather than cell by cell.
        Dim vals(0, labels.Length - 1) As Object
        For i = 0 To labels.Length - 1 : vals(0, i) = labels(i) : Next
        With s.Cells(row, 1).Resize(1, labels.Length)
            .Value2 = vals : .Interior.Color = RGB(216, 233, 239)
            .Font.Bold = True : .WrapText = True : .RowHeight = 36
        End With
    End Sub

    ''' <summary>
    ''' Builds a new single-sheet workbook and fills it with the input layout. Data cells are shaded
    ''' light yellow.
    ''' </summary>
    Public Shared Function Create(app As Application) As Workbook
        Dim b = app.Workbooks.Add(XlWBATemplate.xlWBATWorksheet)
        Dim s = CType(b.Worksheets(1), Worksheet) : s.Name = "저류지설정"
        Title(s, "저류지 홍수추적 · 입력", "F")
        Dim labels = {"초기수위 EL.m", "고정 하류수위 EL.m", "계산간격 초", "허용 최고수위 EL.m", "제방고 EL.m", "허용방류량 m³/s"}
        ' Settings labels go in A4:A9, and their values are read from B4:B9 by Read in the same
        ' order. B6 is the step in seconds and defaults to 60.
        For i = 0 To labels.Length - 1 : s.Cells(i + 4, 1).Value2 = labels(i) : Next
        s.Columns(1).ColumnWidth = 28 : s.Range("B4:B9").Interior.Color = RGB(255, 247, 215) : s.Range("B6").Value2 = 60
        s.Range("A12:F12").Merge() : s.Range("A12").Value2 = "1. 설정·용량·시설 입력 → 2. 유입수문곡선 직접 입력 → 3. 홍수추적 계산(HEC-1)"
        s.Range("A14:F16").Merge() : s.Range("A14").WrapText = True : s.Range("A14").Value2 = "수위는 모두 동일한 표고 기준입니다. 유입곡선 종료까지 계산합니다. 배수 과정을 보려면 유입량 0인 후속 시간을 입력하세요. 결과는 계산 당시 입력의 사본이며 입력 수정 후 다시 계산해야 합니다."
        s.Range("A18:F21").Merge() : s.Range("A18").WrapText = True : s.Range("A18").Value2 = "적용범위: 단일 저류지·고정 하류수위·역류방지 조건. 원형 관로는 정상류 에너지 근사, 연직관은 상단 개방형(측면공·사이펀 제외), 웨어는 광정 직사각 자유월류입니다. 제방 월류·하류 역류·수격·복잡한 관망은 계산하지 않습니다."
        s.Range("A23:F25").Merge() : s.Range("A23").WrapText = True : s.Range("A23").Value2 = "HEC-1 실행: 계산간격은 정수 분(60초 이상), 최대 300시점입니다. 용량표 절점과 시설 개방수위를 포함해 최대 20점입니다. DAT·OUT은 입력파일 옆 HEC1_홍수추적 폴더에 저장합니다. 계수는 재질에 따라 자동 적용합니다."
        ' Stamps the revision that IsInput, Read and UpgradePumpInput look for.
        s.Range("A27").Value2 = Revision
        s.Range("A29:F31").Merge() : s.Range("A29").WrapText = True : s.Range("A29").Value2 = "계산 근거: HEC-1 RS·SV·SE·SQ 저류지 추적. TelraVik이 시설별 방류곡선을 만들어 입력합니다. 시간별 수위·저류량은 HEC-1 DSS 직접 출력값을 읽고 OUT 최고수위와 대조합니다. 계산간격은 60·300·600·900·1800·3600초를 지원합니다."
        s.Range("A33").Value2 = "https://www.hec.usace.army.mil/confluence/hmsdocs/hmstrm/reservoir-modeling/reservoir-modeling-concepts-and-equations"
        s = Add(b, "저류용량")
        Title(s, "수위별 누가저류용량", "D")
        s.Range("A3").Value2 = "표고와 누가용량을 증가 순서로 입력. 제방고까지 포함하세요."
        ' Storage table headers are on row 5 and data starts at row 6. The same layout is used for
        ' the inflow sheet, matching ReadPairs(…, 6) in Read.
        Header(s, 5, {"수위 EL.m", "누가용량 m³"}) : s.Range("A6:B505").Interior.Color = RGB(255, 247, 215)

        s = Add(b, "방류시설")
        Title(s, "방류시설 · 행마다 독립된 방류 경로", "L")
        s.Range("A3:L3").Merge() : s.Range("A3").Value2 = "계수 입력 없음 · 관 재질에 따라 자동 적용 · 연직관은 연결 수평관을 포함한 한 행으로 입력"
        Header(s, 5, {"시설명", "형식", "개수", "관 재질", "관경 m", "관 길이 m", "입구 관저고 EL.m", "출구 관저고 EL.m", "마루/연직관 상단 EL.m", "웨어 폭 m", "연직관경 m", "수평관 입구형식"})
        s.Range("A6:L25").Interior.Color = RGB(255, 247, 215) : s.Columns(12).ColumnWidth = 24 : s.Columns(2).ColumnWidth = 18
        ' Dropdowns restrict the inlet type (L), pipe material (D) and outlet kind (B) for rows
        ' 6–25. These are the only rows Read scans.
        s.Range("L6:L25").Validation.Add(XlDVType.xlValidateList, , , "직각입구+두부벽,입구지배 미적용")
        s.Range("D6:D25").Validation.Add(XlDVType.xlValidateList, , , "콘크리트관,주름관") : s.Range("B6:B25").Validation.Add(XlDVType.xlValidateList, , , "수평관,연직관,웨어")
        s.Range("A28:L30").Merge() : s.Range("A28").WrapText = True : s.Range("A28").Value2 = "수평관: A:H, L / 연직관: A:I, K / 웨어: A:C, I:J. 자동값: Cw=1.7, Co=0.6, Ke=0.5, Ko=1.0. 콘크리트관 n=0.014·Kb=0.15, 주름관 n=0.025·Kb=0.5. Kf는 관경·길이로 계산합니다. 연직관의 관경·길이·재질은 연결 수평관 기준입니다."

        s = Add(b, "유입수문곡선")
        Title(s, "유입 수문곡선", "F")
        s.Range("A3:F3").Merge() : s.Range("A3").Value2 = "A6:B열에 시간(분)·유입량(m³/s)을 입력하거나 붙여넣으세요. 0분 시작."
        Header(s, 5, {"경과시간 분", "유입량 m³/s"}) : s.Range("A6:B505").Interior.Color = RGB(255, 247, 215)

        ' Must follow the A27 stamp, because UpgradePumpInput refuses any workbook without the
        ' current revision.
        UpgradePumpInput(b)
        Sheet(b, "저류지설정").Activate() : Return b
    End Function

    ''' <summary>
    ''' Adds the pump columns M:O and a kind dropdown that includes 강제펌프. It writes the same cells
    ''' every time, so calling it again on each Read leaves the layout unchanged and keeps existing
    ''' row data.
    ''' </summary>
    Public Shared Sub UpgradePumpInput(b As Workbook)
        ReservoirModel.Require(CStr(Sheet(b, "저류지설정").Range("A27").Value2) = Revision, "계수 자동 적용 입력양식(1.3)이 필요합니다.")
        Dim s = Sheet(b, "방류시설")
        s.Range("M5").Value2 = "펌프 대당용량 m³/s"
        s.Range("N5").Value2 = "펌프 가동수위 EL.m"
        s.Range("O5").Value2 = "펌프 정지수위 EL.m"
        s.Range("M5:O5").Interior.Color = RGB(216, 233, 239) : s.Range("M5:O5").Font.Bold = True : s.Range("M5:O5").WrapText = True
        s.Range("M6:O25").Interior.Color = RGB(255, 247, 215) : s.Range("M:O").ColumnWidth = 19
        ' The old list validation is deleted first because Validation.Add fails on a range that
        ' already has validation.
        s.Range("B6:B25").Validation.Delete()
        s.Range("B6:B25").Validation.Add(XlDVType.xlValidateList, , , "수평관,연직관,웨어,강제펌프")
        s.Range("A32:O34").Merge() : s.Range("A32").WrapText = True : s.Range("A32").Value2 = "강제펌프: A 시설명, B 형식, C 대수, M 대당용량, N 가동수위, O 정지수위만 입력합니다. 같은 행의 펌프는 동시에 가동하며 최대 5개 운전그룹입니다. 정지수위 < 가동수위, 펌프 계산간격은 1·5·10·15·30·60분입니다. HEC-1이 직전 수위로 운전합니다. 기존 자료는 유지됩니다."
    End Sub
    ''' <summary>
    ''' Reads one cell as a finite Double using the current culture's number parsing. Empty,
    ''' non-numeric, NaN or infinite values throw with the sheet and cell address, for example
    ''' "저류지설정!B4".
    ''' </summary>
    Private Shared Function Number(s As Worksheet, row As Integer, col As Integer) As Double
        Dim v = s.Cells(row, col).Value2 : Dim n As Double
        If v Is Nothing OrElse Not Double.TryParse(Convert.ToString(v), n) OrElse Double.IsNaN(n) OrElse Double.IsInfinity(n) Then
            Throw New ArgumentException(s.Name & "!" & s.Cells(row, col).Address(False, False) & "에 숫자를 입력하세요.")
        End If
        Return n
    End Function
    Private Shared Function ReadPairs(s As Worksheet, start As Integer) As Double()()
        ' The last row is the lower of the last used rows in columns A and B. A value left in only
        ' one column is therefore still read, and its empty partner then fails in Number.
        Dim last = Math.Max(s.Cells(s.Rows.Count, 1).End(XlDirection.xlUp).Row, s.Cells(s.Rows.Count, 2).End(XlDirection.xlUp).Row)
        ' With no data rows, End(xlUp) stops at the header row or above, so last < start and the
        ' check fails. Row counts of 100000 or more are also rejected.
        ReservoirModel.Require(last >= start AndAlso last - start < 100000, s.Name & "의 자료 행 수를 확인하세요.")
        Dim a As New List(Of Double) : Dim b As New List(Of Double)
        For r = start To last
            a.Add(Number(s, r, 1)) : b.Add(Number(s, r, 2))
        Next
        ' Returns column A values at index 0 and column B values at index 1, with equal lengths.
        Return {a.ToArray(), b.ToArray()}
    End Function
    ''' <summary>
    ''' Converts an input workbook into a model input. It reads settings, then inflow and storage
    ''' pairs, then outlet and pump rows 6–25. ReservoirModel.Validate runs once at the end.
    ''' </summary>
    Public Shared Function Read(b As Workbook) As ReservoirModel.Input
        Dim s = Sheet(b, "저류지설정")
        ReservoirModel.Require(CStr(s.Range("A27").Value2) = Revision, "계수 자동 적용 양식이 필요합니다. 저류지 입력양식에서 새 파일을 만들고 기존 수위·용량·유입자료와 시설 치수를 옮긴 후 관 재질을 선택하세요.")
        UpgradePumpInput(b)
        ' B4–B8 map to the initial level, tailwater, step seconds, allowed level and dam crest.
        ' B9, the allowed discharge, is only checked here and is read again by Calculate.
        Dim input As New ReservoirModel.Input With {.Initial = Number(s, 4, 2), .Tailwater = Number(s, 5, 2), .StepSeconds = Number(s, 6, 2), .Limit = Number(s, 7, 2), .Dam = Number(s, 8, 2)}
        ReservoirModel.Require(Number(s, 9, 2) > 0, "허용방류량은 양수로 입력하세요.")
        Dim p = ReadPairs(Sheet(b, "유입수문곡선"), 6) : input.Times = p(0) : input.Inflows = p(1)
        p = ReadPairs(Sheet(b, "저류용량"), 6) : input.Levels = p(0) : input.Volumes = p(1)
        s = Sheet(b, "방류시설")
        Dim last = s.Cells(s.Rows.Count, 1).End(XlDirection.xlUp).Row
        For r = 6 To 25
            If String.IsNullOrWhiteSpace(CStr(s.Cells(r, 1).Value2)) Then
                ' A row with no name must be completely empty across B:O. Otherwise it is an
                ' error, so data is never silently dropped.
                ReservoirModel.Require(CountNonEmpty(s.Range("B" & r & ":O" & r)) = 0, "방류시설 " & r & "행의 시설명이 없습니다.") : Continue For
            End If
            Dim c = Number(s, r, 3)
            ' The count must be a whole number from 1 to 100. For example, 2.5 or 0 is rejected.
            ReservoirModel.Require(c = Math.Truncate(c) AndAlso c >= 1 AndAlso c <= 100, "시설 개수는 1~100 정수입니다.")
            ' Pump rows only use the name, count and M:O. They go to Pumps and skip all outlet
            ' fields.
            If CStr(s.Cells(r, 2).Value2) = "강제펌프" Then
                input.Pumps.Add(New ReservoirModel.Pump With {.Name = CStr(s.Cells(r, 1).Value2), .Count = CInt(c), .Capacity = Number(s, r, 13), .OnLevel = Number(s, r, 14), .OffLevel = Number(s, r, 15)})
                Continue For
            End If
            Dim o As New ReservoirModel.Outlet With {.Name = CStr(s.Cells(r, 1).Value2), .Kind = CStr(s.Cells(r, 2).Value2), .Count = CInt(c)}
            ' The two combined riser labels are normalized to 연직관. Later code compares only
            ' against that exact text.
            If o.Kind = "연직관+수평관" OrElse o.Kind = "연직관+수직관" Then o.Kind = "연직관"
            If o.Kind = "수평관" Then
                o.InletType = CStr(s.Cells(r, 12).Value2)
                ' Only horizontal pipes need an inlet type, and it must be one of the two dropdown
                ' entries.
                ReservoirModel.Require({"직각입구+두부벽", "입구지배 미적용"}.Contains(o.InletType), "방류시설!L" & r & "에서 수평관 입구형식을 선택하세요.")
            End If
            ' Weirs skip all pipe fields. Horizontal pipes and risers both read material,
            ' diameter, length and both inverts from D:H.
            If o.Kind <> "웨어" Then
                o.Material = CStr(s.Cells(r, 4).Value2) : o.Diameter = Number(s, r, 5) : o.Length = Number(s, r, 6)
                o.Invert = Number(s, r, 7) : o.OutletInvert = Number(s, r, 8)
            End If
            If o.Kind <> "수평관" Then
                o.Crest = Number(s, r, 9)
                ' Non-pipe kinds read the crest from I. A weir then reads its width from J, and
                ' any other kind reads the riser diameter from K.
                If o.Kind = "웨어" Then o.Width = Number(s, r, 10) Else o.RiserDiameter = Number(s, r, 11)
            End If
            ' Each outlet passes through ApplyPhotoCoefficients before it is added to Outlets.
            ReservoirModel.ApplyPhotoCoefficients(o)
            input.Outlets.Add(o)
        Next
        ReservoirModel.Validate(input) : Return input
    End Function
    Private Shared Function CountNonEmpty(r As Range) As Double
        ' Uses the worksheet COUNTA, so text, numbers and errors all count as non-empty.
        Return r.Application.WorksheetFunction.CountA(r)
    End Function

    ''' <summary>
    ''' Copies a hydrograph from an open workbook that has a 수문곡선 sheet into the chosen input
    ''' workbook. The user picks by number, just as in PickInput.
    ''' </summary>
    Public Shared Sub ImportCurve(app As Application)
        Dim b = PickInput(app) : If b Is Nothing Then Return
        ' Called only to throw early if the target has no inflow sheet, before the user is asked
        ' anything.
        Sheet(b, "유입수문곡선")
        Dim pickers As New List(Of Workbook)
        For Each w As Workbook In app.Workbooks
            For Each ws As Worksheet In w.Worksheets
                ' Exit For stops scanning one workbook's sheets after the first match, so each
                ' workbook is listed at most once.
                If ws.Name = "수문곡선" Then pickers.Add(w) : Exit For
            Next
        Next
        ReservoirModel.Require(pickers.Count > 0, "HEC-1 결과 파일을 열고 ‘수문곡선 조회’를 실행한 뒤 다시 가져오세요.")
        Dim list = String.Join(vbCrLf, pickers.Select(Function(w, i) (i + 1).ToString() & ". " & w.Name))
        Dim answer = InputBox("가져올 HEC-1 파일 번호를 입력하세요." & vbCrLf & list, "수문곡선 가져오기", "1")
        If answer = "" Then Return
        Dim n As Integer : ReservoirModel.Require(Integer.TryParse(answer, n) AndAlso n >= 1 AndAlso n <= pickers.Count, "파일 번호를 확인하세요.")
        ' Refreshes the chosen workbook's curve through the macro workbook named in the call,
        ' before its rows are read.
        app.Run("'TelraVik.xlsm'!HecRefreshCurveFor", pickers(n - 1))
        ImportFrom(b, pickers(n - 1))
    End Sub

    Public Shared Sub ImportFrom(target As Workbook, source As Workbook)
        Dim s = Sheet(source, "수문곡선")
        ' Data starts at row 9. The curve needs at least two points, starting at exactly 0
        ' minutes.
        Dim p = ReadPairs(s, 9) : ReservoirModel.Require(p(0).Length >= 2 AndAlso p(0)(0) = 0, "조회된 수문곡선이 없거나 0분부터 시작하지 않습니다.")
        For i = 0 To p(0).Length - 1
            ReservoirModel.Require(p(1)(i) >= 0, "HEC-1 유량이 음수입니다.")
            ' Flows must be non-negative and times strictly increasing. For example, 0, 10, 10
            ' fails at the third point.
            If i > 0 Then ReservoirModel.Require(p(0)(i) > p(0)(i - 1), "HEC-1 시간이 증가하지 않습니다.")
        Next
        Dim t = Sheet(target, "유입수문곡선")
        Dim v(p(0).Length - 1, 1) As Object
        For i = 0 To p(0).Length - 1 : v(i, 0) = p(0)(i) : v(i, 1) = p(1)(i) : Next
        ' Clears down to the last sheet row first, so a shorter new curve leaves no old rows
        ' behind.
        t.Range("A6:B" & t.Rows.Count).ClearContents()
        t.Range("A6").Resize(p(0).Length, 2).Value2 = v
        ' Records the source name with B2, B3 and B4 of the source sheet. The labels written
        ' around them suggest year, an unlabelled value and minutes, in that order.
        t.Range("A3").Value2 = source.Name & " / " & CStr(s.Range("B2").Value2) & "년 / " & CStr(s.Range("B3").Value2) & " / " & CStr(s.Range("B4").Value2) & "분"
        t.Activate()
    End Sub

    Public Shared Sub CalculateActive(app As Application, source As Workbook)
        Calculate(app, source)
    End Sub

    ''' <summary>
    ''' Reads and validates the input, runs the routing engine, and builds a separate report
    ''' workbook. The input workbook itself is not changed. Returns the report.
    ''' </summary>
    Public Shared Function Calculate(app As Application, source As Workbook) As Workbook
        Dim input = Read(source)
        ' The default path is replaced by an HEC1.EXE found beside an open TelraVik.xlsm.
        Dim hecPath = IO.Path.Combine("C:\TelraVik", "HEC1.EXE")
        For Each w As Workbook In app.Workbooks
            If String.Equals(w.Name, "TelraVik.xlsm", StringComparison.OrdinalIgnoreCase) Then
                Dim p = IO.Path.Combine(w.Path, "HEC1.EXE")
                If IO.File.Exists(p) Then hecPath = p
            End If
        Next
        ' An unsaved workbook has an empty Path, so output goes under Documents\TelraVik
        ' instead.
        Dim baseFolder = source.Path
        If String.IsNullOrWhiteSpace(baseFolder) OrElse Not IO.Directory.Exists(baseFolder) Then
            baseFolder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "TelraVik")
        End If
        ' Output goes into the HEC1_홍수추적 subfolder of the input's folder, or of the fallback
        ' folder.
        Dim result = ReservoirHec1.Run(input, hecPath, IO.Path.Combine(baseFolder, "HEC1_홍수추적"))
        Dim rows = result.Rows
        ' Copy with no destination creates a new workbook holding that sheet and activates it.
        ' That is why the next line takes ActiveWorkbook as the report.
        Sheet(source, "저류지설정").Copy()
        Dim report = app.ActiveWorkbook
        For Each name In {"저류용량", "방류시설", "유입수문곡선"}
            Sheet(source, name).Copy(After:=report.Worksheets(report.Worksheets.Count))
        Next
        Dim calc = Add(report, "자동 적용계수") : Title(calc, "자동 적용계수 · 계산 당시 적용값", "J")
        calc.Range("A3:J3").Merge() : calc.Range("A3").Value2 = "수자원설계실무 사진 기준값 · Kf는 연직관의 연결 수평관 마찰손실계수 · 해당 없는 항목은 —"
        Header(calc, 5, {"시설명", "형식", "관 재질", "Manning n", "입구 Ke", "만곡 Kb", "출구 Ko", "월류 Cw", "오리피스 Co", "연직관 Kf"})
        For i = 0 To input.Outlets.Count - 1
            Dim o = input.Outlets(i), r = i + 6
            ' "—" marks coefficients that do not apply to a kind. Weirs have no pipe values,
            ' horizontal pipes have no Cw, and the bend, orifice and Kf values appear only for
            ' risers.
            Dim vals As Object() = {o.Name, o.Kind, If(o.Kind = "웨어", "—", o.Material), If(o.Kind = "웨어", "—", o.Roughness), If(o.Kind = "웨어", "—", o.Ke), If(o.Kind = "연직관", o.BendLoss, "—"), If(o.Kind = "웨어", "—", o.ExitLoss), If(o.Kind = "수평관", "—", o.Cw), If(o.Kind = "연직관", o.Cd, "—"), If(o.Kind = "연직관", ReservoirModel.PhotoFriction(o), "—")}
            For c = 0 To vals.Length - 1 : calc.Cells(r, c + 1).Value2 = vals(c) : Next
        Next
        calc.Range("D6:J25").NumberFormat = "0.000000"
        calc.Range("A28:J30").Merge() : calc.Range("A28").WrapText = True : calc.Range("A28").Value2 = "연직관: g=9.8 m/s², Kf=124.5n²L/D^(4/3). 독립 수평관은 Manning 마찰을 에너지식에 적용하고 만곡손실은 적용하지 않습니다. 직각입구+두부벽의 입구지배식은 콘크리트관 FHWA Chart 1/Scale 1, 주름관 Chart 2/Scale 1(주름 금속관 두부벽)입니다. 계수는 입력값이 아니라 자동 적용된 계산값입니다."

        ' Moved before the first sheet, so the results sheet opens first in the report.
        Dim s = Add(report, "홍수추적결과") : s.Move(report.Worksheets(1))
        Title(s, "저류지 홍수추적 · 계산 결과", "N")
        ' The peak row is the first row with the highest level. The maximum outflow and maximum
        ' inflow are taken independently, so they may come from different times.
        Dim peak = rows.OrderByDescending(Function(r) r.Level).First(), maxOut = rows.Max(Function(r) r.Outflow), maxIn = rows.Max(Function(r) r.Inflow)
        Dim labels = {"최고수위(환산) EL.m", "최고수위 발생 분", "최대방류량 m³/s", "최대저류량(환산) m³", "추가저류량 m³", "제방 여유높이 m", "첨두저감률", "유량표 최대오차 m³/s"}
        ' Values follow the label order, and value i goes to C(4+i). With maxIn 10 and maxOut 4,
        ' the reduction is 1 − 0.4 = 0.6, shown in C10 as 60.0%. When there is no inflow, the text
        ' 해당없음 is shown instead.
        Dim values = {peak.Level, peak.Time, maxOut, peak.Storage, peak.Storage - rows(0).Storage, input.Dam - peak.Level, If(maxIn > 0, 1 - maxOut / maxIn, CObj("해당없음")), result.RatingErrors.Select(Function(v) Math.Abs(v)).Max()}
        For i = 0 To labels.Length - 1
            s.Cells(4 + i, 1).Value2 = labels(i) : s.Cells(4 + i, 3).Value2 = values(i)
        Next
        s.Columns(1).ColumnWidth = 27 : s.Range("C4:C11").NumberFormat = "0.000" : s.Range("C10").NumberFormat = "0.0%"
        ' The allowed discharge is read again from the source B9, because Read only checked it and
        ' did not store it.
        s.Range("A13:N14").Merge() : s.Range("A13").WrapText = True : s.Range("A13").Value2 = If(peak.Level > input.Limit, "허용수위 초과", "허용수위 이내") & " / " & If(maxOut > Number(Sheet(source, "저류지설정"), 9, 2), "허용방류량 초과", "허용방류량 이내") & " / HEC-1 " & If(result.Warnings.Count > 0, "경고 있음(실행정보 확인)", "정상 종료") & " / 계산: " & Date.Now.ToString("yyyy-MM-dd HH:mm")
        s.Range("A16:N17").Merge() : s.Range("A16").WrapText = True : s.Range("A16").Value2 = "HEC-1 실제 방류량으로 정리한 결과입니다. 수위·저류량은 물수지 환산값이며 종료 저류량은 " & rows.Last().Storage.ToString("0.000") & "m³입니다. 시설별 유량은 합계 방류량을 곡선 비율로 배분한 참고값입니다."
        s.Range("A19:N20").Merge() : s.Range("A19").WrapText = True : s.Range("A19").Value2 = "계산엔진: HEC-1. 실제 입력 DAT·출력 OUT·정밀 유량은 HEC-1 실행정보에서 열 수 있습니다. 방류표는 최대 20점으로 보간하므로 원식과 차이가 있습니다. 지배흐름은 계산수위에서의 참고 판정입니다."
        ' When the engine reports direct stage output, the earlier labels and note are overwritten
        ' to say the levels come straight from the engine.
        If result.DirectStage Then
            s.Range("A4").Value2 = "최고수위(HEC-1) EL.m"
            s.Range("A7").Value2 = "최대저류량(HEC-1) m³"
            s.Range("A16").Value2 = "HEC-1 직접 출력 결과입니다. 수위·저류량은 DSS 직접 출력값이며 총방류량은 자연방류와 펌프 배수의 합계입니다. 펌프 가동 상태는 전체 그룹 합계 기준입니다."
        End If
        Dim cols As New List(Of String) From {"경과시간 분", "유입량 m³/s", "총방류량 m³/s", "수위(환산) EL.m", "저류량(환산) m³", "허용수위 EL.m", "유량표 오차 m³/s"}
        ' One allocated-flow column per outlet, in Outlets order. This matches row.Parts, which
        ' fills columns 8 onward.
        cols.AddRange(input.Outlets.Select(Function(o) o.Name & " 배분 m³/s"))
        Dim selected = input.Outlets.Where(Function(o) o.Kind = "연직관").ToList()
        For Each o In selected
            For Each branch In {"채택(배분)", "지배흐름"}
                cols.Add(o.Name & " " & branch & If(branch = "지배흐름", "", " m³/s"))
            Next
        Next
        If result.DirectStage Then cols(3) = "수위(HEC-1) EL.m" : cols(4) = "저류량(HEC-1) m³"
        ' This is the 1-based column of the natural-outflow column appended next. The data array
        ' uses naturalIndex−1, and Chart uses the 1-based value directly.
        Dim naturalIndex = cols.Count + 1
        cols.AddRange({"자연방류 합계 m³/s", "펌프 배수 합계 m³/s", "펌프 가동상태"})
        Header(s, 50, cols.ToArray())
        If selected.Count > 0 Then
            s.Rows(50).RowHeight = 60
            ' Widens each riser's regime column, at 1-based 9 + outlets + 2j. For example, with 2
            ' outlets the first riser's regime column is 11, column K.
            For i = 0 To selected.Count - 1 : s.Columns(9 + input.Outlets.Count + 2 * i).ColumnWidth = 30 : Next
        End If
        Dim data As Object(,) = New Object(rows.Count - 1, cols.Count - 1) {}
        For i = 0 To rows.Count - 1
            Dim row = rows(i) : data(i, 0) = row.Time : data(i, 1) = row.Inflow : data(i, 2) = row.Outflow
            data(i, 3) = row.Level : data(i, 4) = row.Storage : data(i, 5) = input.Limit
            data(i, 6) = result.RatingErrors(i)
            For j = 0 To row.Parts.Length - 1 : data(i, j + 7) = row.Parts(j) : Next
            For j = 0 To selected.Count - 1
                Dim rf = ReservoirModel.RiserFlow(selected(j), row.Level, input.Tailwater)
                ' A riser's adopted column repeats its allocated part. The regime comes from
                ' RiserFlow at that row's level with the fixed tailwater.
                Dim c = 7 + input.Outlets.Count + 2 * j : data(i, c) = row.Parts(input.Outlets.IndexOf(selected(j))) : data(i, c + 1) = rf.Regime
            Next
        Next
        For i = 0 To rows.Count - 1
            data(i, naturalIndex - 1) = rows(i).NaturalOutflow : data(i, naturalIndex) = rows(i).PumpOutflow
            ' Pump outflow above 1E-8 counts as running, so tiny numeric residue reads as stopped.
            data(i, naturalIndex + 1) = If(input.Pumps.Count = 0, "펌프 없음", If(rows(i).PumpOutflow > 0.00000001, "가동", "정지"))
        Next
        s.Range("A51").Resize(rows.Count, cols.Count).Value2 = data
        s.Range("A51").Resize(rows.Count, cols.Count).NumberFormat = "0.000"
        ' Charts take their x values from column A, rows 51 onward. The columns are 1-based:
        ' inflow 2, total 3, then natural and pump outflow.
        Chart(s, rows.Count, "유입·방류 수문곡선", "유량 m³/s", {2, 3, naturalIndex, naturalIndex + 1}, {"유입", "총방류", "자연방류", "펌프배수"}, 15, 310)
        Chart(s, rows.Count, "저류지 수위", "수위 EL.m", {4, 6}, {"계산수위", "허용수위"}, 610, 310)
        For Each o In input.Outlets
            For r = 6 To 25
                ' Writes the normalized kind back into the report's copy of the outlet sheet, so
                ' legacy riser labels show as 연직관.
                If CStr(Sheet(report, "방류시설").Cells(r, 1).Value2) = o.Name Then Sheet(report, "방류시설").Cells(r, 2).Value2 = o.Kind
            Next
        Next

        If selected.Count > 0 Then
            Dim ns = Add(report, "연직관 수위별 방류") : Title(ns, "연직관 · 수위별 후보유량과 채택유량", "J")
            ns.Range("A3:J3").Merge() : ns.Range("A3").Value2 = "사진 555~556쪽 간략식. 모든 후보는 동일 경로의 대안이며 합산하지 않습니다. 고정 하류수위를 적용합니다."
            Header(ns, 5, {"시설명", "수위 EL.m", "웨어 m³/s", "오리피스 m³/s", "자유낙하 m³/s", "하류통제 m³/s", "채택 m³/s", "지배흐름", "관수로 수두조건", "하류수위 EL.m"})
            Dim v As Object(,) = New Object(selected.Count * 501 - 1, 9) {}
            For j = 0 To selected.Count - 1
                Dim o = selected(j)
                For p = 0 To 500
                    ' For each riser, 501 evenly spaced levels run from the first storage level to
                    ' the dam crest. For example, with 10 to 15 the step is 0.01.
                    Dim l = input.Levels(0) + (input.Dam - input.Levels(0)) * p / 500.0, f = ReservoirModel.RiserFlow(o, l, input.Tailwater), r = j * 501 + p
                    ' The head condition is 하류통제 when the tailwater is above the outlet invert
                    ' plus 0.6 × diameter. For example, invert 10 and diameter 1 gives a threshold
                    ' of 10.6.
                    v(r, 0) = o.Name : v(r, 1) = l : v(r, 2) = f.Weir : v(r, 3) = f.Orifice : v(r, 4) = f.FreePipe : v(r, 5) = f.TailPipe : v(r, 6) = f.Adopted : v(r, 7) = f.Regime : v(r, 8) = If(input.Tailwater > o.OutletInvert + 0.6 * o.Diameter, "하류통제", "자유낙하") : v(r, 9) = input.Tailwater
                Next
            Next
            ns.Range("A6").Resize(v.GetLength(0), 10).Value2 = v
            ns.Range("B6:G" & 5 + v.GetLength(0)).NumberFormat = "0.000000"
            ns.Columns(8).ColumnWidth = 30 : ns.Columns(9).ColumnWidth = 22
        End If

        Dim ds = Add(report, "HEC-1 실행정보") : Title(ds, "HEC-1 실행 · 입력과 출력", "H")
        ds.Columns(1).ColumnWidth = 32 : ds.Columns(2).ColumnWidth = 28
        ds.Range("A3").Value2 = "계산 엔진" : ds.Range("B3").Value2 = "HEC-1 (ROUTE.OUT 참조)" : ds.Range("A4").Value2 = "자료 저장 폴더" : ds.Range("B4").Value2 = result.Folder
        ds.Range("A5").Value2 = "실제 입력 DAT" : ds.Hyperlinks.Add(ds.Range("B5"), IO.Path.Combine(result.Folder, "ROUTE.DAT"), , , "입력파일 열기")
        ds.Range("A6").Value2 = "실제 출력 OUT" : ds.Hyperlinks.Add(ds.Range("B6"), IO.Path.Combine(result.Folder, "ROUTE.OUT"), , , "출력파일 열기")
        ds.Range("A7").Value2 = "정밀 유입·방류량" : ds.Hyperlinks.Add(ds.Range("B7"), IO.Path.Combine(result.Folder, "PUNCH"), , , "정밀 유량 열기")
        ds.Range("A8").Value2 = "OUT 최고수위 EL.m" : ds.Range("B8").Value2 = result.PeakStagePrinted
        ds.Range("A9").Value2 = "방류표 근사 최대차 m³/s" : ds.Range("B9").Value2 = result.CurveError
        ds.Range("A11:H13").Merge() : ds.Range("A11").WrapText = True : ds.Range("A11").Value2 = If(result.Warnings.Count = 0, "HEC-1 정상 종료 · 경고 없음", String.Join(vbCrLf, result.Warnings))
        ds.Range("A15:H18").Merge() : ds.Range("A15").WrapText = True : ds.Range("A15").Value2 = "시간별 수위·저류량은 HEC-1 정밀 유입·방류량으로 물수지 환산한 값입니다. OUT 최고수위(소수 둘째 자리)와 대조합니다. 시설별 배분유량은 HEC-1 합계유량을 시설곡선 비율로 배분한 참고값이며 HEC-1의 개별 시설 출력은 아닙니다. 끝 유입이 0이면 1E-10 m³/s 표식으로 마지막 양수 유입의 연장을 방지합니다."
        Header(ds, 20, {"HEC-1 표고 EL.m", "용량 m³", "SV 입력 천m³", "합계방류량 m³/s"})
        ' One row per rating point, starting at row 21. Column C repeats the volume in thousands
        ' of m³. The 0.000000 format below covers 20 rows, A21:D40.
        For i = 0 To result.Levels.Length - 1
            ds.Cells(i + 21, 1).Value2 = result.Levels(i)
            ds.Cells(i + 21, 2).Value2 = result.Volumes(i)
            ds.Cells(i + 21, 3).Value2 = result.Volumes(i) / 1000
            ds.Cells(i + 21, 4).Value2 = result.Discharges(i)
        Next
        ds.Range("A21:D40").NumberFormat = "0.000000"
        If result.DirectStage Then
            ds.Range("A15").Value2 = "HEC-1 분석. 수위·저류량은 HEC-1 DSS 직접값을 재조회해 정밀 출력했습니다. 총방류=자연방류(POND)+펌프배수(PUMP). LEVEL·STORE 조회 지점은 수위·저류량을 내보내기 위한 보조 지점이므로 그 지점의 FLOW 표시는 방류량이 아닙니다. 그룹별 유량은 별도 출력하지 않습니다."
            ds.Range("F5").Value2 = "DSS 원본"
            ds.Hyperlinks.Add(ds.Range("G5"), IO.Path.Combine(result.Folder, "ROUTE.DSS"), , , "DSS 파일")
        End If
        If input.Pumps.Count > 0 Then
            ' Pump inputs are listed from row 44 down, one row per pump group, in input order.
            ds.Range("A43").Value2 = "펌프 입력: 시설명 / 대수 / 대당용량 m³/s / 가동수위 / 정지수위"
            For i = 0 To input.Pumps.Count - 1
                Dim p = input.Pumps(i)
                ds.Cells(44 + i, 1).Value2 = p.Name
                ds.Cells(44 + i, 2).Value2 = p.Count
                ds.Cells(44 + i, 3).Value2 = p.Capacity
                ds.Cells(44 + i, 4).Value2 = p.OnLevel
                ds.Cells(44 + i, 5).Value2 = p.OffLevel
            Next
        End If
        ' Rewrites the notes on the report's copy of the settings sheet to describe this result
        ' instead of the input steps.
        Dim settings = Sheet(report, "저류지설정")
        settings.Range("A12").Value2 = "설정·시설·유입수문곡선 직접 입력 → 홍수추적 계산(HEC-1)"
        settings.Range("A23").Value2 = "이 결과는 HEC-1 실행 결과입니다. 계산간격은 정수 분, 최대 300시점이며 수위별 표는 20점 한도입니다. 실행정보에서 실제 DAT·OUT과 경고를 확인하세요."
        settings.Range("A29").Value2 = "수위·저류량은 HEC-1 유입·방류량의 물수지 환산값입니다. 시설별 유량은 합계 방류량의 배분값이며 HEC-1 개별 시설 출력이 아닙니다."
        If result.DirectStage Then settings.Range("A29").Value2 = "모든 분석의 수위·저류량은 HEC-1 DSS 직접 출력입니다. 총방류량은 자연방류와 펌프 배수의 합계이며 펌프 상태는 전체 그룹 합계 기준입니다."
        ' Activates the results sheet and freezes its banner row before returning the report.
        s.Activate() : app.ActiveWindow.SplitRow = 1 : app.ActiveWindow.FreezePanes = True : Return report
    End Function
    ''' <summary>
    ''' Adds a 580×270 line scatter chart at the given position. Each series plots rows 51 to
    ''' 50+count of one 1-based column against elapsed minutes in column A.
    ''' </summary>
    Private Shared Sub Chart(s As Worksheet, count As Integer, title As String, unit As String, columns As Integer(), names As String(), left As Double, top As Double)
        Dim ch = CType(s.ChartObjects.Add(left, top, 580, 270), ChartObject).Chart
        ch.ChartType = XlChartType.xlXYScatterLinesNoMarkers
        For i = 0 To columns.Length - 1
            Dim series = CType(ch.SeriesCollection.NewSeries(), Series)
            series.Name = names(i)
            series.XValues = s.Range("A51:A" & (50 + count))
            series.Values = s.Cells(51, columns(i)).Resize(count, 1)
        Next
        ch.HasTitle = True : ch.ChartTitle.Text = title
        ch.Axes(XlAxisType.xlCategory).HasTitle = True : ch.Axes(XlAxisType.xlCategory).AxisTitle.Text = "경과시간 분"
        ch.Axes(XlAxisType.xlValue).HasTitle = True : ch.Axes(XlAxisType.xlValue).AxisTitle.Text = unit
    End Sub
End Class
