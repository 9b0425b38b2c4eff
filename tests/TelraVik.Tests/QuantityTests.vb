Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports TelraVik.RibbonAddIn

''' <summary>
''' The 수량산출서 buttons 호안 and 보 and the 보 height switch, started in the Excel host behind the
''' failed licence check, with the dialogs answered as a user does.
''' </summary>
<Collection("process")>
Public Class QuantityTests

    <Fact>
    Public Sub RevetmentMakesTheOneSheetWithUnitsInTheFixedRows()
        Using mode As New TestMode()
            Dim output = Path.Combine(mode.Root, "블록.xlsx")
            Call New HostSession().Run({HostSession.MainWorkbook(mode.Root)},
                Async Function(host)
                    ' The 호안 dialog is answered with 블록 호안 and the save dialog with 블록.xlsx.
                    Dim book = Await Create(host, "호안", {"블록 호안"}, output)
                    Dim sheet = CType(book.Worksheets(1), Worksheet)
                    Assert.Equal(1, book.Worksheets.Count)
                    Assert.Equal("블록호안", sheet.Name)
                    Assert.Equal("0.000"" m2""", sheet.Range("V16").NumberFormat)
                    ' V17 is 0.2 of V16, so a value of 90 means V16 holds 450.
                    Assert.Equal("=V16*0.2", sheet.Range("V17").Formula)
                    Assert.Equal(90.0, sheet.Range("V17").Value2)
                    Assert.Equal("=SUM(V22:V23)", sheet.Range("V24").Formula)
                    Assert.Equal("#,##0"" EA""", sheet.Range("Y29").NumberFormat)
                    Assert.Equal(1800.0, sheet.Range("Y29").Value2)
                    Assert.Equal("(EA)", sheet.Range("A28").Value2)
                End Function)
        End Using
    End Sub

    <Fact>
    Public Sub WeirBookSwitchesHeightIntoANewBookCarryingTheInputs()
        Using mode As New TestMode()
            Dim output = Path.Combine(mode.Root, "보.xlsx")
            Dim session As New HostSession()
            session.Run({HostSession.MainWorkbook(mode.Root)},
                Async Function(host)
                    ' The three choices set the type, the height 1.2 m and the form, each in its
                    ' own combo box.
                    Dim book = Await Create(host, "보", {"4형", "H=1.2m", "계단식"}, output)
                    Assert.Equal({"고정형(계단식)", "계단식어도", "상류측12", "하류측12", "측면보호공(이월)", "가물막이", "공사용가도"},
                                 book.Worksheets.Cast(Of Worksheet)().Select(Function(s) s.Name))
                    Dim height = book.Names.Item("WSW_Height").RefersToRange
                    ' WSW_Template refers to the constant text w21, not to a range.
                    Assert.Equal("=""w21""", book.Names.Item("WSW_Template").RefersTo)
                    Assert.Equal(1.2, height.Value2)
                    Assert.True(height.Validation.ShowError)
                    Assert.Equal("=WSW_Width", CType(book.Worksheets("계단식어도"), Worksheet).Range("X4").Formula)
                    ' Exactly one custom XML part in this namespace is stored in the new book.
                    Assert.Equal(1, book.CustomXMLParts.SelectByNamespace("urn:telravik:weir-input-baseline:1").Count)

                    ' A changed input and a correction, then a listed height typed into the panel.
                    Dim body = CType(book.Worksheets("고정형(계단식)"), Worksheet)
                    ' G7 and WSW_WallUp are changed so the height switch has user inputs to carry.
                    body.Range("G7").Value2 = 6
                    book.Names.Item("WSW_WallUp").RefersToRange.Value2 = 0.5
                    Assert.Equal(11.5, CType(book.Worksheets("상류측12"), Worksheet).Range("V12").Value2)
                    ' A sheet the user emptied does not stop the carry.
                    CType(book.Worksheets("공사용가도"), Worksheet).UsedRange.EntireRow.Delete()
                    ' Setting 1.5 leaves this book at 1.2 and opens a new book whose name carries
                    ' the type, H1.5 and the form.
                    height.Value2 = 1.5
                    Assert.Equal(1.2, height.Value2)
                    ' Eight sheets are expected: the seven above plus 입력승계 확인, and the 12 in 상류측12
                    ' becomes 15 with the height.
                    Dim changed = Await HostSession.Until(Function() host.App.Workbooks.Cast(Of Workbook)().FirstOrDefault(Function(b) b.Name.StartsWith("보_4형_H1.5_계단식_") AndAlso b.Worksheets.Count = 8))
                    ' The inputs from before the change are kept in a file beside the new book,
                    ' named with the suffix _변경전입력보관.
                    Assert.True(File.Exists(changed.FullName.Replace(".xlsx", "_변경전입력보관.xlsx")))
                    Assert.Equal(6.0, CType(changed.Worksheets("고정형(계단식)"), Worksheet).Range("G7").Value2)
                    Assert.Equal(11.5, CType(changed.Worksheets("상류측15"), Worksheet).Range("V12").Value2)
                    Dim review = CType(changed.Worksheets("입력승계 확인"), Worksheet)
                    ' Row 4 of the review sheet lists G7 on 고정형(계단식) as carried automatically.
                    Assert.Equal({"자동 반영", "고정형(계단식)", "G7"}, CType(review.Range("A4:C4").Value2, Object(,)).Cast(Of Object)())

                    ' A height without a template is refused and put back.
                    Dim changedHeight = changed.Names.Item("WSW_Height").RefersToRange
                    ' 1.3 is not one of the listed heights, so the message appears and 1.5 is put
                    ' back.
                    changedHeight.Value2 = 1.3
                    Assert.Equal("보 높이는 0.8·1.0·1.2·1.5·1.8·2.0m 중 선택하세요.", session.Messages.Last())
                    Assert.Equal(1.5, changedHeight.Value2)
                End Function)
        End Using
    End Sub

    <Fact>
    Public Sub CreateWorkbookRefusesAChangedTemplateAnotherTypeAndAnOpenFile()
        Using mode As New TestMode()
            Call New HostSession().Run({HostSession.MainWorkbook(mode.Root)},
                Function(host)
                    ' The workflow type and its methods are not public, so they are reached by
                    ' reflection.
                    Dim workflow = GetType(ThisAddIn).Assembly.GetType("TelraVik.RibbonAddIn.QuantityTemplateWorkflow")
                    Dim entries = CType(workflow.GetMethod("ReadCatalog", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing), IEnumerable).Cast(Of Object)()
                    Dim block = entries.First(Function(e) CStr(e.GetType().GetField("Id").GetValue(e)) = "rev_block")
                    Dim create = Function(path As String) As String
                                     Try
                                         ' Invoke wraps anything CreateWorkbook throws in a
                                         ' TargetInvocationException, so the lambda returns the
                                         ' inner message, or Nothing when the call succeeds.
                                         workflow.GetMethod("CreateWorkbook", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {host.App, block, path, "블록호안"})
                                         Return Nothing
                                     Catch ex As TargetInvocationException
                                         Return ex.InnerException.Message
                                     End Try
                                 End Function
                    Dim main = host.App.Workbooks("TelraVik.xlsm").FullName
                    Assert.Equal("파일 이름은 .xlsx로 저장해 주세요.", create(Path.ChangeExtension(main, ".xls")))
                    Dim output = Path.Combine(mode.Root, "블록.xlsx")
                    ' The first save succeeds and leaves 블록.xlsx open, which is why the same path
                    ' is refused next; the two calls cannot change places.
                    Assert.Null(create(output))
                    Assert.Equal("같은 이름의 파일이 열려 있습니다. 다른 이름으로 저장해 주세요.", create(output))
                    ' Overwriting the entry's Sha256 field makes the template check fail for a
                    ' fresh path.
                    block.GetType().GetField("Sha256").SetValue(block, New String("0"c, 64))
                    Assert.Equal("양식 파일 검증에 실패했습니다. TelraVik을 다시 설치해 주세요.", create(Path.Combine(mode.Root, "다른.xlsx")))
                    Return Task.CompletedTask
                End Function)
        End Using
    End Sub

    ''' <summary>Starts the button's job and answers its dialog (one choice a list, in order) and the save dialog.</summary>
    Private Shared Async Function Create(host As ExcelHost, facility As String, choices As String(), output As String) As Task(Of Workbook)
        CType(host.AddIn, ThisAddIn).StartQuantityTemplate(facility)
        ' The dialog is found by its exact title, the facility name followed by 수량산출서.
        Dim dialog = Await HostSession.Shown(Function(f) f.Text = facility & " 수량산출서")
        For Each choice In choices
            ' Each choice goes to the first combo box that lists it, so a choice offered by two
            ' boxes sets the earlier one.
            Dim list = HostSession.Descendants(dialog).OfType(Of ComboBox)().First(Function(c) c.Items.Contains(choice))
            list.SelectedItem = choice
        Next
        HostSession.Descendants(dialog).OfType(Of Button)().First(Function(b) b.Text = "수량산출서 만들기").PerformClick()
        ' The save dialog is recognised by its form type name, DialogForm.
        HostSession.TypeFileName(Await HostSession.Shown(Function(f) f.GetType().Name = "DialogForm"), output)
        ' Until waits until a workbook at exactly the output path is open.
        Return Await HostSession.Until(Function() host.App.Workbooks.Cast(Of Workbook)().FirstOrDefault(Function(b) b.FullName = output))
    End Function
End Class
