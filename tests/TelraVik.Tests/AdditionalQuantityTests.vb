Imports System.IO.Compression
Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports TelraVik.RibbonAddIn

''' <summary>
''' The 축제공, 부체도로공, 부대공 and 공통부대공 quantity sheets, started as the ribbon starts them in
''' the Excel host; their dialogs are answered as a user answers them.
''' </summary>
<Collection("process")>
Public Class AdditionalQuantityTests

    ''' <summary>
    ''' 축제공 is run with choose set to Nothing. If an options dialog appeared, Job's Assert.NotNull
    ''' would fail, so the job must go straight to saving.
    ''' </summary>
    <Fact>
    Public Sub EmbankmentKeepsTheBatterBoardSheetAndTheVolumeSheetItNeeds()
        Using mode As New TestMode()
            Dim output = Path.Combine(mode.Root, "제방.xlsx")
            Call New HostSession().Run({HostSession.MainWorkbook(mode.Root)},
                Async Function(host)
                    Await Job(host, "축제공", Nothing, "축제공_수량산출서.xlsx", output)
                    Dim book = Created(host, output, "토공규준틀")
                    Assert.Equal({"토공규준틀", "토적(체적)"}, SheetNames(book))
                    ' CustomXMLParts.SelectByNamespace returns a 1-based collection, so (1) is the
                    ' first part in the baseline namespace; its selected attribute records the
                    ' chosen sheet.
                    Dim baseline = XElement.Parse(book.CustomXMLParts.SelectByNamespace("urn:telravik:additional-input-baseline:1")(1).XML)
                    Assert.Equal("토공규준틀", baseline.@selected)
                    ' 토공규준틀 takes its length from the distances of 토적(체적).
                    Dim boards = CType(book.Worksheets("토공규준틀"), Worksheet)
                    ' D4 of the volume sheet must flow into I4 of the board sheet. For Y10, 45 ÷
                    ' 20 = 2.25, rounded up to 3, plus 1 gives 4, times 2 gives 8. Setting I5 to
                    ' 10 then raises Y10 by 4 to 12, so I5 also feeds Y10.
                    CType(book.Worksheets("토적(체적)"), Worksheet).Range("D4").Value2 = 45.0
                    Assert.Equal(45.0, boards.Range("I4").Value2)
                    Assert.Equal(8.0, boards.Range("Y10").Value2) ' (ROUNDUP(45 ÷ 20) + 1) × 2
                    boards.Range("I5").Value2 = 10.0
                    Assert.Equal(12.0, boards.Range("Y10").Value2)
                    ' GetFiles with ".*" matches names that begin with a dot, so no such file may
                    ' remain in the root after the save.
                    Assert.Empty(Directory.GetFiles(mode.Root, ".*"))
                End Function)
        End Using
    End Sub

    ''' <summary>
    ''' The dialog picks slope index 1, 제외지, 직각 and the crest. The suggested file name and the sheet
    ''' name must carry the 1대2 slope, the location and the direction, and the crest adds the 둑마루 포장
    ''' sheet.
    ''' </summary>
    <Fact>
    Public Sub ServiceRoadTakesTheSheetOfTheChosenSlopeLocationAndDirectionWithTheCrest()
        Using mode As New TestMode()
            Dim output = Path.Combine(mode.Root, "부체도로.xlsx")
            Call New HostSession().Run({HostSession.MainWorkbook(mode.Root)},
                Async Function(host)
                    Await Job(host, "부체도로공",
                              Sub(dialog)
                                  Find(Of ComboBox)(dialog, "Slope").SelectedIndex = 1
                                  Find(Of ComboBox)(dialog, "Location").SelectedItem = "제외지"
                                  Find(Of ComboBox)(dialog, "Direction").SelectedItem = "직각"
                                  Find(Of CheckBox)(dialog, "Crest").Checked = True
                              End Sub,
                              "부체도로공_1대2_부체도로(제외지-직각)_산출근거.xlsx", output)
                    Dim book = Created(host, output, "부체도로(제외지-직각)")
                    Assert.Equal({"부체도로(제외지-직각)", "둑마루 포장"}, SheetNames(book))
                    ' Fill of the ramp on the 1:2 slope: L = 2 ÷ 10 % = 20, 20 × (4 × 2 ÷ 2 + 2 × 2² ÷ 3).
                    Dim road = CType(book.Worksheets("부체도로(제외지-직각)"), Worksheet)
                    road.Range("I4").Value2 = 2.0
                    ' 4 × 2 ÷ 2 = 4 and 2 × 2² ÷ 3 ≈ 2.6667, so the sum ≈ 6.6667 × 20 ≈ 133.333,
                    ' compared to three decimals.
                    Assert.Equal(133.333, CDbl(road.Range("Y10").Value2), 3)
                End Function)
        End Using
    End Sub

    ''' <summary>
    ''' choose does nothing here, so Job only clicks OK with the dialog's default ticks. Those keep
    ''' 자연석헐기, and the saved file must be macro-enabled.
    ''' </summary>
    <Fact>
    Public Sub AncillaryWorksWithNaturalStoneRemovalAreSavedMacroEnabled()
        Using mode As New TestMode()
            Dim output = Path.Combine(mode.Root, "부대공.xlsm")
            Call New HostSession().Run({HostSession.MainWorkbook(mode.Root)},
                Async Function(host)
                    Await Job(host, "부대공", Sub(dialog) Return, "부대공_수량산출서.xlsm", output)
                    Dim book = Created(host, output, "자연석헐기")
                    Assert.Equal({"자연석헐기", "돌쌓기", "배수로"}, SheetNames(book))
                    Assert.True(MacroEnabled(output))
                    Dim removal = CType(book.Worksheets("자연석헐기"), Worksheet)
                    removal.Range("I4").Value2 = 10.0
                    ' 10 × 2 = 20, × 0.5 = 10, × 70 % = 7. A precision of 9 places allows only
                    ' floating-point noise.
                    Assert.Equal(7.0, CDbl(removal.Range("Y12").Value2), 9) ' 10 × 2 × 0.5 × 70 %
                End Function)
        End Using
    End Sub

    ''' <summary>
    ''' Job calls choose every time the options dialog is visible. The first pass clears every tick
    ''' and presses OK to get the warning; the second pass ticks 세륜시설 so that Job's own OK goes
    ''' through.
    ''' </summary>
    <Fact>
    Public Sub CommonAncillaryWorksAskAgainUntilOneWorkIsTicked()
        Using mode As New TestMode()
            Dim output = Path.Combine(mode.Root, "공통부대공.xlsx")
            Dim session As New HostSession()
            session.Run({HostSession.MainWorkbook(mode.Root)},
                Async Function(host)
                    ' asked limits the untick-and-warn branch to the first sighting of the dialog.
                    Dim asked = False
                    Await Job(host, "공통부대공",
                              Sub(dialog)
                                  Dim works = Find(Of CheckedListBox)(dialog, "Works")
                                  If Not asked Then
                                      ' 전체 선택 off leaves nothing ticked; OK then only warns.
                                      HostSession.Descendants(dialog).OfType(Of CheckBox)().Single(Function(c) c.Text = "전체 선택").Checked = False
                                      Click(dialog, "수량산출서 만들기")
                                      Assert.Equal("생성할 공종을 선택해 주세요.", session.Messages.Last())
                                      ' The dialog must still be visible after the warning, or Job
                                      ' would never see it a second time.
                                      Assert.True(dialog.Visible)
                                      asked = True
                                  End If
                                  ' This runs on both passes. On the first it comes after the
                                  ' warning, so Job's click right after choose creates the
                                  ' workbook with 세륜시설 alone.
                                  works.SetItemChecked(works.Items.IndexOf("세륜시설"), True)
                              End Sub,
                              "공통부대공_수량산출서.xlsx", output)
                    ' Confirms that the warning branch actually ran before the workbook was
                    ' created.
                    Assert.True(asked)
                    Dim book = Created(host, output, "세륜시설")
                    Assert.Equal({"세륜시설"}, SheetNames(book))
                    Dim washing = CType(book.Worksheets("세륜시설"), Worksheet)
                    washing.Range("I5").Value2 = 6.0
                    Assert.Equal(6.0, washing.Range("Y9").Value2)
                End Function)
        End Using
    End Sub

    ''' <summary>
    ''' Unticking 자연석헐기 must give a macro-free file with the remaining two sheets. A second run to
    ''' the same path, while that workbook is still open, must be refused.
    ''' </summary>
    <Fact>
    Public Sub AnOutputAlreadyOpenIsRefusedAndAncillaryWorksWithoutStoneRemovalAreMacroFree()
        Using mode As New TestMode()
            Dim output = Path.Combine(mode.Root, "부대공.xlsx")
            Dim session As New HostSession()
            session.Run({HostSession.MainWorkbook(mode.Root)},
                Async Function(host)
                    Dim untick = Sub(dialog As Form)
                                     Dim works = Find(Of CheckedListBox)(dialog, "Works")
                                     works.SetItemChecked(works.Items.IndexOf("자연석헐기"), False)
                                 End Sub
                    Await Job(host, "부대공", untick, "부대공_수량산출서.xlsx", output)
                    Assert.Equal({"돌쌓기", "배수로"}, SheetNames(Created(host, output, "돌쌓기")))
                    Assert.False(MacroEnabled(output))

                    ' The file is gone from the folder but still open in Excel under that name.
                    File.Delete(output)
                    ' The same output name is reused while the earlier book is still open under
                    ' it. The run must end with the refusal message and write no file to the path.
                    Await Job(host, "부대공", untick, "부대공_수량산출서.xlsx", output)
                    Assert.Equal("같은 이름의 파일이 열려 있습니다. 다른 이름으로 저장해 주세요.", session.Messages.Last())
                    Assert.False(File.Exists(output))
                    Assert.Empty(Directory.GetFiles(mode.Root, ".*"))
                End Function)
        End Using
    End Sub

    <Fact>
    Public Sub ATemplateThatDoesNotMatchItsHashIsRefused()
        Using mode As New TestMode()
            ' A copy of the add-in whose 공통부대공 template differs by one byte from the hashed one.
            Dim folder = Directory.CreateDirectory(Path.Combine(mode.Root, "addin")).FullName
            ' Copies every file of HostSession.Folder into a fresh folder, so only the copy gets
            ' the changed byte.
            For Each name In Directory.GetFiles(HostSession.Folder)
                File.Copy(name, Path.Combine(folder, Path.GetFileName(name)))
            Next
            Dim dll = Path.Combine(folder, "TelraVik.RibbonAddIn.dll")
            Dim bytes = File.ReadAllBytes(dll)
            Dim template As New MemoryStream()
            ' The first 64 bytes of the template, read from the test's loaded assembly, are the
            ' pattern used to find the same template inside the copied DLL's bytes.
            GetType(ThisAddIn).Assembly.GetManifestResourceStream("AdditionalIntegrated.e016.xlsx").CopyTo(template)
            Dim head = template.ToArray().Take(64).ToArray()
            ' The search starts at each offset in turn, and First throws if no offset matches, so
            ' the test fails unless the template's bytes appear unchanged in the file.
            Dim at = Enumerable.Range(0, bytes.Length - 64).First(Function(i) bytes.Skip(i).Take(64).SequenceEqual(head))
            ' Flipping the low bit of the byte 100 past the template's start changes its content
            ' by one byte and leaves its length unchanged.
            bytes(at + 100) = CByte(bytes(at + 100) Xor 1)
            File.WriteAllBytes(dll, bytes)
            ' A domain whose ApplicationBase is the copied folder resolves the add-in assembly
            ' from the tampered copy, not from the one already loaded here.
            Dim domain = AppDomain.CreateDomain("tampered", Nothing, New AppDomainSetup With {.ApplicationBase = folder})
            Try
                ' TamperedRun derives from MarshalByRefObject, so it is used through a proxy while
                ' its HostSession, host and add-in all run inside the new domain.
                Dim run = CType(domain.CreateInstanceAndUnwrap(GetType(TamperedRun).Assembly.FullName, GetType(TamperedRun).FullName), TamperedRun)
                Assert.Equal("통합 양식의 무결성을 확인할 수 없습니다.", run.LastMessage(Path.Combine(mode.Root, "공통부대공.xlsx")))
                ' GetFiles lists only files, so the addin subfolder does not count. Refusing the
                ' template must leave no output or other file in the root.
                Assert.Empty(Directory.GetFiles(mode.Root))
            Finally
                ' Unloading in Finally releases the domain and its tampered assembly even when an
                ' assertion fails.
                AppDomain.Unload(domain)
            End Try
        End Using
    End Sub

    ''' <summary>Runs 공통부대공 in the host of its own domain, whose add-in is the tampered copy.</summary>
    Public NotInheritable Class TamperedRun
        Inherits MarshalByRefObject

        ''' <summary>
        ''' Starts the host with no workbooks and lets Job press OK with the defaults. It returns
        ''' the last recorded message across the domain boundary.
        ''' </summary>
        Public Function LastMessage(output As String) As String
            Dim session As New HostSession()
            session.Run({}, Function(host) Job(host, "공통부대공", Sub(dialog) Return, "공통부대공_수량산출서.xlsx", output))
            Return session.Messages.Last()
        End Function
    End Class

    ''' <summary>
    ''' Starts the job as its ribbon button does and completes once it has ended. The options
    ''' dialog gets choose (each time it is seen) and then its OK; the save dialog, which must
    ''' suggest the given name, gets the output path.
    ''' </summary>
    Private Shared Function Job(host As ExcelHost, facility As String, choose As Action(Of Form), suggested As String, output As String) As Task
        Dim addIn = DirectCast(host.AddIn, ThisAddIn)
        ' The private field quantityTemplateQueued is read by reflection on each tick, and the job
        ' counts as ended once it reads False.
        Dim queued = GetType(ThisAddIn).GetField("quantityTemplateQueued", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim done As New TaskCompletionSource(Of Boolean)()
        ' A Windows Forms Timer raises Tick on the thread that owns the message loop. The handler
        ' can therefore inspect and click the add-in's dialogs while their modal loops pump
        ' messages.
        Dim poll As New Timer() With {.Interval = 50}
        AddHandler poll.Tick,
            Sub()
                ' Stopping at the start of each tick and restarting at the end keeps ticks from
                ' stacking up while a click inside the handler runs a nested modal loop.
                poll.Stop()
                Try
                    ' The flag is checked before any dialog is handled, so a job that is no longer
                    ' queued at a tick completes the task without touching open forms.
                    If Not CBool(queued.GetValue(addIn)) Then
                        poll.Dispose()
                        done.TrySetResult(True)
                        Return
                    End If
                    ' ToList takes a snapshot because a click can open or close forms and change
                    ' OpenForms during the loop.
                    For Each dialog In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToList()
                        ' The options dialog is recognised by its title, the facility name plus "
                        ' 수량산출서"; choose runs before each OK click.
                        If dialog.Text = facility & " 수량산출서" Then
                            Assert.NotNull(choose)
                            choose(dialog)
                            Click(dialog, "수량산출서 만들기")
                        ElseIf dialog.GetType().Name = "DialogForm" Then
                            ' The private owner field of a DialogForm holds its SaveFileDialog.
                            ' Its suggested FileName and filter are checked before the output path
                            ' is typed in.
                            Dim save = CType(dialog.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog), SaveFileDialog)
                            Assert.Equal(suggested, save.FileName)
                            ' The filter must end with "|*" plus the suggested extension, for
                            ' example "|*.xlsm" for 부대공_수량산출서.xlsm.
                            Assert.EndsWith("|*" & Path.GetExtension(suggested), save.Filter)
                            HostSession.TypeFileName(dialog, output)
                        End If
                    Next
                    poll.Start()
                Catch ex As Exception
                    poll.Dispose()
                    done.TrySetException(ex)
                    For Each dialog In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                        dialog.Close()
                    Next
                End Try
            End Sub
        ' The job is started before polling, and the first tick comes 50 ms later.
        addIn.StartQuantityTemplate(facility)
        poll.Start()
        Return done.Task
    End Function

    ''' <summary>The workbook written to the output: open, active and on the first chosen sheet.</summary>
    Private Shared Function Created(host As ExcelHost, output As String, firstSheet As String) As Workbook
        Dim book = host.App.ActiveWorkbook
        ' The output must be the active workbook, with its full path equal to the chosen file and
        ' its first chosen sheet active.
        Assert.Equal(output, book.FullName)
        Assert.Equal(firstSheet, CType(book.ActiveSheet, Worksheet).Name)
        Return book
    End Function

    Private Shared Function SheetNames(book As Workbook) As String()
        Return book.Worksheets.Cast(Of Worksheet)().Select(Function(s) s.Name).ToArray()
    End Function

    Private Shared Function MacroEnabled(file As String) As Boolean
        ' An OOXML workbook with macros declares a main part content type containing
        ' macroEnabled.main+xml in [Content_Types].xml, and a plain .xlsx does not.
        Using archive = ZipFile.OpenRead(file), reader As New StreamReader(archive.GetEntry("[Content_Types].xml").Open())
            Return reader.ReadToEnd().Contains("macroEnabled.main+xml")
        End Using
    End Function

    Private Shared Function Find(Of T As Control)(dialog As Form, name As String) As T
        ' Controls.Find with True searches nested containers, and Single throws unless exactly one
        ' control has the name.
        Return CType(dialog.Controls.Find(name, True).Single(), T)
    End Function

    Private Shared Sub Click(dialog As Form, text As String)
        ' Single throws unless exactly one button among all nested controls carries the text, so
        ' clicks cannot hit the wrong button.
        HostSession.Descendants(dialog).OfType(Of Button)().Single(Function(b) b.Text = text).PerformClick()
    End Sub
End Class
