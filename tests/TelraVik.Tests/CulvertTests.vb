Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Microsoft.Office.Interop.Excel
Imports TelraVik.RibbonAddIn

''' <summary>
''' 배수통관 수량산출서 through the add-in's own start in the Excel host: its dialog and the save
''' dialog are answered as a user would. Expected quantities are worked by hand from the templates'
''' numbers.
''' </summary>
<Collection("process")>
Public Class CulvertTests
    ''' <summary>
    ''' The workflow type is reached by name through reflection so its non-public Selection type and
    ''' ValidateGeometry can be called directly in the last test.
    ''' </summary>
    Private Shared ReadOnly AddInAssembly As Assembly = GetType(ThisAddIn).Assembly
    Private Shared ReadOnly Workflow As Type = AddInAssembly.GetType("TelraVik.RibbonAddIn.CulvertAssemblyWorkflow")

    <Fact>
    Public Sub DefaultSelectionBuildsTheFiveSheetsWithTheirLinksAndQuantities()
        Using mode As New TestMode()
            Dim session As New HostSession()
            session.Run({HostSession.MainWorkbook(mode.Root)},
                Async Function(host)
                    host.App.Workbooks.Add()
                    ' The message count taken before the build lets the test prove that a
                    ' successful build shows no message box at all.
                    Dim output = Path.Combine(mode.Root, "산출근거.xlsx"), before = session.Messages.Count
                    ' Nothing leaves every combo on its default, so the suggested name carries the
                    ' default D1000.
                    Assert.Equal("배수통관_D1000_산출근거.xlsx", Await Build(host, Nothing, output))
                    Assert.Equal(before, session.Messages.Count)
                    Dim book = host.App.ActiveWorkbook
                    Assert.Equal(output, book.FullName)
                    ' The five sheets must come out in exactly this order.
                    Assert.Equal({"본체", "유입구", "유출구", "차수벽", "토공"}, book.Worksheets.Cast(Of Worksheet)().Select(Function(s) s.Name))
                    Dim earthwork = CType(book.Worksheets("토공"), Worksheet)
                    Assert.Equal("토공 수량산출근거 — 얕은터파기(A)", earthwork.Range("A1").Value2)
                    ' Earthwork cells are formulas into the body sheet, not copied values, so
                    ' later edits to the body flow through.
                    Assert.Equal("='본체'!G3", earthwork.Range("G3").Formula)
                    Assert.Equal("='본체'!V11", earthwork.Range("G25").Formula)
                    ' In the check after the source line, dig is 72.666 + 2 × 30.128 + 8.061 +
                    ' 8.27 + 3.58 = 152.833 in AB102, backfill is 48.142 + 2 × 17.426 + 6.821 +
                    ' 6.766 = 96.581 in AB105, and AB108 holds their difference 56.252.
                    Assert.StartsWith("기본면적 출처: D1000 토공A / 유입 1:2 · 유출 1:2", CStr(earthwork.Range("B218").Value2))
                    ' Dig, backfill and surplus of body 72.666/48.142, inlet and outlet 30.128/17.426,
                    ' cut-off wall 8.061/6.821, end walls 8.27/6.766 and riprap 3.58.
                    Assert.Equal({152.833, 96.581, 56.252, 24.89}, {"AB102", "AB105", "AB108", "AB206"}.Select(Function(a) earthwork.Range(a).Value2))
                    ' The stored selection is diameter, angle, inlet type and ratio, outlet type
                    ' and ratio, wall and soil, joined by bars.
                    Assert.Equal("1000|360|A|2|A|2|A|A", Selection(book))
                    ' Besides the main .xlsm, the output is the only workbook file left in the
                    ' root.
                    Assert.Equal({output}, Directory.GetFiles(mode.Root, "*.xlsx"))
                    ' After the job the host's events and alerts are on again, and
                    ' AutomationSecurity is back to 1.
                    Assert.True(host.App.EnableEvents AndAlso host.App.DisplayAlerts)
                    Assert.Equal(1, host.App.AutomationSecurity)
                End Function)
        End Using
    End Sub

    <Fact>
    Public Sub ChuteOutletOnA180BodyTakesThreeTemplatesAndSplitsTheOutletIntoSections()
        Using mode As New TestMode()
            Call New HostSession().Run({HostSession.MainWorkbook(mode.Root)},
                Async Function(host)
                    ' D800, 180°, inlet D 1:3, outlet C 1:1, wall B, soil B.
                    Await Build(host, {1, 1, 3, 2, 2, 0, 1, 1}, Path.Combine(mode.Root, "도수로.xlsx"))
                    Dim book = host.App.ActiveWorkbook
                    ' The combo indexes 1,1,3,2,2,0,1,1 come back as this stored selection.
                    Assert.Equal("800|180|D|3|C|1|B|B", Selection(book))
                    Assert.Equal("본체(무근) 수량산출근거", CType(book.Worksheets("본체"), Worksheet).Range("A1").Value2)
                    Assert.Equal("유출구C 수량산출근거 (1:1)", CType(book.Worksheets("유출구"), Worksheet).Range("A1").Value2)
                    ' The pipe opening of the 360° layout (H11) is the 180° body's H8.
                    Assert.Contains("본체!H8", CStr(CType(book.Worksheets("유입구"), Worksheet).Range("AB52").Formula))
                    Dim earthwork = CType(book.Worksheets("토공"), Worksheet)
                    ' The outlet's section lengths 0.9 + 0.7 + 1.5 add up to its full length 3.1
                    ' in G55, the rule ValidateGeometry enforces below.
                    Assert.Equal({0.9, 0.7, 1.5, 3.1}, {"J129", "J137", "J145", "G55"}.Select(Function(a) earthwork.Range(a).Value2))
                    ' With these sections, X61 = 12.718 + 9.892 + 21.197 = 43.807, X63 = 43.807 −
                    ' (1.639 + 1.008 + 2.16) = 39.0, and AB108 = 216.535 − 190.826 = 25.709.
                    Assert.True(CBool(earthwork.Range("A153:A172").EntireRow.Hidden))
                    ' Sections dig 12.718 + 9.892 + 21.197 and hold 1.639 + 1.008 + 2.16.
                    Assert.Equal({43.807, 39.0, 216.535, 190.826, 25.709}, {"X61", "X63", "AB102", "AB105", "AB108"}.Select(Function(a) earthwork.Range(a).Value2))
                End Function)
        End Using
    End Sub

    <Fact>
    Public Sub ChangingTheSelectionOfAnEditedOutputCarriesTheEditsAndListsThem()
        Using mode As New TestMode()
            Call New HostSession().Run({HostSession.MainWorkbook(mode.Root)},
                Async Function(host)
                    Await Build(host, Nothing, Path.Combine(mode.Root, "산출근거.xlsx"))
                    Dim source = host.App.ActiveWorkbook
                    ' R23 goes from 0.5 to 0.6 and V11 from 10 to 12, the old and new values that
                    ' the review sheet must list.
                    CType(source.Worksheets("토공"), Worksheet).Range("R23").Value2 = 0.6
                    CType(source.Worksheets("본체"), Worksheet).Range("V11").Value2 = 12
                    ' The dialog opens on the output's own selection; only the inlet becomes B.
                    Dim changed = Path.Combine(mode.Root, "변경.xlsx")
                    ' The third combo at index 1 makes the inlet B; the rest of the suggested name
                    ' varies, so only its start is checked.
                    Assert.StartsWith("배수통관_D1000_변경_", Await Build(host, {Nothing, Nothing, 1}, changed))
                    Dim book = host.App.ActiveWorkbook
                    Assert.Equal(changed, book.FullName)
                    Assert.Equal("1000|360|B|2|A|2|A|A", Selection(book))
                    Dim earthwork = CType(book.Worksheets("토공"), Worksheet)
                    Assert.Equal(0.6, earthwork.Range("R23").Value2)
                    Assert.Equal(12.0, CType(book.Worksheets("본체"), Worksheet).Range("V11").Value2)
                    ' G25 links to the body's V11, so it shows the carried 12, and the quantities
                    ' are recomputed for inlet B.
                    Assert.Equal({12.0, 160.334, 106.299, 54.035}, {"G25", "AB102", "AB105", "AB108"}.Select(Function(a) earthwork.Range(a).Value2))
                    ' Value2 of a two-row range is an Object(,); Cast enumerates it row by row,
                    ' and the invariant culture keeps 0.5 as "0.5".
                    Dim review = CType(CType(book.Worksheets("입력승계 확인"), Worksheet).Range("A4:F5").Value2, Object(,))
                    Assert.Equal({"자동 반영", "본체", "V11", "10", "12", "본체!V11", "자동 반영", "토공", "R23", "0.5", "0.6", "토공!R23"}, review.Cast(Of Object)().Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
                    ' Exactly one backup of the pre-change inputs is written next to the new
                    ' output.
                    Assert.Single(Directory.GetFiles(mode.Root, "변경_변경전입력보관_*.xlsx"))
                    Assert.True(host.App.EnableEvents)
                End Function)
        End Using
    End Sub

    <Fact>
    Public Sub RefusesAnotherExtensionAnOpenOutputChangedTemplatesAndChutesThatDoNotAddUp()
        Using mode As New TestMode()
            Dim session As New HostSession()
            session.Run({HostSession.MainWorkbook(mode.Root)},
                Async Function(host)
                    ' An .xls name is refused with a message and nothing is built.
                    Await Build(host, Nothing, Path.Combine(mode.Root, "산출근거.xls"))
                    Assert.Equal(".xlsx 파일로 저장해 주세요.", session.Messages.Last())
                    Dim output = Path.Combine(mode.Root, "확장부.xlsx")
                    Await Build(host, Nothing, output)
                    ' Activating the main workbook leaves the first output open but inactive, so
                    ' saving again to that name is refused even when the overwrite prompt is
                    ' skipped.
                    host.App.Workbooks("TelraVik.xlsm").Activate()
                    Await Build(host, Nothing, output, overwrite:=True)
                    Assert.Equal("같은 이름의 파일이 열려 있습니다. 다른 이름으로 저장해 주세요.", session.Messages.Last())

                    ' Section lengths of outlet C that add up to 4 m against a 3 m outlet.
                    Dim sheet = CType(host.App.Workbooks.Add().Worksheets(1), Worksheet)
                    sheet.Name = "토공"
                    ' Rows 25, 40 and 55 each get 1 in G, R and AB and in J and X two rows below,
                    ' except G55, the outlet length, which gets 3.
                    For Each row In {25, 40, 55}
                        For Each address In {"G" & row, "R" & row, "AB" & row, "J" & (row + 2), "X" & (row + 2)}
                            sheet.Range(address).Value2 = If(address = "G55", 3, 1)
                        Next
                    Next
                    ' The sections then add up to 1 + 1 + 2 = 4 against an outlet of 3.
                    sheet.Range("J129").Value2 = 1 : sheet.Range("J137").Value2 = 1 : sheet.Range("J145").Value2 = 2
                    ' Only Outlet is set, to C, on a fresh instance of the non-public Selection
                    ' type.
                    Dim choice = Activator.CreateInstance(Workflow.GetNestedType("Selection", BindingFlags.NonPublic))
                    choice.GetType().GetField("Outlet").SetValue(choice, "C")
                    ' A call through reflection wraps the thrown exception, so its message is read
                    ' from InnerException.
                    Dim fault = Assert.Throws(Of TargetInvocationException)(Sub() Workflow.GetMethod("ValidateGeometry", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {sheet.Parent, choice}))
                    Assert.Equal("도수로 구간 길이의 합계가 전체 길이와 다릅니다.", fault.InnerException.Message)

                    ' Template bytes that do not match their catalog hash.
                    Dim templates = AddInAssembly.GetType("TelraVik.RibbonAddIn.QuantityTemplateWorkflow")
                    Dim catalog = CType(templates.GetMethod("ReadCatalog", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing), IList)
                    ' Copying entry 11's hash onto entry 10 makes entry 10's bytes fail their
                    ' hash, so ReadTemplate refuses it; the catalog needs at least twelve entries.
                    Dim entry = catalog(10), hash = entry.GetType().GetField("Sha256")
                    hash.SetValue(entry, hash.GetValue(catalog(11)))
                    fault = Assert.Throws(Of TargetInvocationException)(Sub() templates.GetMethod("ReadTemplate", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {entry}))
                    Assert.Equal("양식 파일 검증에 실패했습니다. TelraVik을 다시 설치해 주세요.", fault.InnerException.Message)
                End Function)
        End Using
    End Sub

    ''' <summary>The selection kept in the book's carry map.</summary>
    Private Shared Function Selection(book As Workbook) As String
        ' The office collection is 1-based, so Item(1) is the first part in that namespace; a
        ' missing selection attribute gives Nothing.
        Return CStr(XElement.Parse(book.CustomXMLParts.SelectByNamespace("urn:telravik:weir-input-baseline:1").Item(1).XML).Attribute("selection"))
    End Function

    ''' <summary>
    ''' Starts 배수통관 as the ribbon does, sets the dialog's combos (an index per row, Nothing keeps
    ''' the shown choice), presses 수량산출서 만들기, names the file in the save dialog (overwrite
    ''' answers its prompt with yes) and waits until the job ends. Returns the suggested file name.
    ''' </summary>
    Private Shared Async Function Build(host As ExcelHost, choices As Integer?(), output As String, Optional overwrite As Boolean = False) As Task(Of String)
        Dim addIn = DirectCast(host.AddIn, ThisAddIn)
        addIn.StartQuantityTemplate("배수통관")
        Dim dialog = Await HostSession.Shown(Function(f) f.Text = "배수통관 수량산출서")
        ' Combos are taken in depth-first order, and that order is the index of each entry in
        ' choices.
        Dim combos = HostSession.Descendants(dialog).OfType(Of ComboBox)().ToList()
        ' With choices Nothing the upper bound is -1, so the loop never runs; more entries than
        ' combos would fail on the list index.
        For index = 0 To If(choices Is Nothing, -1, choices.Length - 1)
            If choices(index).HasValue Then combos(index).SelectedIndex = choices(index).Value
        Next
        HostSession.Descendants(dialog).OfType(Of Button)().Single(Function(b) b.Text = "수량산출서 만들기").PerformClick()
        ' Mono's file dialog is a form that holds its SaveFileDialog in the field owner.
        Dim form = Await HostSession.Shown(Function(f) f.GetType().Name = "DialogForm")
        Dim save = CType(form.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), SaveFileDialog)
        ' The suggested name is read before the typed path replaces it.
        Dim suggested = save.FileName
        ' Turning the prompt off has the effect of answering yes to it.
        save.OverwritePrompt = Not overwrite
        HostSession.TypeFileName(form, output)
        ' The add-in clears its private queued flag when the job ends; awaiting the 50 ms delay
        ' keeps the host's message loop running meanwhile.
        Dim queued = GetType(ThisAddIn).GetField("quantityTemplateQueued", BindingFlags.NonPublic Or BindingFlags.Instance)
        Do While CBool(queued.GetValue(addIn))
            Await Task.Delay(50)
        Loop
        Return suggested
    End Function
End Class
