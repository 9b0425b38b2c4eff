Imports System.Diagnostics
Imports System.Reflection
Imports System.Threading.Tasks
Imports Microsoft.Office.Interop.Excel
Imports TelraVik.RibbonAddIn

''' <summary>
''' The add-in's jobs behind the licence check, started in the Excel host: each test begins after
''' the check has failed, as it does here.
''' </summary>
<Collection("process")>
Public Class AddInTests

    ''' <summary>
    ''' Drives the help buttons through the ribbon's OnAction callback, using controls built by
    ''' Button, and checks each effect on the Excel host and on the messages the session records.
    ''' </summary>
    <Fact>
    Public Sub HelpButtonsGoToTheStartSheetToggleTheRibbonAndOpenTheManual()
        Using mode As New TestMode()
            Dim session As New HostSession()
            session.Run({HostSession.MainWorkbook(mode.Root)},
                        Function(host)
                            ' Casting host.Ribbon to CustomRibbon lets the test call OnAction
                            ' directly, with the same kind of control a button click would pass.
                            Dim ribbon = DirectCast(host.Ribbon, CustomRibbon)
                            Dim main = host.App.Workbooks("TelraVik.xlsm")
                            Dim other = host.App.Workbooks.Add()
                            ' While another workbook is active and the main workbook holds only
                            ' its own sheets, GOTOMAIN is expected to leave that other workbook
                            ' active. The later call, made after a sheet is added to the main
                            ' workbook, is expected to land on 시작.
                            ribbon.OnAction(Button("GOTOMAIN"))
                            Assert.Same(other, host.App.ActiveWorkbook)

                            main.Worksheets.Add()
                            ribbon.OnAction(Button("GOTOMAIN"))
                            Assert.Equal("시작", CType(host.App.ActiveSheet, Worksheet).Name)

                            ' The toggle is checked against the state read just before it, so the
                            ' assertion holds whether the ribbon starts collapsed or expanded.
                            ' ExecuteMso and GetPressedMso accept only MinimizeRibbon; any other
                            ' id throws a COMException.
                            Dim collapsed = host.App.CommandBars.GetPressedMso("MinimizeRibbon")
                            ribbon.OnAction(Button("TOGGLERIBBON"))
                            Assert.NotEqual(collapsed, host.App.CommandBars.GetPressedMso("MinimizeRibbon"))

                            ' The manual beside the registered add-in is handed to the shell, which
                            ' cannot open documents under Mono; without it the add-in says so.
                            Const Missing = "설치 폴더에 도움말 파일이 없습니다. TelraVik 설치파일로 다시 설치해 주세요."
                            ' Before any path is registered, opening the manual fails, and only
                            ' the start of the last message is fixed.
                            ribbon.OnAction(Button("OPENMANUAL"))
                            Assert.StartsWith("도움말을 열지 못했습니다. ", session.Messages.Last())
                            ' After the DLL path under mode.Root is registered, the last message
                            ' is expected to be the exact missing-file text, because no manual
                            ' lies beside that path.
                            ExcelHost.Register(Path.Combine(mode.Root, "TelraVik.RibbonAddIn.dll"))
                            ribbon.OnAction(Button("OPENMANUAL"))
                            Assert.Equal(Missing, session.Messages.Last())
                            ' The body does no asynchronous work, so it hands Run an already
                            ' completed task.
                            Return Task.CompletedTask
                        End Function)
        End Using
    End Sub

    ''' <summary>
    ''' Calls the private ShowStartScreen by reflection with the main workbook. It checks the
    ''' header, the date, the menu guide, the saved flag, the minimized ribbon and the hidden
    ''' gridlines, and then checks that a second call changes none of them.
    ''' </summary>
    <Fact>
    Public Sub StartScreenFillsTheHeaderAndMenuGuideOnceAndKeepsTheWorkbookSaved()
        Using mode As New TestMode()
            Call New HostSession().Run({HostSession.MainWorkbook(mode.Root)},
                Function(host)
                    ' What follows a passed server check; the check itself stays in force.
                    Dim main = host.App.Workbooks("TelraVik.xlsm")
                    ' ShowStartScreen is a non-public instance method, so it is looked up with
                    ' NonPublic Or Instance and invoked on host.AddIn.
                    Dim showStart = host.AddIn.GetType().GetMethod("ShowStartScreen", BindingFlags.NonPublic Or BindingFlags.Instance)
                    showStart.Invoke(host.AddIn, {main})
                    Dim sheet = CType(host.App.ActiveSheet, Worksheet)
                    Assert.Equal("시작", sheet.Name)
                    Assert.Equal("TelraVik v3.2.4", sheet.Range("B2").Value2)
                    ' The expected date comes from the test's own clock in the yyyy년 M월 d일
                    ' pattern, so the call and the assertion must fall on the same day.
                    Assert.Equal(Date.Today.ToString("yyyy년 M월 d일"), sheet.Range("N2").Value2)
                    ' J4:J10 comes back as a 7-by-1 Object(,), and Cast flattens it in row order
                    ' for comparison with the seven menu labels.
                    Assert.Equal({"TelraVik", "수량산출서", "토공", "용지", "저류지", "토사유출량", "도움말"}, CType(sheet.Range("J4:J10").Value2, Object(,)).Cast(Of String)())
                    Assert.Equal("CAD 수량표 가져오기 · 토적표 작성", sheet.Range("N6").Value2)
                    Assert.Equal("사용자 설명서 · 시작 화면 · 리본 접기/펴기", sheet.Range("N10").Value2)
                    ' Saved must still be True after the sheet is written, so filling the start
                    ' screen must not mark the workbook as changed.
                    Assert.True(main.Saved)
                    Assert.True(host.App.CommandBars.GetPressedMso("MinimizeRibbon"))
                    Assert.False(host.App.ActiveWindow.DisplayGridlines)

                    ' Once per file: a second start leaves the sheet and the ribbon as they are.
                    sheet.Range("B2").Value2 = "v0"
                    ' The ribbon is expanded here by hand. The second ShowStartScreen must leave
                    ' it expanded, which shows the minimize step runs only on the first call.
                    host.App.CommandBars.ExecuteMso("MinimizeRibbon")
                    showStart.Invoke(host.AddIn, {main})
                    Assert.Equal("v0", sheet.Range("B2").Value2)
                    Assert.False(host.App.CommandBars.GetPressedMso("MinimizeRibbon"))
                    Return Task.CompletedTask
                End Function)
        End Using
    End Sub

    ''' <summary>
    ''' Checks what the automation object reports: the loaded assembly path and file version, the
    ''' built-in trial policy, and which features the trial allows (OPENMANUAL yes, MASS no).
    ''' </summary>
    <Fact>
    Public Sub AutomationObjectReportsTheLoadedAddInAndTheTrialPolicy()
        Using mode As New TestMode()
            Call New HostSession().Run({HostSession.MainWorkbook(mode.Root)},
                Function(host)
                    Dim diagnostics = host.AutomationObject
                    ' The expected path lies under HostSession.Folder, not mode.Root, so the
                    ' diagnostics name the assembly the host actually loaded.
                    Dim addIn = Path.Combine(HostSession.Folder, "TelraVik.RibbonAddIn.dll")
                    Assert.Equal(addIn, diagnostics.LoadedAssemblyPath())
                    Assert.Equal("3.2.4.0", diagnostics.FileVersion())
                    Assert.Equal("built-in-3.2.0", diagnostics.TrialPolicyRevision())
                    Assert.Equal("built-in", diagnostics.TrialPolicySource())
                    Assert.True(diagnostics.CanUseFeature("OPENMANUAL"))
                    Assert.False(diagnostics.CanUseFeature("MASS"))
                    Return Task.CompletedTask
                End Function)
        End Using
    End Sub

    ''' <summary>
    ''' Wraps an XML literal &lt;button id="..."/&gt; in ExcelHost.RibbonControl, so the callback
    ''' sees the id as it appears in the ribbon XML.
    ''' </summary>
    Private Shared Function Button(id As String) As ExcelHost.RibbonControl
        Return New ExcelHost.RibbonControl(<button id=<%= id %>/>)
    End Function
End Class
