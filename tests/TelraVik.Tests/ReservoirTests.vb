Imports System.Runtime.InteropServices
Imports System.Threading.Tasks
Imports Microsoft.Office.Interop.Excel
Imports TelraVik.RibbonAddIn

''' <summary>
''' The reservoir jobs as the ribbon starts them (the tab stays hidden without a licence), in the
''' Excel host with the shipped TelraVik.xlsm open beside HEC1.EXE.
''' </summary>
<Collection("process")>
Public Class ReservoirTests

    <Fact>
    Public Sub InputBookHasItsFourSheetsMarkerAndPumpColumns()
        Using mode As New TestMode()
            ' HostSession.Run opens the listed workbooks in the Excel host and then runs the
            ' function against it. Here that is the main workbook under mode.Root.
            Call New HostSession().Run({HostSession.MainWorkbook(mode.Root)},
                Function(host)
                    Dim book = ReservoirWorkbook.Create(host.App)
                    Assert.Same(book, host.App.ActiveWorkbook)
                    Assert.Equal({"저류지설정", "저류용량", "방류시설", "유입수문곡선"}, book.Worksheets.Cast(Of Worksheet)().Select(Function(s) s.Name))
                    Assert.Equal("저류지설정", CType(host.App.ActiveSheet, Worksheet).Name)
                    ' The marker in A27 and IsInput both identify the book as an input book. Sheet
                    ' order is checked exactly, because later code addresses sheets by name and
                    ' position.
                    Assert.Equal(ReservoirWorkbook.Revision, Sheet(book, "저류지설정").Range("A27").Value2)
                    ' B6 holds the calculation step in seconds: 60 by default, while Filled sets
                    ' 300 for a 5-minute step.
                    Assert.Equal(60.0, Sheet(book, "저류지설정").Range("B6").Value2)
                    Assert.Equal({"펌프 대당용량 m³/s", "펌프 가동수위 EL.m", "펌프 정지수위 EL.m"}, CType(Sheet(book, "방류시설").Range("M5:O5").Value2, Object(,)).Cast(Of String)())
                    Assert.True(ReservoirWorkbook.IsInput(book))
                    Return Task.CompletedTask
                End Function)
        End Using
    End Sub

    <Fact>
    Public Sub CalculationRoutesTheInflowThroughHec1AndWritesTheReport()
        Using mode As New TestMode()
            Call New HostSession().Run({Path.Combine(HostSession.Folder, "TelraVik.xlsm")},
                Function(host)
                    Dim input = Filled(host.App)
                    ' Saving gives the input its own file under mode.Root. PickInput must then
                    ' choose this book rather than the open macro workbook.
                    input.SaveAs(Path.Combine(mode.Root, "저류지.xlsx"), XlFileFormat.xlOpenXMLWorkbook)
                    Dim source = ReservoirWorkbook.PickInput(host.App)
                    Assert.Same(input, source)
                    ' CalculateActive builds a separate report book and activates it; the input
                    ' stays a distinct workbook.
                    ReservoirWorkbook.CalculateActive(host.App, source)
                    Dim report = host.App.ActiveWorkbook
                    Assert.NotSame(input, report)
                    Assert.Equal({"홍수추적결과", "저류지설정", "저류용량", "방류시설", "유입수문곡선", "자동 적용계수", "HEC-1 실행정보"}, report.Worksheets.Cast(Of Worksheet)().Select(Function(s) s.Name))
                    Dim result = Sheet(report, "홍수추적결과"), run = Sheet(report, "HEC-1 실행정보")

                    ' The same routing by hand on the 20-point table the engine was given.
                    Dim levels = Column(run, 1), volumes = Column(run, 2), discharges = Column(run, 4)
                    ' This is the storage-indication value 2S/Δt + O, with Δt = 300 s to match B6.
                    Dim indication = Function(z As Double) 2 * ReservoirModel.Interp(levels, volumes, z) / 300 + ReservoirModel.Interp(levels, discharges, z)
                    ' The 49 inflow ordinates are taken every 5 minutes from 0 to 240 minutes on
                    ' the triangle 0→4→0. For example, j = 6 is 30 minutes, which gives 2.0 m³/s.
                    ' The last ordinate is set to 1e-10 instead of 0.
                    Dim inflow = Enumerable.Range(0, 49).Select(Function(j) If(j < 48, ReservoirModel.Interp({0, 60, 180, 240}, {0, 4, 0, 0}, j * 5.0), 0.0000000001)).ToArray()
                    ' Routing starts at level 10, the initial level written to B4 by Filled.
                    Dim level = 10.0, peak = level, peakOut = 0.0
                    For j = 1 To inflow.Length - 1
                        ' The right-hand side I1 + I2 + (2S1/Δt − O1) equals 2S2/Δt + O2, the
                        ' value the new level must reach.
                        Dim sum = inflow(j - 1) + inflow(j) + indication(level) - 2 * ReservoirModel.Interp(levels, discharges, level)
                        Dim lo = levels(0), hi = levels.Last()
                        ' Sixty halvings of the table's level range shrink the bracket far below
                        ' the 4 decimals asserted. This relies on indication rising with level.
                        For i = 1 To 60
                            If indication((lo + hi) / 2) > sum Then hi = (lo + hi) / 2 Else lo = (lo + hi) / 2
                        Next
                        ' The lower bound of the bracket becomes the new level. The peak level and
                        ' peak outflow are tracked over all steps.
                        level = lo : peak = Math.Max(peak, level) : peakOut = Math.Max(peakOut, ReservoirModel.Interp(levels, discharges, level))
                    Next
                    Assert.Equal(peak, CDbl(result.Range("C4").Value2), 4)
                    Assert.Equal(peakOut, CDbl(result.Range("C6").Value2), 4)
                    ' Rows 51–110 of column A must hold exactly 49 entries, one per inflow
                    ' ordinate.
                    Assert.Equal(49, Enumerable.Range(51, 60).Count(Function(r) result.Cells(r, 1).Value2 IsNot Nothing))
                    Assert.Equal({"W1 배분 m³/s", "P1 배분 m³/s", "자연방류 합계 m³/s"}, CType(result.Range("H50:J50").Value2, Object(,)).Cast(Of String)())
                    Assert.StartsWith("허용수위 이내 / 허용방류량 이내 / HEC-1 정상 종료 / 계산: ", CStr(result.Range("A13").Value2))
                    ' B8 of the run sheet holds the peak level rounded to 2 decimals.
                    Assert.Equal(Math.Round(peak, 2), CDbl(run.Range("B8").Value2), 6)

                    Dim folder = CStr(run.Range("B4").Value2)
                    ' Each run writes its files to a subfolder of HEC1_홍수추적 under mode.Root.
                    Assert.Equal(Path.Combine(mode.Root, "HEC1_홍수추적"), Path.GetDirectoryName(folder))
                    Assert.All({"ROUTE.DAT", "ROUTE.OUT", "PUNCH", "ROUTE.DSS", "실행기록.txt", "계산설명.txt"}, Sub(f) Assert.True(File.Exists(Path.Combine(folder, f)), f))
                    ' The second line of ROUTE.DAT is the IT record, which carries the 5-minute
                    ' interval and the 49 ordinates.
                    Assert.Equal("IT     5 01JAN00       0      49", File.ReadLines(Path.Combine(folder, "ROUTE.DAT")).ElementAt(1))

                    ' A lower allowed level is reported as exceeded.
                    Sheet(input, "저류지설정").Range("B7").Value2 = 13
                    ReservoirWorkbook.CalculateActive(host.App, input)
                    Assert.StartsWith("허용수위 초과 / ", CStr(Sheet(host.App.ActiveWorkbook, "홍수추적결과").Range("A13").Value2))
                    Return Task.CompletedTask
                End Function)
        End Using
    End Sub

    <Fact>
    Public Sub CurveImportStopsAtTheMainWorkbooksMacroAndLeavesTheInputAsItWas()
        Using mode As New TestMode()
            Call New HostSession().Run({Path.Combine(HostSession.Folder, "TelraVik.xlsm")},
                Function(host)
                    Dim hec = host.App.Workbooks.Add()
                    ' This extra book with a 수문곡선 sheet is open beside the input while the import
                    ' runs.
                    CType(hec.Worksheets(1), Worksheet).Name = "수문곡선"
                    Dim input = Filled(host.App)
                    Dim before = CType(Sheet(input, "유입수문곡선").Range("A3:B12").Value2, Object(,))
                    ' The file number is asked in VB's input box; its default 1 is taken.
                    Dim answer As New Windows.Forms.Timer() With {.Interval = 20}
                    AddHandler answer.Tick, Sub()
                                                Dim box = Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Text = "수문곡선 가져오기")
                                                If box IsNot Nothing Then answer.Stop() : box.AcceptButton.PerformClick()
                                            End Sub
                    answer.Start()
                    ' The import reaches the main workbook's HecRefreshCurveFor macro, whose
                    ' failure comes back as a COMException. The inflow cells A3:B12 must be
                    ' unchanged afterwards.
                    Dim failure = Assert.Throws(Of COMException)(Sub() ReservoirWorkbook.ImportCurve(host.App))
                    answer.Dispose()
                    Assert.Contains("'TelraVik.xlsm'!HecRefreshCurveFor", failure.Message)
                    Assert.Equal(before, CType(Sheet(input, "유입수문곡선").Range("A3:B12").Value2, Object(,)))
                    Return Task.CompletedTask
                End Function)
        End Using
    End Sub

    <Fact>
    Public Sub CalculationRefusesBadStepsOffStepInflowAMissingEngineAndAShortCapacityTable()
        Using mode As New TestMode()
            Call New HostSession().Run({HostSession.MainWorkbook(mode.Root)},
                Function(host)
                    Dim input = Filled(host.App)
                    input.SaveAs(Path.Combine(mode.Root, "저류지.xlsx"), XlFileFormat.xlOpenXMLWorkbook)
                    Dim settings = Sheet(input, "저류지설정")
                    ' The engine is missing in every case below, so each later, different message
                    ' shows that its check runs before the search for HEC1.EXE.
                    Assert.Equal("HEC1.EXE를 찾지 못했습니다. TelraVik 설치 폴더의 실행파일을 확인하세요. 자체 추적으로 대체하지 않습니다.", Refusal(host.App, input))
                    settings.Range("B6").Value2 = 120
                    ' A step of 120 s is 2 minutes, which is not in the supported list.
                    Assert.Equal("HEC-1 DSS 직접 출력은 1·5·10·15·30·60분 간격을 지원합니다.", Refusal(host.App, input))
                    settings.Range("B6").Value2 = 300
                    ' An inflow time of 7 minutes is not a multiple of the 5-minute step.
                    Sheet(input, "유입수문곡선").Range("A7").Value2 = 7
                    Assert.StartsWith("유입자료의 모든 시간이 계산간격의 배수여야 합니다.", Refusal(host.App, input))
                    Sheet(input, "유입수문곡선").Range("A7").Value2 = 60
                    ' Removing the 15 m row leaves the capacity table topping out at 14, which
                    ' breaks the level order the message names.
                    Sheet(input, "저류용량").Range("A11:B11").ClearContents()
                    Assert.Equal("초기수위 < 제방고 ≤ 용량표 상단, 허용수위 ≤ 제방고 조건을 확인하세요.", Refusal(host.App, input))
                    ' None of the refusals may create the HEC-1 run folder.
                    Assert.False(Directory.Exists(Path.Combine(mode.Root, "HEC1_홍수추적")))
                    Return Task.CompletedTask
                End Function)
        End Using
    End Sub

    ''' <summary>
    ''' A new input book filled as a user would: a storage table to 15 m, a pipe and a weir, and a
    ''' triangular inflow peaking at 4 m³/s after an hour, on a 5-minute step.
    ''' </summary>
    Private Shared Function Filled(app As Application) As Workbook
        Dim book = ReservoirWorkbook.Create(app)
        ' B4:B9 are filled top to bottom with 10, 9, 300, 14, 14.5 and 3. B4 is the initial level,
        ' B6 the step in seconds and B7 the allowed level, as the tests above rely on.
        Sheet(book, "저류지설정").Range("B4:B9").Value2 = New Object(,) {{10}, {9}, {300}, {14}, {14.5}, {3}}
        Sheet(book, "저류용량").Range("A6:B11").Value2 = New Object(,) {{10, 0}, {11, 2000}, {12, 5000}, {13, 9000}, {14, 14000}, {15, 20000}}
        ' Row 6 describes a weir and row 7 a horizontal pipe in columns A:L. The pump columns M:O
        ' are left empty.
        Sheet(book, "방류시설").Range("A6:L7").Value2 = New Object(,) {
            {"W1", "웨어", 1, Nothing, Nothing, Nothing, Nothing, Nothing, 13, 2, Nothing, Nothing},
            {"P1", "수평관", 1, "콘크리트관", 0.6, 20, 10, 9.8, Nothing, Nothing, Nothing, "직각입구+두부벽"}}
        ' Inflow times are in minutes, starting at row 6.
        Sheet(book, "유입수문곡선").Range("A6:B9").Value2 = New Object(,) {{0, 0}, {60, 4}, {180, 0}, {240, 0}}
        Return book
    End Function

    Private Shared Function Refusal(app As Application, input As Workbook) As String
        ' The helper returns the message of the ArgumentException that CalculateActive must throw,
        ' and fails the test if nothing is thrown.
        Return Assert.Throws(Of ArgumentException)(Sub() ReservoirWorkbook.CalculateActive(app, input)).Message
    End Function

    ''' <summary>Rows 21–40 of a column of the HEC-1 run sheet: the table the engine was given.</summary>
    Private Shared Function Column(s As Worksheet, c As Integer) As Double()
        ' CDbl turns an empty cell into 0.
        Return Enumerable.Range(21, 20).Select(Function(r) CDbl(s.Cells(r, c).Value2)).ToArray()
    End Function

    Private Shared Function Sheet(b As Workbook, name As String) As Worksheet
        Return CType(b.Worksheets(name), Worksheet)
    End Function
End Class
