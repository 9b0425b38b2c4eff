Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports Newtonsoft.Json.Linq
Imports TelraVik.RibbonAddIn

''' <summary>
''' 토적표 작성 (the ribbon's MASS workflow) and CAD 수량표 가져오기 with the CAD stand-in's drawing,
''' in the Excel host behind the licence check; dialogs are answered as a user would.
''' </summary>
<Collection("process")>
Public Class CadEarthworkTests
    ''' <summary>
    ''' These are the cells and header texts of the legacy 25-column 토적(단면적) layout. Row 1 holds the
    ''' group headings and row 2 the sub-columns, and LegacyBook writes the data from row 3.
    ''' </summary>
    Private Shared ReadOnly LegacyHeaders As New Dictionary(Of String, String) From {
        {"A1", "측점"}, {"D1", "거리"}, {"E1", "흙쌓기"}, {"F2", "토사DZ"}, {"G2", "토사DT"}, {"H2", "리핑암"},
        {"I2", "발파암"}, {"J2", "답"}, {"K2", "답외"}, {"L2", "성토부"}, {"M2", "절토부"}, {"N2", "줄떼"},
        {"O2", "거적떼"}, {"P1", "층따기"}, {"Q1", "법면다짐"}, {"R1", "벌목"}, {"S1", "벌개재근"}, {"T1", "측구"},
        {"T2", "터파기"}, {"U2", "되메우기"}, {"V2", "둑쌓기"}, {"W1", "호안길이"}, {"X1", "사석부설"}, {"Y1", "필터매트"}}

    ''' <summary>
    ''' Rows are given as A, B, C, D, E…, so the second row is NO.4+0 at a distance of 30, and
    ''' LegacyBook pads the short third row with zeros.
    ''' </summary>
    <Fact>
    Public Sub EarthworkTableCopiesTheSheetsThenWritesVolumesHaulAndAZeroBalance()
        Using mode As New TestMode()
            Dim session As New HostSession()
            session.Run({HostSession.MainWorkbook(mode.Root)},
                Function(host)
                    Dim source = LegacyBook(host.App, {
                        New Object() {3, "+", 10, 0, 12.5, 3, 0, 0, 0, 10, 0, 0, 0, 0, 0, 1.2},
                        New Object() {4, "+", 0, 30, 20, 4.5, 0, 0.7, 0, 12, 0, 0, 0, 0, 0, 2},
                        New Object() {5, "+", 0, 40, 0, 30}})
                    ' The first run only copies the supplied sheets into a new workbook, adding
                    ' 산출설정, and leaves the source workbook with its single sheet.
                    RunEarthwork(host)
                    Assert.StartsWith("제공 양식을 복사했습니다.", session.Messages.Last())
                    Dim copy = host.App.ActiveWorkbook
                    Assert.Equal({"토적(단면적)", "산출설정"}, Names(copy))
                    Assert.Equal({"토적(단면적)"}, Names(source))

                    Dim settings = CType(copy.Worksheets("산출설정"), Worksheet)
                    ' B12 = 2 lies outside the allowed 0 or 1, so the run stops with that message
                    ' and writes nothing.
                    settings.Range("B12").Value2 = 2
                    RunEarthwork(host)
                    Assert.Equal("빈 수량 승인은 0 또는 1입니다.", session.Messages.Last())

                    settings.Range("B12").Value2 = 0
                    session.Buttons("[") = "OK"
                    RunEarthwork(host)
                    Assert.StartsWith("수량산출서·토적(체적)·Mass·토공유동·누가토량도를 작성하고", session.Messages.Last())
                    Dim output = host.App.ActiveWorkbook
                    ' The full run adds six sheets after the two copied ones, in exactly this
                    ' order.
                    Assert.Equal({"토적(단면적)", "산출설정", "수량산출서", "Mass", "토적(체적)", "토공유동", "계산검토", "누가토량도"}, Names(output))
                    Dim volumes = CType(output.Worksheets("토적(체적)"), Worksheet)
                    ' E, F, H and P follow average end area times D4 = 30, for example E4 = (12.5
                    ' + 20) ÷ 2 × 30 = 487.5 and P4 = (1.2 + 2) ÷ 2 × 30 = 48.
                    Assert.Equal({487.5, 112.5, 10.5, 66.0, 48.0}, {"E4", "F4", "H4", "J4", "P4"}.Select(Function(a) Math.Round(CDbl(volumes.Range(a).Value2), 4)))
                    ' (4.5 + 30) ÷ 2 × 40 = 690, using row 5's F of 30 and distance of 40.
                    Assert.Equal(690.0, CDbl(volumes.Range("F5").Value2), 6)
                    Dim mass = CType(output.Worksheets("Mass"), Worksheet)
                    ' J accumulates E minus F. Row 2 gives 155.7 − 541.6667 = −385.9667, and row 3
                    ' adds 726 − 444.4444 = 281.5556, which gives −104.4111.
                    Assert.Equal({155.7, 541.6667, -385.9667, 726.0, 444.4444, -104.4111}, {"E2", "F2", "J2", "E3", "F3", "J3"}.Select(Function(a) Math.Round(CDbl(mass.Range(a).Value2), 4)))
                    Dim haul = CType(CType(output.Worksheets("토공유동"), Worksheet).Range("A2:F5").Value2, Object(,))
                    ' The first haul row moves row 3's surplus of 281.5556 from 4+0~5+0 back to
                    ' 3+10~4+0.
                    Assert.Equal({"종방향 이동", "4+0~5+0", "3+10~4+0", "281.5556", "35"}, {haul(1, 2), haul(1, 3), haul(1, 4), Math.Round(CDbl(haul(1, 5)), 4).ToString(), haul(1, 6).ToString()})
                    Assert.Equal({"부족토", "재사용 제외", "재사용 제외"}, {haul(2, 2), haul(3, 2), haul(4, 2)})
                    ' What the move leaves uncovered, 385.9667 − 281.5556 = 104.4111, appears as
                    ' 부족토 with a positive sign.
                    Assert.Equal({104.4111, 81.3, 66.0}, {2, 3, 4}.Select(Function(r) Math.Round(CDbl(haul(r, 5)), 4)))
                    Dim check = CType(output.Worksheets("계산검토"), Worksheet)
                    Assert.Same(check, host.App.ActiveSheet)
                    ' 계산검토 must be left active, with both differences zero to six places and every
                    ' status reading 일치.
                    Assert.Equal({0.0, 0.0}, {Math.Round(CDbl(check.Range("B2").Value2), 6), Math.Round(CDbl(check.Range("B3").Value2), 6)})
                    Assert.Equal({"일치", "일치", "현재 입력과 일치"}, {check.Range("C2").Value2, check.Range("C3").Value2, check.Range("C10").Value2})
                    Return Task.CompletedTask
                End Function)
        End Using
    End Sub

    <Fact>
    Public Sub CadQuantityTableMakesACompactBookThenMergesTheSameDrawingIntoIt()
        Using mode As New TestMode()
            ' CAD_STANDIN_DRAWING is pointed at the JSON file that QuantityDrawing writes, and
            ' each later SetVariable switches the drawing for the imports that follow.
            mode.SetVariable("CAD_STANDIN_DRAWING", QuantityDrawing(mode.Root))
            Call New HostSession().Run({HostSession.MainWorkbook(mode.Root)},
                Async Function(host)
                    ' The answers are an interval of 40 and a new table, so the new workbook holds
                    ' only 토적(단면적).
                    Await ImportCad(host, True, "40", "새 토적표 작성")
                    Dim sheet = CType(host.App.ActiveSheet, Worksheet)
                    Assert.Equal({"토적(단면적)"}, Names(CType(sheet.Parent, Workbook)))
                    AssertCompactRows(sheet)
                    ' AF1 keeps the interval that was entered.
                    Assert.Equal(40.0, sheet.Range("AF1").Value2)

                    ' The user changed NO.3+10 and dropped NO.4; the same drawing puts both back.
                    sheet.Range("E3").Value2 = 99
                    ' After E3 is edited and row 4 is cleared, merging the same drawing must
                    ' restore 12.5 in E3 and write NO.4 again.
                    sheet.Range("A4:AC4").ClearContents()
                    Await ImportCad(host, True, "40", "기존 토적표에 추가", "A1")
                    AssertCompactRows(sheet)
                    ' The distance is (A4 − A3) × interval + C4 − C3, here (4 − 3) × 40 + 0 − 10 =
                    ' 30, which matches D4 in AssertCompactRows.
                    Assert.Equal("=(A4-A3)*40+C4-C3", sheet.Range("D4").Formula)

                    ' Where a comma is the decimal separator the new book holds the same numbers.
                    Dim culture = Threading.Thread.CurrentThread.CurrentCulture
                    ' de-DE uses a comma as the decimal separator. The culture is restored in
                    ' Finally so that later steps and tests run under the original one.
                    Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                    Try
                        Await ImportCad(host, True, "40", "새 토적표 작성")
                    Finally
                        Threading.Thread.CurrentThread.CurrentCulture = culture
                    End Try
                    AssertCompactRows(CType(host.App.ActiveSheet, Worksheet))

                    ' An 11th row makes the table one of labelled rows, read by the texts' heights, here turned a
                    ' quarter in a block inserted turned back; 흙쌓기 is still the embankment.
                    mode.SetVariable("CAD_STANDIN_DRAWING", QuantityDrawing(mode.Root, turned:=True, extraRow:=True))
                    ' The turned drawing with its 11th row must still put 흙쌓기's 12.5 in E3.
                    Await ImportCad(host, True, "40", "새 토적표 작성")
                    Assert.Equal(12.5, CType(host.App.ActiveSheet, Worksheet).Range("E3").Value2)
                End Function)
        End Using
    End Sub

    <Fact>
    Public Sub CadQuantityTableAppendsToALegacySheetAndStopsOnItsErrors()
        Using mode As New TestMode()
            Dim session As New HostSession()
            session.Run({HostSession.MainWorkbook(mode.Root)},
                Async Function(host)
                    Const Failed = "CAD 수량표를 가져오지 못했습니다." & vbCrLf
                    ' No drawing has been set in this test yet, so only the first choice is made
                    ' and the import must fail with the no-drawing message.
                    Await ImportCad(host, False)
                    Assert.Equal(Failed & "실행 중인 AutoCAD/CADian 도면이 없습니다. AutoCAD LT는 WaterLisp의 토적표 엑셀 입력(D11)을 사용하세요.", session.Messages.Last())

                    ' Texts rotated by 90 are refused with the message about rotated or mirrored
                    ' tables.
                    mode.SetVariable("CAD_STANDIN_DRAWING", QuantityDrawing(mode.Root, 90))
                    Await ImportCad(host, True)
                    Assert.StartsWith(Failed & "회전·반전 표는 수평 방향으로 맞춰 주세요: ", session.Messages.Last())

                    mode.SetVariable("CAD_STANDIN_DRAWING", QuantityDrawing(mode.Root))
                    ' With an interval of 10, NO.3+10's extra distance of 10 is not less than the
                    ' interval, so the import stops with that message.
                    Await ImportCad(host, True, "10")
                    Assert.Equal(Failed & "3+10: 추가거리가 측점 간격 이상입니다. 측점 간격 설정을 확인하세요.", session.Messages.Last())

                    ' The legacy book's only data row is NO.3, with every other column zero.
                    Dim book = LegacyBook(host.App, {New Object() {3, "+", 0, 0}})
                    Dim count = session.Messages.Count
                    Await ImportCad(host, True, "40", "기존 토적표에 추가", "A1")
                    ' A successful append shows no message, so the message count stays the same.
                    Assert.Equal(count, session.Messages.Count)
                    ' NO.3+10 lands on row 4 after the existing NO.3, with a distance of 10. NO.4
                    ' follows on row 5 with 40 − 10 = 30, and values go into the legacy columns,
                    ' for example 3.0 under 토사DZ.
                    Dim rows = CType(CType(book.Worksheets(1), Worksheet).Range("A4:Y5").Value2, Object(,))
                    Assert.Equal(New Object() {3.0, "+", 10.0, 10.0, 12.5, 3.0, Nothing, Nothing, Nothing, 10.0, Nothing, 8.2, Nothing, 5.1, Nothing, 1.2, 6.0, Nothing, Nothing, 0.8, 0.5, Nothing, Nothing, Nothing, Nothing},
                                 Enumerable.Range(1, 25).Select(Function(c) rows(1, c)))
                    Assert.Equal(New Object() {4.0, "+", 0.0, 30.0, 20.0, 4.5, Nothing, 0.7, Nothing, 12.0}, Enumerable.Range(1, 10).Select(Function(c) rows(2, c)))
                End Function)
        End Using
    End Sub

    ''' <summary>NO.3+10 and NO.4 in the compact layout (A..W, 리핑암 in AB), on rows 3 and 4.</summary>
    Private Shared Sub AssertCompactRows(sheet As Worksheet)
        ' In the compact layout, A..R hold the values. NO.4's 리핑암 of 0.7 sits in AB, with AA and
        ' AC left empty.
        Dim rows = CType(sheet.Range("A3:AC4").Value2, Object(,))
        Assert.Equal(New Object() {3.0, "+", 10.0, 0.0, 12.5, 3.0, 10.0, Nothing, 8.2, Nothing, 5.1, Nothing, 1.2, 6.0, Nothing, Nothing, 0.8, 0.5},
                     Enumerable.Range(1, 18).Select(Function(c) rows(1, c)))
        Assert.Equal(New Object() {4.0, "+", 0.0, 30.0, 20.0, 4.5, 12.0, Nothing, Nothing, Nothing, Nothing, Nothing, 2.0, Nothing, Nothing, Nothing, 1.0, 0.6},
                     Enumerable.Range(1, 18).Select(Function(c) rows(2, c)))
        Assert.Equal(New Object() {Nothing, 0.7, Nothing}, {rows(2, 27), rows(2, 28), rows(2, 29)})
    End Sub

    ''' <summary>
    ''' CAD 수량표 가져오기 as a user answers it, as far as the answers given go: the whole drawing
    ''' picked, then the interval, the destination and the cell of the sheet to add to.
    ''' </summary>
    Private Shared Async Function ImportCad(host As ExcelHost, pick As Boolean, ParamArray answers As String()) As Task
        Dim addIn = CType(host.AddIn, ThisAddIn)
        addIn.StartCadQuantityTable()
        ' With pick False and no answers, only the first choice is made before the wait for the
        ' job to end.
        Press(Await Shown("CAD 수량표 가져오기", "AutoCAD · CADian에서 바로 가져오기"), "AutoCAD · CADian에서 바로 가져오기")
        If pick Then
            Press(Await Shown("표를 읽을 CAD 도면", "이 도면에서 표 선택"), "이 도면에서 표 선택")
            Dim entities = Await Shown("CAD 객체 선택", "전체 선택")
            Press(entities, "전체 선택")
            Press(entities, "확인(Enter)")
        End If
        Dim titles = {"측점 간격", "CAD 수량 작성 방법", "기존 토적표에 추가"}
        ' Index 1 is a choice made by pressing the button whose text is the answer. Indexes 0 and
        ' 2 are text prompts that are filled in and confirmed with OK, and only as many prompts as
        ' there are answers are handled.
        For i = 0 To answers.Length - 1
            If i = 1 Then
                Press(Await Shown(titles(i), answers(i)), answers(i))
            Else
                Dim box = Await Shown(titles(i), "OK")
                box.Controls.OfType(Of TextBox)().Single().Text = answers(i)
                Press(box, "OK")
            End If
        Next
        Dim queued = GetType(ThisAddIn).GetField("cadQuantityQueued", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' Until is given a function that returns Nothing while cadQuantityQueued is True and the
        ' add-in once it is False.
        Await HostSession.Until(Function() If(CBool(queued.GetValue(addIn)), Nothing, addIn))
    End Function

    ''' <summary>The first open window whose title starts with the text and that has the button.</summary>
    Private Shared Function Shown(title As String, button As String) As Task(Of Form)
        ' Windows are matched by a title prefix together with the presence of the button, which
        ' tells apart prompts whose titles begin alike.
        Return HostSession.Shown(Function(f) f.Text.StartsWith(title) AndAlso Find(f, button) IsNot Nothing, Function() title & " not shown")
    End Function

    Private Shared Function Find(parent As Control, text As String) As Button
        Return HostSession.Descendants(parent).OfType(Of Button)().FirstOrDefault(Function(b) b.Text = text)
    End Function

    Private Shared Sub Press(window As Form, button As String)
        Find(window, button).PerformClick()
    End Sub

    ''' <summary>
    ''' A drawing with the two-panel, 10-row quantity table twice: NO.3+10 as texts (turned by the
    ''' angle, or turned a quarter in a block inserted a quarter back, or with an 11th row) and NO.4
    ''' as a TABLE 200 below.
    ''' </summary>
    Private Shared Function QuantityDrawing(folder As String, Optional angle As Double = 0, Optional turned As Boolean = False, Optional extraRow As Boolean = False) As String
        ' There are twenty labels, split into two panels of ten rows each.
        Dim labels = {"흙쌓기", "토사", "리핑암", "발파암", "답", "답외", "성토", "절토", "줄떼", "거적떼", "층따기", "법면다짐", "벌목", "벌개재근", "터파기", "되메우기", "둑쌓기", "호안길이", "사석부설", "필터매트"}
        Dim units = {"m2", "m2", "m2", "m2", "m", "m", "m", "m", "m", "m", "m2", "m", "m2", "m2", "m2", "m2", "m2", "m", "m2", "m2"}
        ' first holds NO.3+10's values as drawn texts, with "-" for empty; second holds NO.4's
        ' values, which go only into the table cells.
        Dim first = {"12.5", "3.0", "-", "-", "10.0", "-", "8.2", "-", "5.1", "-", "1.2", "6.0", "-", "-", "0.8", "0.5", "-", "-", "-", "-"}
        Dim second = {"20", "4.5", "0.7", "", "12", "-", "-", "-", "-", "-", "2", "-", "-", "-", "1.0", "0.6", "-", "-", "-", "-"}
        ' The table's columns 0..9 are centred on X 0, 10, 25, 40, 50, 60, 70, 85, 100, 110 of the texts.
        Dim cells = Enumerable.Range(0, 13).Select(Function(r) New String(9) {}).ToArray()
        ' When turned, texts collects the text entities for block QT; otherwise it is the
        ' drawing's own entity list.
        Dim entities As New JArray(), texts = If(turned, New JArray(), entities)
        ' add writes the text into the table cell if the row is below 13 and emits a text at Y =
        ' 110 − 5 × row, so row 3 is at 95. Turned, the text sits at (5 × row − 110, x) with
        ' rotation 90, and the block's −90 turns it back to (x, 110 − 5 × row).
        Dim add = Sub(text As String, column As Integer, x As Double, row As Integer)
                      ' Row 13, the extra row, exists only as drawn text, because cells has rows 0
                      ' to 12.
                      If row < cells.Length Then cells(row)(column) = text
                      texts.Add(New JObject From {{"type", "AcDbText"}, {"text", text}, {"at", If(turned, New JArray(5 * row - 110, x), New JArray(x, 110 - 5 * row))}, {"alignment", 10}, {"rotation", If(turned, 90, angle)}})
                  End Sub
        add("NO.3+10", 7, 80, 0)
        ' This overwrites the NO.3+10 that add put in the table's station cell, so the table
        ' carries NO.4 while the texts carry NO.3+10.
        cells(0)(7) = "NO.4"
        ' The left panel uses table columns 1 to 4 from X 10, and the right uses columns 6 to 9
        ' from X 70. Each panel's 구분, 단위 and 수량 sit at column offsets 0, 2 and 3.
        For Each header In {Tuple.Create(1, 10), Tuple.Create(6, 70)}
            add("구분", header.Item1, header.Item2, 2)
            add("단위", header.Item1 + 2, header.Item2 + 30, 2)
            add("수량", header.Item1 + 3, header.Item2 + 40, 2)
        Next
        For i = 0 To 19
            ' 3 + i Mod 10 gives rows 3 to 12 in each panel, and i below 10 selects the left
            ' panel.
            Dim column = If(i < 10, 1, 6), x = If(i < 10, 10, 70), row = 3 + i Mod 10
            add(labels(i), column, x, row)
            add(units(i), column + 2, x + 30, row)
            add(first(i), column + 3, x + 40, row)
            ' The table cell just filled with NO.3+10's value is replaced by NO.4's.
            cells(row)(column + 3) = second(i)
        Next
        If extraRow Then
            add("기타", 1, 10, 13) : add("m2", 3, 40, 13) : add("1.0", 4, 50, 13)
        End If
        ' The column widths add up to 120 starting from X −5, which gives the centres listed
        ' above. The top edge at Y −87.5 puts row 0's centre at −90, 200 below the texts' row 0 at
        ' Y 110.
        entities.Add(New JObject From {{"type", "AcDbTable"}, {"at", New JArray(-5, -87.5)}, {"columnWidths", New JArray(10, 10, 20, 10, 10, 10, 10, 20, 10, 10)},
            {"rowHeights", New JArray(Enumerable.Repeat(5, 13))}, {"cells", JArray.FromObject(cells)}})
        Dim drawing As New JObject From {{"entities", entities}}
        If turned Then
            ' The block reference is inserted at the origin, rotated −90, and its block QT has its
            ' origin at 0, 0.
            entities.Add(New JObject From {{"type", "AcDbBlockReference"}, {"name", "QT"}, {"at", New JArray(0, 0)}, {"rotation", -90}})
            drawing("blocks") = New JArray(New JObject From {{"name", "QT"}, {"origin", New JArray(0, 0)}, {"entities", texts}})
        End If
        ' The options are built into the file name, so each variant of the drawing gets its own
        ' file.
        Dim path = IO.Path.Combine(folder, "quantity" & angle & turned & extraRow & ".json")
        File.WriteAllText(path, drawing.ToString())
        Return path
    End Function

    ''' <summary>The ribbon's MASS action, which the hidden tab cannot reach here.</summary>
    Private Shared Sub RunEarthwork(host As ExcelHost)
        ' EarthworkWorkbook and its static Run are non-public, so they are reached by reflection
        ' and called with the application and Nothing.
        Dim workflow = GetType(ThisAddIn).Assembly.GetType("TelraVik.RibbonAddIn.EarthworkWorkbook")
        workflow.GetMethod("Run", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {host.App, Nothing})
    End Sub

    ''' <summary>A new book whose 토적(단면적) sheet has the legacy 25-column headers and these rows (A, B, C, D, E...).</summary>
    Private Shared Function LegacyBook(app As Microsoft.Office.Interop.Excel.Application, rows As Object()()) As Workbook
        Dim book = app.Workbooks.Add()
        Dim sheet = CType(book.Worksheets(1), Worksheet)
        sheet.Name = "토적(단면적)"
        For Each header In LegacyHeaders
            sheet.Range(header.Key).Value2 = header.Value
        Next
        ' The array has 25 columns, A to Y, and values a row leaves out become 0.
        Dim data(rows.Length - 1, 24) As Object
        For r = 0 To rows.Length - 1
            For c = 0 To 24
                data(r, c) = If(c < rows(r).Length, rows(r)(c), 0)
            Next
        Next
        ' Data starts on row 3, so three rows fill A3:Y5.
        sheet.Range("A3:Y" & rows.Length + 2).Value2 = data
        Return book
    End Function

    Private Shared Function Names(book As Workbook) As String()
        Return book.Worksheets.Cast(Of Worksheet)().Select(Function(s) s.Name).ToArray()
    End Function
End Class
