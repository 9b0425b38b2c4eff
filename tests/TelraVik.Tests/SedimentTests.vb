Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports ClosedXML.Excel
Imports Microsoft.Office.Interop.Excel
Imports TelraVik.RibbonAddIn

''' <summary>
''' 토사유출량: the add-in's own start (ThisAddIn.StartSediment) in the Excel host, behind the
''' failed licence check, with its dialogs answered as a user would.
''' </summary>
<Collection("process")>
Public Class SedimentTests

    <Fact>
    Public Sub InputBookHasTheCompactedSettingsAndOneTableSheetPerStage()
        Using mode As New TestMode()
            Dim target = Path.Combine(mode.Root, "입력.xlsx")
            Dim session As New HostSession()
            ' Counts(1, 2, 1) answers the stage-count dialog, then SaveAs answers the save dialog.
            ' The book is read back from disk with ClosedXML.
            session.Run({HostSession.MainWorkbook(mode.Root)}, Function(host) Sediment(host, "input", Counts(1, 2, 1), SaveAs(target)))
            Assert.Empty(Warnings(session))
            Using book As New XLWorkbook(target)
                Assert.Equal({"공통설정", "입력_개발전", "입력_개발중", "입력_개발후"}, book.Worksheets.Select(Function(s) s.Name))
                ' The defined name holds the literal "6" rather than a cell reference.
                Assert.Equal("""6""", book.DefinedNames.Single(Function(n) n.Name = "WS_SedimentInput").RefersTo)
                ' The settings table was cut from L:P to A:E with its validation.
                Dim common = book.Worksheet("공통설정")
                Assert.Equal({"항목", "전기간 / 단기", "장기", "토지이용", "VM"}, common.Range("A6:E6").Cells().Select(Function(c) c.GetString()))
                Assert.Equal({"전기간", "360", "General", "General"}, {"B7", "B8", "B9", "C9"}.Select(Function(a) common.Cell(a).GetString()))
                Assert.Equal({0.02, 0.8, 0.01, 0.01, 0, 0}, common.Range("E7:E12").Cells().Select(Function(c) c.GetDouble()))
                Assert.Equal({10.0, 1440}, {common.Cell("A37").GetDouble(), common.Cell("A47").GetDouble()})
                Assert.StartsWith("IFERROR(", common.Cell("B37").FormulaA1)
                Assert.Equal(XLAllowedValues.List, common.Cell("B9").GetDataValidation().AllowedValues)
                Assert.Equal("1440", common.Cell("B8").GetDataValidation().MaxValue)
                Assert.Equal(XLAllowedValues.Decimal, common.Cell("E12").GetDataValidation().AllowedValues)
                Dim during = book.Worksheet("입력_개발중")
                ' The during stage has two basins, so its table WSStage1 spans the header row plus
                ' rows 7–8, and row 9 stays empty.
                Assert.Equal(18, during.Range("A6:R6").Cells().Count(Function(c) c.GetString() <> ""))
                Assert.Equal("투수등급 P1 (1~6)", during.Cell("R6").GetString())
                Assert.Equal({"중-001", "중-002", ""}, {"A7", "A8", "A9"}.Select(Function(a) during.Cell(a).GetString()))
                Assert.Equal("A6:R8", during.Table("WSStage1").RangeAddress.ToStringRelative())
                Assert.Equal(XLAllowedValues.WholeNumber, during.Cell("R8").GetDataValidation().AllowedValues)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CalculationOfAnInputPickedFromDiskSavesLiveFormulasThatAgreeWithTheHandWorkedCase()
        Using mode As New TestMode()
            Dim input = Path.Combine(mode.Root, "토사.xlsx"), result = Path.Combine(mode.Root, "토사_결과.xlsx")
            Dim session As New HostSession()
            session.Run({HostSession.MainWorkbook(mode.Root)},
                Async Function(host)
                    ' An input is built with one basin in each stage.
                    Await Sediment(host, "input", Counts(1, 1, 1), SaveAs(input))
                    Dim book = host.App.ActiveWorkbook
                    ' The host lists the book that the job built with events off, and a click activates its sheet.
                    Dim node = Await HostSession.Until(Function() Listed(host).FirstOrDefault(Function(n) n.FullPath = "토사.xlsx\입력_개발후"))
                    ' The protected OnNodeMouseClick is invoked by reflection to stand for a mouse
                    ' click on the node.
                    GetType(TreeView).GetMethod("OnNodeMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(node.TreeView, {New TreeNodeMouseClickEventArgs(node, MouseButtons.Left, 1, 0, 0)})
                    Assert.Equal("입력_개발후", CType(host.App.ActiveSheet, Worksheet).Name)
                    ' I = 1500/(t^0.7+10); 10 ha a stage, only the land uses differ.
                    CType(book.Worksheets("공통설정"), Worksheet).Range("B11:B13").Value2 = New Object(,) {{1500}, {10}, {0.7}}
                    ' Each stage's land-use areas sum to 100000 m², matching the 10 ha area
                    ' written to B7.
                    Dim landUses = {New Object() {0, 0, 0, 100000, 0, 0}, New Object() {0, 60000, 0, 40000, 0, 0}, New Object() {0, 0, 30000, 20000, 50000, 0}}
                    For stage = 0 To 2
                        Dim sheet = CType(book.Worksheets(stage + 2), Worksheet)
                        sheet.Range("B7").Value2 = 100000
                        sheet.Range("C7:H7").Value2 = landUses(stage)
                        sheet.Range("I7:R7").Value2 = New Object() {20, 200, 10, 40, 10, 30, 10, 2, 2, 3}
                    Next
                    ' The input is saved and closed, so the calculate job must open it from disk
                    ' through the dialog.
                    book.Save() : book.Close()
                    ' The calculate job asks for two files in turn: the input to open, then the
                    ' result to save.
                    Await Sediment(host, "calculate", SaveAs(input), SaveAs(result))
                    ' The input opened for the job is closed again; the result stays open.
                    Assert.Equal({"TelraVik.xlsm", "토사_결과.xlsx"}, host.App.Workbooks.Cast(Of Workbook)().Select(Function(b) b.Name))
                    Assert.Equal("전중후비교", CType(host.App.ActiveSheet, Worksheet).Name)
                    Await HostSession.Until(Function() If(Listed(host).Where(Function(n) n.Level = 0).Select(Function(n) n.Text).SequenceEqual({"TelraVik.xlsm", "토사_결과.xlsx"}), host, Nothing),
                                            Function() String.Join(", ", Listed(host).Select(Function(n) n.FullPath)))
                End Function)
            Assert.StartsWith("결과 파일을 저장했습니다.", Assert.Single(Warnings(session)))
            Using book As New XLWorkbook(result)
                Assert.Equal({"전중후비교", "토사유출량", "토양침식량", "R_산출", "K_산출", "LS_산출", "VM_산출", "전달률_단위중량", "원단위법", "원단위기준", "공통설정", "입력_개발전", "입력_개발중", "입력_개발후"},
                             book.Worksheets.Select(Function(s) s.Name))
                ' The result book keeps a single defined name, holding the literal "3".
                Assert.Equal("""3""", book.DefinedNames.Single().RefersTo)
                ' R reads the intensities through the settings table moved back to A:E.
                Assert.Equal("'공통설정'!B38", book.Worksheet("R_산출").Cell("C8").FormulaA1.Split(","c).Last().TrimEnd(")"c))
                ' Computed also requires a formula in the cell, so these checks prove the saved
                ' book holds live formulas together with Excel's cached results.
                Assert.Equal(72.07, Computed(book, "R_산출", "C8"), 9)
                Assert.Equal(4.704303, Computed(book, "R_산출", "G20"), 6)
                Assert.Equal(339.0391, Computed(book, "R_산출", "G22"), 4)
                Assert.Equal(0.314035, Computed(book, "K_산출", "K7"), 6)
                Assert.Equal(3.664106, Computed(book, "LS_산출", "J12"), 6)
                Assert.Equal(0.639686, Computed(book, "전달률_단위중량", "L17"), 6)
                Assert.Equal(1.388754, Computed(book, "전달률_단위중량", "N7"), 6)
                ' Stage blocks start at rows 7, 12 and 17; VM is ROUND(Σ ha×VM, 3) over the area.
                Assert.Equal({0.1, 4.84, 0.05}, {"K7", "K12", "K17"}.Select(Function(a) Computed(book, "VM_산출", a)))
                Assert.Equal({39.0118, 1888.1711, 19.5059}, {"H8", "H13", "H18"}.Select(Function(a) Math.Round(Computed(book, "토양침식량", a), 4)))
                Assert.Equal({17.9696, 869.7276, 8.9848}, {"G8", "G13", "G18"}.Select(Function(a) Math.Round(Computed(book, "토사유출량", a), 4)))
                Assert.Equal({10.0, 2404, 47}, {"I8", "I13", "I18"}.Select(Function(a) Computed(book, "원단위법", a)))
                Dim comparison = book.Worksheet("전중후비교")
                Assert.Equal("전중후비교", comparison.Cell("A1").GetString())
                ' The comparison subtracts the before stage. For example, 869.7276 − 17.9696 =
                ' 851.758 and 8.9848 − 17.9696 = −8.985 for the yields, and 2404 − 10 = 2394 and
                ' 47 − 10 = 37 for the unit-load results.
                Assert.Equal({851.758, -8.985, 2394, 37}, {"E10", "F10", "E11", "F11"}.Select(Function(a) Math.Round(Computed(book, "전중후비교", a), 3)))
                Assert.Equal({"완료", "완료", "완료"}, comparison.Range("B12:D12").Cells().Select(Function(c) c.CachedValue.ToString()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ResultsViewOpensThePickedResultAtTheChosenSheet()
        Using mode As New TestMode()
            Dim result = Path.Combine(mode.Root, "결과.xlsx")
            Dim session As New HostSession()
            session.Run({HostSession.MainWorkbook(mode.Root)},
                Async Function(host)
                    Await Sediment(host, "input", Counts(1, 1, 1), SaveAs(Path.Combine(mode.Root, "입력.xlsx")))
                    Await Sediment(host, "calculate", SaveAs(result))
                    ' The result is closed and the main workbook activated, so the results view
                    ' has to open the file itself.
                    host.App.ActiveWorkbook.Close()
                    host.App.Workbooks("TelraVik.xlsm").Activate()
                    Await Sediment(host, "results", SaveAs(result), Sub(view)
                                                                         ' The view lists sheet names in a single ListBox.
                                                                         ' Choosing one and accepting must open the result at
                                                                         ' that sheet.
                                                                         view.Controls.OfType(Of ListBox)().Single().SelectedItem = "LS_산출"
                                                                         view.AcceptButton.PerformClick()
                                                                     End Sub)
                    Assert.Equal("결과.xlsx", host.App.ActiveWorkbook.Name)
                    Assert.Equal("LS_산출", CType(host.App.ActiveSheet, Worksheet).Name)
                End Function)
        End Using
    End Sub

    <Fact>
    Public Sub JobsRefuseAPlainBookAResultNamedAsTheInputAStageWithoutBasinsAndAnUnknownAction()
        Using mode As New TestMode()
            Dim plain = Path.Combine(mode.Root, "일반.xlsx"), input = Path.Combine(mode.Root, "입력.xlsx"), result = Path.Combine(mode.Root, "결과.xlsx")
            Dim session As New HostSession()
            session.Run({HostSession.MainWorkbook(mode.Root)},
                Async Function(host)
                    Dim other = host.App.Workbooks.Add()
                    other.SaveAs(plain) : other.Close()
                    ' A plain book is refused, and no workbook besides the main one may be left
                    ' open.
                    Await Sediment(host, "calculate", SaveAs(plain))
                    Assert.Equal({"TelraVik.xlsm"}, host.App.Workbooks.Cast(Of Workbook)().Select(Function(b) b.Name))

                    Await Sediment(host, "input", Counts(1, 1, 1), SaveAs(input))
                    ' Without the file the save dialog does not ask to overwrite the open input.
                    File.Delete(input)
                    Await Sediment(host, "calculate", SaveAs(input))
                    CType(host.App.ActiveWorkbook.Worksheets("입력_개발중"), Worksheet).Range("A7").Value2 = ""
                    Await Sediment(host, "calculate", SaveAs(result))
                    ' An unknown action is refused without any dialog, so no answers are passed.
                    Await Sediment(host, "보기")
                    Assert.Equal({"TelraVik.xlsm", "입력.xlsx"}, host.App.Workbooks.Cast(Of Workbook)().Select(Function(b) b.Name))
                End Function)
            ' The warnings arrive in the order of the four refusals above, and none of the jobs
            ' may write the result file.
            Assert.Equal({"입력자료 만들기로 생성한 4개 시트의 입력 파일을 선택하세요.",
                          "입력자료와 결과 파일의 이름을 다르게 지정하세요.",
                          "입력_개발중: 유역 수는 1~500개여야 합니다.",
                          "알 수 없는 작업입니다."}, Warnings(session))
            Assert.False(File.Exists(result))
        End Using
    End Sub

    ''' <summary>The messages shown, less the failed licence check's.</summary>
    Private Shared Function Warnings(session As HostSession) As String()
        ' Messages starting with the failed licence check's prefix are dropped, because every job
        ' in this host shows that message first.
        Return session.Messages.Where(Function(m) Not m.StartsWith("구독 인증 실패")).ToArray()
    End Function

    ''' <summary>The books of the host's list, each followed by its sheets.</summary>
    Private Shared Function Listed(host As ExcelHost) As IEnumerable(Of TreeNode)
        ' Only two tree levels are flattened: each book node is followed by its sheet nodes.
        Return host.Controls.OfType(Of TreeView)().Single().Nodes.Cast(Of TreeNode)().SelectMany(Function(b) {b}.Concat(b.Nodes.Cast(Of TreeNode)()))
    End Function

    ''' <summary>The value a formula of the saved book had.</summary>
    Private Shared Function Computed(book As XLWorkbook, sheet As String, address As String) As Double
        Dim cell = book.Worksheet(sheet).Cell(address)
        Assert.True(cell.HasFormula, sheet & "!" & address)
        ' CachedValue is the value Excel stored at save time; ClosedXML does not recalculate it
        ' here.
        Return cell.CachedValue.GetNumber()
    End Function

    ''' <summary>Starts the job and answers its dialogs in turn; completes when the job has ended.</summary>
    Private Shared Function Sediment(host As ExcelHost, action As String, ParamArray answers As Action(Of Form)()) As Task
        Dim addIn = DirectCast(host.AddIn, ThisAddIn)
        ' The job runs queued, so the private sedimentWorkflowQueued flag is read by reflection on
        ' each tick to tell when it has finished.
        Dim queued = GetType(ThisAddIn).GetField("sedimentWorkflowQueued", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim done As New TaskCompletionSource(Of Boolean)(), deadline = Date.Now.AddMinutes(3), answered = 0
        Dim poll As New Timer() With {.Interval = 50}
        AddHandler poll.Tick, Sub()
                                  ' The poll looks for a visible modal form that is neither the
                                  ' host nor a message box. Message boxes are left alone and only
                                  ' their text reaches session.Messages.
                                  Dim dialog = System.Windows.Forms.Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Modal AndAlso f IsNot host AndAlso f.GetType().Name <> "MessageBoxForm")
                                  If dialog IsNot Nothing AndAlso answered < answers.Length Then
                                      answered += 1
                                      ' The poll answers one dialog per tick, in the order given,
                                      ' then returns so the next dialog is looked for on a later
                                      ' tick.
                                      answers(answered - 1)(dialog)
                                      Return
                                  End If
                                  ' The job counts as done only when the flag is clear and every
                                  ' answer has been used. A dialog still open after three minutes
                                  ' is closed, and the task fails with the number of dialogs
                                  ' answered.
                                  If Not CBool(queued.GetValue(addIn)) AndAlso answered = answers.Length Then
                                      done.TrySetResult(True)
                                  ElseIf Date.Now > deadline Then
                                      dialog?.Close()
                                      done.TrySetException(New TimeoutException(action & ": " & answered & " dialogs answered"))
                                  Else
                                      Return
                                  End If
                                  ' The timer is disposed once the task has a result or has
                                  ' failed; otherwise it keeps polling.
                                  poll.Dispose()
                              End Sub
        ' The poll starts after StartSediment, but its ticks only run once the message loop
        ' resumes, so no dialog can be missed.
        addIn.StartSediment(action)
        poll.Start()
        Return done.Task
    End Function

    Private Shared Function Counts(before As Integer, during As Integer, after As Integer) As Action(Of Form)
        Return Sub(form)
                   ' The three NumericUpDown boxes are assumed to be before, during and after, in
                   ' the order of the form's Controls collection.
                   Dim boxes = form.Controls.OfType(Of NumericUpDown)().ToList()
                   boxes(0).Value = before : boxes(1).Value = during : boxes(2).Value = after
                   form.AcceptButton.PerformClick()
               End Sub
    End Function

    ''' <summary>Types a full path into Mono's file dialog and presses its Save/Open button.</summary>
    Private Shared Function SaveAs(file As String) As Action(Of Form)
        Return Sub(form) HostSession.TypeFileName(form, file)
    End Function
End Class
