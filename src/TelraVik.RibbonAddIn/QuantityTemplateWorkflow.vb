' Builds a quantity-calculation Excel workbook from an embedded template chosen in a dialog. Run
' sends some facility names to other workflows. For the rest it filters the catalog from
' ReadCatalog by facility, lets the user pick form, size and sheet through chained combo boxes,
' asks for a save path, and calls CreateWorkbook. CreateWorkbook writes the hash-checked template
' bytes to a temporary file, keeps the chosen sheets, and cuts their supporting sheets in below
' the main sheet through SupportSheets and AppendSupport. It then reformats the unit displays,
' saves, and moves the temporary file onto the target path. The Excel event, alert and
' macro-security settings are captured first and restored in a Finally block.
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Microsoft.Office.Interop.Excel

Friend NotInheritable Class QuantityTemplateWorkflow
    ''' <summary>
    ''' One catalog record per template element. Sheets keeps the XML order, which also sets the
    ''' order in which supporting sheets are appended; Dependencies feed the closure in
    ''' SupportSheets.
    ''' </summary>
    Friend NotInheritable Class Entry
        Public Id As String
        Public Facility As String
        Public Form As String
        Public Size As String
        Public Resource As String
        Public Sha256 As String
        Public Sheets As List(Of String)
        Public Dependencies As List(Of Dependency)
    End Class

    ''' <summary>
    ''' An edge meaning Sheet needs Source; chains of these are followed transitively by
    ''' SupportSheets.
    ''' </summary>
    Friend NotInheritable Class Dependency
        Public Sheet As String
        Public Source As String
    End Class

    Friend Shared Function ReadCatalog() As List(Of Entry)
        ' The manifest resource name must match exactly; a missing resource gives Nothing, which
        ' is turned into a reinstall message.
        Using stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("QuantityCatalog.xml")
            If stream Is Nothing Then
                Throw New InvalidOperationException("수량산출서 양식 목록이 없습니다. TelraVik을 다시 설치해 주세요.")
            End If
            ' Each template child of the root becomes one Entry; CStr on an absent XAttribute
            ' yields Nothing, so missing attributes become Nothing fields rather than errors.
            Return XDocument.Load(stream).Root.Elements("template").Select(
                Function(x)
                    Dim item As New Entry With {
                        .Id = CStr(x.Attribute("id")),
                        .Facility = CStr(x.Attribute("facility")),
                        .Form = CStr(x.Attribute("form")),
                        .Size = CStr(x.Attribute("size")),
                        .Resource = CStr(x.Attribute("resource")),
                        .Sha256 = CStr(x.Attribute("sha256"))
                    }
                    item.Sheets = x.Elements("sheet").Select(Function(s) s.Value).ToList()
                    item.Dependencies = x.Elements("dependency").Select(
                        Function(d) New Dependency With {
                            .Sheet = CStr(d.Attribute("sheet")),
                            .Source = CStr(d.Attribute("source"))
                        }).ToList()
                    Return item
                End Function).ToList()
        End Using
    End Function

    Friend Shared Function ReadTemplate(item As Entry) As Byte()
        Using stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(item.Resource)
            If stream Is Nothing Then
                Throw New InvalidOperationException("선택한 규격의 양식이 없습니다.")
            End If
            Using memory = New MemoryStream()
                stream.CopyTo(memory)
                Dim data = memory.ToArray()
                Using sha = SHA256.Create()
                    ' Hex digest without dashes, e.g. bytes AB 01 give "AB-01" and then "ab01";
                    ' the comparison ignores case, and an absent sha256 attribute (Nothing) always
                    ' fails and throws.
                    Dim actual = BitConverter.ToString(sha.ComputeHash(data)).Replace("-", "").ToLowerInvariant()
                    If Not String.Equals(actual, item.Sha256, StringComparison.OrdinalIgnoreCase) Then
                        Throw New InvalidOperationException("양식 파일 검증에 실패했습니다. TelraVik을 다시 설치해 주세요.")
                    End If
                End Using
                ' These verified bytes are exactly what CreateWorkbook writes to disk.
                Return data
            End Using
        End Using
    End Function

    Friend Shared Sub Run(app As Microsoft.Office.Interop.Excel.Application, facility As String)
        Try
            ' These names and "배수통관" are handed off before the catalog is read, so they need no
            ' catalog entries here.
            If {"축제공", "부체도로공", "부대공", "공통부대공"}.Contains(facility) Then
                AdditionalQuantityWorkflow.Run(app, facility)
                Return
            End If
            If facility = "배수통관" Then
                CulvertAssemblyWorkflow.Run(app)
                Return
            End If
            Dim entries = ReadCatalog().Where(Function(x) x.Facility = facility).ToList()
            If entries.Count = 0 Then
                Throw New InvalidOperationException("등록된 양식이 없습니다.")
            End If
            ' For "호안" only the first combo stays visible; the size and sheet combos are removed
            ' from the form below but their handlers still fill them.
            Dim revetment = facility = "호안"
            Using form = New System.Windows.Forms.Form With {
                    .Text = facility & " 수량산출서",
                    .Width = 640,
                    .Height = 330,
                    .StartPosition = FormStartPosition.CenterScreen,
                    .FormBorderStyle = FormBorderStyle.FixedDialog,
                    .MaximizeBox = False,
                    .MinimizeBox = False,
                    .AutoScaleMode = System.Windows.Forms.AutoScaleMode.None,
                    .Font = New System.Drawing.Font("맑은 고딕", 10)
                }
                Dim formCombo = New System.Windows.Forms.ComboBox With {.Left = 130, .Top = 24, .Width = 470, .DropDownStyle = ComboBoxStyle.DropDownList}
                Dim size = New System.Windows.Forms.ComboBox With {.Left = 130, .Top = 68, .Width = 470, .DropDownStyle = ComboBoxStyle.DropDownList}
                Dim sheet = New System.Windows.Forms.ComboBox With {.Left = 130, .Top = 112, .Width = 470, .DropDownStyle = ComboBoxStyle.DropDownList}
                Dim create = New System.Windows.Forms.Button With {.Text = "수량산출서 만들기", .Left = 320, .Top = 232, .Width = 170, .Height = 34, .DialogResult = System.Windows.Forms.DialogResult.OK}
                Dim cancel = New System.Windows.Forms.Button With {.Text = "취소", .Left = 500, .Top = 232, .Width = 100, .Height = 34, .DialogResult = System.Windows.Forms.DialogResult.Cancel}
                ' The labels are later found by their Top values 72, 116 and 168, so moving them
                ' breaks the "호안" layout block.
                form.Controls.AddRange({
                    New System.Windows.Forms.Label With {.Text = If(revetment, "공법", "형식"), .Left = 20, .Top = 28, .Width = 100},
                    New System.Windows.Forms.Label With {.Text = If(facility = "보", "보 높이", If(facility = "배수통관", "관경", "규격")), .Left = 20, .Top = 72, .Width = 100},
                    New System.Windows.Forms.Label With {.Text = If(facility = "보", "어도 형식", "산출근거"), .Left = 20, .Top = 116, .Width = 100},
                    New System.Windows.Forms.Label With {.Text = "선택한 규격의 수치와 계산식이 반영된 새 파일을 만듭니다." & Environment.NewLine & If(facility = "보", "본체·어도·옹벽·가물막이·가도·측면보호공을 함께 생성합니다.", "선택한 산출근거 한 시트만 생성하며, 참조 계산은 아래에 포함합니다."), .Left = 20, .Top = 168, .Width = 580, .Height = 52},
                    formCombo, size, sheet, create, cancel})
                ' The removed combos still exist and still drive selected and sheet.SelectedItem,
                ' so the sheet used for "호안" is silently the first sheet of the matched entry.
                If revetment Then
                    ' ToList takes a snapshot because controls are removed while iterating.
                    For Each l In form.Controls.OfType(Of System.Windows.Forms.Label)().ToList()
                        If l.Top = 72 OrElse l.Top = 116 Then form.Controls.Remove(l)
                        If l.Top = 168 Then
                            l.Top = 76
                            l.Text = "선택한 공법의 산출근거 시트만 새 파일로 만듭니다." & Environment.NewLine & "입력값을 변경하면 연결된 수량이 자동 계산됩니다."
                        End If
                    Next
                    form.Controls.Remove(size)
                    form.Controls.Remove(sheet)
                    create.Top = 144
                    cancel.Top = 144
                    form.Height = 240
                End If
                form.AcceptButton = create
                form.CancelButton = cancel
                ' Captured by both handlers; it ends as the first entry matching the current form
                ' and size, or Nothing.
                Dim selected As Entry = Nothing
                ' Both handlers must be attached before formCombo.SelectedIndex is set. Setting formCombo
                ' fills size and selects index 0, which in turn fills sheet and sets selected.
                AddHandler size.SelectedIndexChanged, Sub()
                                                          sheet.Items.Clear()
                                                          selected = entries.FirstOrDefault(Function(x) x.Form = CStr(formCombo.SelectedItem) AndAlso x.Size = CStr(size.SelectedItem))
                                                          If selected IsNot Nothing Then
                                                              ' For "보" the third combo offers the two fishway
                                                              ' names instead of sheet names; ResolveFishwaySheet
                                                              ' maps the choice to a real sheet after the dialog
                                                              ' closes.
                                                              If facility = "보" Then
                                                                  sheet.Items.AddRange(New Object() {"계단식", "아이스하버식"})
                                                              Else
                                                                  sheet.Items.AddRange(selected.Sheets.Cast(Of Object)().ToArray())
                                                              End If
                                                              If sheet.Items.Count > 0 Then sheet.SelectedIndex = 0
                                                          End If
                                                          ' Create stays disabled with no matching entry or no
                                                          ' sheet, so OK can't be returned without a choice.
                                                          create.Enabled = selected IsNot Nothing AndAlso sheet.Items.Count > 0
                                                      End Sub
                AddHandler formCombo.SelectedIndexChanged, Sub()
                                                           size.Items.Clear()
                                                           ' Sizes are deduplicated in catalog order; selecting
                                                           ' index 0 fires the size handler in turn.
                                                           size.Items.AddRange(entries.Where(Function(x) x.Form = CStr(formCombo.SelectedItem)).Select(Function(x) x.Size).Distinct().Cast(Of Object)().ToArray())
                                                           If size.Items.Count > 0 Then size.SelectedIndex = 0
                                                       End Sub
                formCombo.Items.AddRange(entries.Select(Function(x) x.Form).Distinct().Cast(Of Object)().ToArray())
                ' entries is known to be non-empty, so index 0 exists and this call fills every
                ' combo and sets selected.
                formCombo.SelectedIndex = 0
                QuantityDialogLayout.Prepare(form, app.Hwnd)
                ' Cancel or closing the dialog returns without a message.
                If form.ShowDialog() <> System.Windows.Forms.DialogResult.OK OrElse selected Is Nothing Then Return
                Dim selectedSheet = If(facility = "보", ResolveFishwaySheet(selected, CStr(sheet.SelectedItem)), CStr(sheet.SelectedItem))
                Using save = New SaveFileDialog With {
                        .Filter = "Excel 수량산출서 (*.xlsx)|*.xlsx",
                        .DefaultExt = "xlsx",
                        .AddExtension = True,
                        .OverwritePrompt = True,
                        .FileName = facility & "_" & SafeName(selected.Form) & If(revetment, "_산출근거.xlsx", "_" & SafeName(selected.Size) & "_" & SafeName(selectedSheet) & "_산출근거.xlsx")
                    }
                    If save.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return
                    CreateWorkbook(app, selected, save.FileName, selectedSheet)
                End Using
            End Using
        Catch ex As Exception
            ' Any failure in the dialog, catalog, template check or workbook creation ends here as
            ' a message box; nothing is rethrown to the ribbon.
            MessageBox.Show(ex.Message, facility & " 수량산출서", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Requires a "보" entry and one of the two fishway names, then exactly one sheet ending in
    ''' "(name)". For example, "계단식" picks "X(계단식)"; zero or several matches throw.
    ''' </summary>
    Friend Shared Function ResolveFishwaySheet(selected As Entry, fishway As String) As String
        If selected.Facility <> "보" OrElse (fishway <> "계단식" AndAlso fishway <> "아이스하버식") Then
            Throw New ArgumentException("등록되지 않은 어도 형식입니다.")
        End If
        Dim matched = selected.Sheets.Where(Function(name) name.EndsWith("(" & fishway & ")", StringComparison.Ordinal)).ToList()
        If matched.Count <> 1 Then
            Throw New InvalidOperationException("선택한 어도 형식의 보 양식을 확인할 수 없습니다.")
        End If
        Return matched(0)
    End Function

    ''' <summary>
    ''' Keeps the chosen main sheet, the matching sheet named fishway &amp; "어도", and every sheet
    ''' tied to neither variant. For example, with sheets "A(계단식)", "A(아이스하버식)", "계단식어도", "아이스하버식어도"
    ''' and "B", choosing "A(계단식)" returns "A(계단식)", "계단식어도" and "B".
    ''' </summary>
    Friend Shared Function WeirSheets(selected As Entry, selectedSheet As String) As List(Of String)
        ' Any name not ending in "(아이스하버식)" counts as 계단식; the next check rejects a name that
        ' doesn't resolve back to itself.
        Dim fishway = If(selectedSheet.EndsWith("(아이스하버식)", StringComparison.Ordinal), "아이스하버식", "계단식")
        If ResolveFishwaySheet(selected, fishway) <> selectedSheet Then
            Throw New ArgumentException("보 본체 양식을 확인할 수 없습니다.")
        End If
        Dim sheets = selected.Sheets.Where(
            Function(name)
                ' AndAlso binds tighter than OrElse, so the last four tests form one clause: a
                ' sheet that is neither variant-specific nor a fishway sheet.
                Return name = selectedSheet OrElse name = fishway & "어도" OrElse name.EndsWith("(계단식)", StringComparison.Ordinal) = False AndAlso name.EndsWith("(아이스하버식)", StringComparison.Ordinal) = False AndAlso name <> "계단식어도" AndAlso name <> "아이스하버식어도"
            End Function).ToList()
        If sheets.Contains(fishway & "어도") = False Then
            Throw New InvalidOperationException("선택한 어도 양식이 없습니다.")
        End If
        Return sheets
    End Function

    Friend Shared Function CreateWorkbook(app As Microsoft.Office.Interop.Excel.Application,
                                          selected As Entry,
                                          outputPath As String,
                                          selectedSheet As String) As Microsoft.Office.Interop.Excel.Workbook
        ' Both checks run before any file or Excel state is touched.
        If selected.Sheets.Contains(selectedSheet) = False Then
            Throw New ArgumentException("등록되지 않은 산출근거입니다.")
        End If
        If String.Equals(Path.GetExtension(outputPath), ".xlsx", StringComparison.OrdinalIgnoreCase) = False Then
            Throw New ArgumentException("파일 이름은 .xlsx로 저장해 주세요.")
        End If

        Dim source = ReadTemplate(selected)
        ' A workbook already open under the output path would clash with the reopen at the end, so
        ' this is refused up front.
        For Each openBook As Microsoft.Office.Interop.Excel.Workbook In app.Workbooks
            If String.Equals(openBook.FullName, outputPath, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("같은 이름의 파일이 열려 있습니다. 다른 이름으로 저장해 주세요.")
            End If
        Next
        ' The dot-prefixed GUID file sits in the target's own directory, so File.Replace and
        ' File.Move stay on one volume and the final name only appears once the save is complete.
        Dim temporaryPath = Path.Combine(Path.GetDirectoryName(outputPath), "." & Guid.NewGuid().ToString("N") & ".xlsx")
        Dim eventsEnabled = app.EnableEvents
        Dim alertsEnabled = app.DisplayAlerts
        ' Read through late binding and restored in the Finally block, as are EnableEvents and
        ' DisplayAlerts.
        Dim macroSecurity = app.GetType().InvokeMember("AutomationSecurity", BindingFlags.GetProperty, Nothing, app, Nothing)
        Dim generated As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            app.EnableEvents = False
            app.DisplayAlerts = False
            app.GetType().InvokeMember("AutomationSecurity", BindingFlags.SetProperty, Nothing, app, New Object() {3})
            File.WriteAllBytes(temporaryPath, source)
            generated = app.Workbooks.Open(temporaryPath, 0, False)
            ' The main sheet; every other kept or supporting sheet is either deleted or cut into
            ' it below.
            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = generated.Worksheets(selectedSheet)
            Dim selectedSheets = If(selected.Facility = "보", WeirSheets(selected, selectedSheet), New List(Of String) From {selectedSheet})
            ' The kept sheets plus the transitive supporting sheets of each; kept sheets
            ' themselves are excluded from appending below.
            Dim retained = New HashSet(Of String)(selectedSheets, StringComparer.Ordinal)
            For Each name In selectedSheets
                retained.UnionWith(SupportSheets(selected, name))
            Next
            ' The weir formatting runs on every retained sheet, supporting ones included, before
            ' they are cut into ws; "호안" formats only the main sheet.
            If selected.Facility = "보" Then
                For Each name In retained
                    FormatWeirQuantities(generated.Worksheets(name))
                Next
            ElseIf selected.Facility = "호안" Then
                FormatRevetmentQuantities(ws, selected.Id)
            End If
            If selected.Facility = "보" Then WeirLinkWorkflow.Configure(generated, selected, selectedSheet)
            ' Captured before the supporting blocks are appended and sheets deleted, then written
            ' back, so the print area ends as the template defined it.
            Dim printArea = ws.PageSetup.PrintArea
            ' The first block starts three rows below the used range. For example, with a used
            ' range at row 1 that is 60 rows tall, nextRow is 64.
            Dim nextRow = ws.UsedRange.Row + ws.UsedRange.Rows.Count + 3
            ' Blocks follow catalog Sheets order. AppendSupport returns the source row count plus
            ' 2, and 4 more rows are skipped, so a 20-row block at 64 moves the next one to 90.
            For Each name In selected.Sheets.Where(Function(x) retained.Contains(x) AndAlso selectedSheets.Contains(x) = False)
                Dim rows = AppendSupport(generated.Worksheets(name), ws, nextRow)
                nextRow += rows + 4
            Next
            ' The loop runs backwards because each Delete shifts later indices; alerts are off, so
            ' Excel shows no delete confirmation.
            For index = generated.Worksheets.Count To 1 Step -1
                Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = generated.Worksheets(index)
                If selectedSheets.Contains(sheet.Name) = False Then sheet.Delete()
            Next
            ws.PageSetup.PrintArea = printArea
            For Each name In selectedSheets
                CType(generated.Worksheets(name), Microsoft.Office.Interop.Excel.Worksheet).Calculate()
            Next
            ws.Activate()
            ws.Range("A1").Select()
            ws.Calculate()                ' 모든 수식을 계산해서 보여주도록 유도
            If selected.Facility = "보" Then WeirInputCarry.CaptureBaseline(generated)
            QuantityPrintLayout.Apply(generated)
            ' Saved to the temporary path. Setting generated to Nothing stops the Finally block
            ' from closing it a second time.
            generated.Save()
            generated.Close(False)
            generated = Nothing
            ' The save dialog already confirmed any overwrite; File.Replace swaps the content in
            ' without a backup file.
            If File.Exists(outputPath) Then
                File.Replace(temporaryPath, outputPath, Nothing)
            Else
                File.Move(temporaryPath, outputPath)
            End If
            ' Reopened from the final path so the user edits the saved file, not the deleted
            ' temporary one.
            Dim workbook = app.Workbooks.Open(outputPath, 0, False)
            CType(workbook.Worksheets(selectedSheet), Microsoft.Office.Interop.Excel.Worksheet).Activate()
            Return workbook
        Finally
            ' The nested Try restores the Excel settings even if closing or deleting throws. On
            ' success the temporary file has already moved, so Exists is False.
            Try
                If generated IsNot Nothing Then generated.Close(False)
                If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
            Finally
                app.DisplayAlerts = alertsEnabled
                app.EnableEvents = eventsEnabled
                app.GetType().InvokeMember("AutomationSecurity", BindingFlags.SetProperty, Nothing, app, New Object() {macroSecurity})
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Writes "(unit)" into column A of the row and refuses a non-empty cell, so no existing label
    ''' is overwritten.
    ''' </summary>
    Private Shared Sub PlaceQuantityUnit(sheet As Microsoft.Office.Interop.Excel.Worksheet, row As Integer, unit As String)
        Dim label As Microsoft.Office.Interop.Excel.Range = sheet.Range("A" & row)
        If Convert.ToString(label.Value2).Length > 0 Then
            Throw New InvalidOperationException("단위 표시 위치가 비어 있지 않습니다: " & sheet.Name & "!A" & row)
        End If
        label.MergeArea.UnMerge()
        label.Value2 = "(" & unit & ")"
        label.Font.Size = 9
        label.Font.Bold = False
        label.HorizontalAlignment = XlHAlign.xlHAlignCenter
        label.VerticalAlignment = XlVAlign.xlVAlignCenter
        label.WrapText = False
    End Sub

    ''' <summary>
    ''' For each row whose AB cell holds a formula and whose AE cell holds a unit, the unit moves to
    ''' a column A label and into the number format of AB merged across AB:AF.
    ''' </summary>
    Friend Shared Sub FormatWeirQuantities(sheet As Microsoft.Office.Interop.Excel.Worksheet)
        Dim lastRow = sheet.UsedRange.Row + sheet.UsedRange.Rows.Count - 1
        ' Both arrays start at row 1 and are 1-based, so array rows equal sheet rows. Column index
        ' 31 is AE, and column 1 of formulas is AB.
        Dim values = CType(sheet.Range("A1:AF" & lastRow).Value2, Object(,))
        Dim formulas = CType(sheet.Range("AB1:AB" & lastRow).Formula, Object(,))
        Dim currentItem = 0
        For row = 3 To lastRow
            ' A column A value such as "3." marks an item heading; its row is remembered for label
            ' placement.
            If Regex.IsMatch(Convert.ToString(values(row, 1)), "^\d+\.") Then currentItem = row
            If Convert.ToString(formulas(row, 1)).StartsWith("=") Then
                Dim unit = Convert.ToString(values(row, 31))
                If unit.Length = 0 Then Continue For
                If currentItem = 0 Then
                    Throw New InvalidOperationException("공종을 확인할 수 없습니다: " & sheet.Name)
                End If
                ' The label goes two rows below the heading when that cell is empty, otherwise on
                ' the quantity row itself. For example, heading row 10 with A12 empty gives label
                ' row 12.
                Dim labelRow = If(Convert.ToString(sheet.Range("A" & currentItem + 2).Value2).Length = 0, currentItem + 2, row)
                PlaceQuantityUnit(sheet, labelRow, unit)
                sheet.Range("AE" & row).MergeArea.ClearContents()
                sheet.Range("AB" & row & ":AF" & row).UnMerge()
                sheet.Range("AB" & row & ":AF" & row).Merge()
                ' The unit becomes literal text in the format, e.g. unit "m3" shows 12.5 as
                ' "12.500 m3".
                sheet.Range("AB" & row).NumberFormat = "#,##0.000"" " & unit & """"
                sheet.Range("AB" & row).HorizontalAlignment = XlHAlign.xlHAlignRight
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends the quoted unit to the first three format sections at most (positive, negative,
    ''' zero), leaving a fourth text section alone. Quotes in the unit are stripped so they can't
    ''' end the literal early.
    ''' </summary>
    Friend Shared Sub ShowQuantityUnit(cell As Microsoft.Office.Interop.Excel.Range, unit As String)
        Dim parts = Convert.ToString(cell.NumberFormat).Split(";"c)
        For index = 0 To Math.Min(2, parts.Length - 1)
            parts(index) &= """ " & unit.Replace("""", "") & """"
        Next
        cell.NumberFormat = String.Join(";", parts)
    End Sub

    ''' <summary>
    ''' The fixed quantity rows for each template id move from Y into V merged across V:X, with the
    ''' unit in the format. A second pass then labels every Y formula row that still has a unit in
    ''' Z; an unknown id throws before any change.
    ''' </summary>
    Friend Shared Sub FormatRevetmentQuantities(sheet As Microsoft.Office.Interop.Excel.Worksheet, id As String)
        Dim quantityRows As Integer()
        Select Case id
            Case "rev_block"
                quantityRows = New Integer() {16, 17, 22, 23, 24, 28}
            Case "rev_stone"
                quantityRows = New Integer() {15, 16, 21, 22, 29, 30}
            Case "rev_mattress"
                quantityRows = New Integer() {}
            Case Else
                Throw New InvalidOperationException("등록되지 않은 호안 공법입니다.")
        End Select
        For Each quantityRow In quantityRows
            ' Read before Z is cleared at the end of this iteration.
            Dim unit = Convert.ToString(sheet.Range("Z" & quantityRow).Value2)
            If quantityRow = 24 AndAlso id = "rev_block" Then
                sheet.Range("V24:W24").UnMerge()
                ' For "rev_block" row 24, the V24 content moves to S24 first so that V24 is free
                ' to receive Y24.
                sheet.Range("V24").Cut(sheet.Range("S24"))
                sheet.Range("S24:U24").Merge()
            End If
            sheet.Range("X" & quantityRow).ClearContents()
            ' Cut moves the formula, and Excel repoints formulas that referenced Y to the new V
            ' cell.
            sheet.Range("Y" & quantityRow).Cut(sheet.Range("V" & quantityRow))
            sheet.Range("V" & quantityRow & ":X" & quantityRow).Merge()
            sheet.Range("V" & quantityRow).NumberFormat = "0.000"" " & unit & """"
            sheet.Range("V" & quantityRow).HorizontalAlignment = XlHAlign.xlHAlignRight
            sheet.Range("V" & quantityRow & ":X" & quantityRow).Borders.LineStyle = XlLineStyle.xlLineStyleNone ' 테두리선 제거
            If id = "rev_stone" Then
                If quantityRow = 29 OrElse quantityRow = 30 Then
                    sheet.Range("V" & quantityRow).NumberFormat = "#,##0.00"
                    sheet.Range("V" & quantityRow).Font.Bold = False
                    sheet.Range("U" & quantityRow).Value2 = unit
                    sheet.Range("U" & quantityRow).Font.Size = 8
                End If
            End If
            ' Clearing Z here makes the second pass, which needs a Z unit, skip rows already
            ' handled.
            sheet.Range("Z" & quantityRow).ClearContents()
        Next
        If id = "rev_block" Then
            ' Rows 22 and 23 now hold their quantities in V, so the total is rebuilt from the
            ' moved cells; "rev_stone" does the same into Y23.
            sheet.Range("V24").Formula = "=SUM(V22:V23)"
        End If
        If id = "rev_stone" Then
            sheet.Range("Y23").Formula = "=SUM(V21:V22)"
        End If
        If id = "rev_block" Then
            ' Y29 gets a formula and Z29 a unit, so the second pass also gives this row an "(EA)"
            ' label and unit format.
            sheet.Range("Y29").Formula = "=I6"
            sheet.Range("Y29").NumberFormat = "#,##0"
            sheet.Range("Z29").Value2 = "EA"
            sheet.Range("S29:W29").Merge()
            sheet.Range("S29").Value2 = "설치수량 합계"
        End If
        Dim lastRow = If(id = "rev_mattress", 28, 59)
        Dim currentItem = 0
        For row = 3 To lastRow
            If Regex.IsMatch(Convert.ToString(sheet.Range("A" & row).Value2), "^\d+\.") Then currentItem = row
            Dim formula = Convert.ToString(sheet.Range("Y" & row).Formula)
            Dim unit = Convert.ToString(sheet.Range("Z" & row).Value2)
            If formula.StartsWith("=") AndAlso unit.Length <> 0 Then
                ' The search starts two rows below the heading and moves down past filled A cells,
                ' stopping at row+3. If that cell is filled too, PlaceQuantityUnit throws; for
                ' example, heading 10 and quantity row 14 try rows 12 through 17.
                Dim labelRow = currentItem + 2
                Do While Convert.ToString(sheet.Range("A" & labelRow).Value2).Length > 0 AndAlso labelRow < row + 3
                    labelRow += 1
                Loop
                PlaceQuantityUnit(sheet, labelRow, unit)
                sheet.Range("Z" & row).ClearContents()
                sheet.Range("Y" & row & ":Z" & row).Merge()
                ShowQuantityUnit(sheet.Range("Y" & row), unit)
                sheet.Range("Y" & row).HorizontalAlignment = XlHAlign.xlHAlignRight
            End If
        Next
        ' Clears the cut marquee left by the earlier Cut calls.
        sheet.Application.CutCopyMode = False
    End Sub

    ''' <summary>
    ''' Repeats passes over Dependencies until one adds nothing. HashSet.Add returns False for known
    ''' names, so cycles end. For example, A→B and B→C from A give B and C. The result keeps Sheets
    ''' order, omits selectedSheet, and drops sources not in Sheets.
    ''' </summary>
    Friend Shared Function SupportSheets(selected As Entry, selectedSheet As String) As List(Of String)
        Dim needed = New HashSet(Of String)(StringComparer.Ordinal) From {selectedSheet}
        Dim changed As Boolean
        Do
            changed = False
            For Each dependency In selected.Dependencies
                If needed.Contains(dependency.Sheet) AndAlso needed.Add(dependency.Source) Then changed = True
            Next
        Loop While changed
        Return selected.Sheets.Where(Function(name) name <> selectedSheet AndAlso needed.Contains(name)).ToList()
    End Function

    ''' <summary>
    ''' Puts a bold title merged over columns 1 to 25 at firstRow, then cuts the source used range
    ''' in two rows lower at its original column. Returns the rows used, including the title and
    ''' blank row.
    ''' </summary>
    Private Shared Function AppendSupport(source As Microsoft.Office.Interop.Excel.Worksheet, target As Microsoft.Office.Interop.Excel.Worksheet, firstRow As Integer) As Integer
        Dim range = source.UsedRange
        Dim rowCount = range.Rows.Count
        Dim firstSourceRow = range.Row
        Dim firstColumn = range.Column
        target.Range(target.Cells(firstRow, 1), target.Cells(firstRow, 25)).Merge()
        With CType(target.Cells(firstRow, 1), Microsoft.Office.Interop.Excel.Range)
            .Value2 = "참조 계산자료 — " & source.Name
            .Font.Bold = True
            .Font.Size = 11
        End With
        Dim destination = CType(target.Cells(firstRow + 2, firstColumn), Microsoft.Office.Interop.Excel.Range)
        ' The vertical shift in points applied to each shape copied below.
        Dim topOffset = CDbl(destination.Top) - CDbl(range.Top)
        For shapeIndex = 1 To source.Shapes.Count
            source.Shapes.Item(shapeIndex).Placement = XlPlacement.xlMoveAndSize
        Next
        ' Row heights and hidden state are copied first, because pasted cells don't carry the row
        ' heights of their source.
        For rowIndex = 0 To rowCount - 1
            Dim sourceRow = CType(source.Rows.Item(firstSourceRow + rowIndex), Microsoft.Office.Interop.Excel.Range)
            Dim targetRow = CType(target.Rows.Item(firstRow + 2 + rowIndex), Microsoft.Office.Interop.Excel.Range)
            targetRow.RowHeight = sourceRow.RowHeight
            targetRow.Hidden = sourceRow.Hidden
        Next
        source.Activate()
        range.Cut(destination)
        target.Activate()
        ' Each pass copies the first remaining source shape into the target, checks that exactly
        ' one shape was added, restores its size and left edge, shifts its top by topOffset, and
        ' deletes the original so the loop ends. For example, a top of 100 with a range top of 0
        ' and a destination top of 1500 gives 1600.
        Do While source.Shapes.Count > 0
            Dim shape = source.Shapes.Item(1)
            Dim left = shape.Left
            Dim top = shape.Top
            Dim width = shape.Width
            Dim height = shape.Height
            Dim shapeCount = target.Shapes.Count
            source.Activate()
            shape.Copy()
            target.Activate()
            destination.Select()
            CType(target, Microsoft.Office.Interop.Excel._Worksheet).Paste()
            If target.Shapes.Count <> shapeCount + 1 Then
                Throw New InvalidOperationException("참조 도형을 옮기지 못했습니다.")
            End If
            Dim pasted = target.Shapes.Item(target.Shapes.Count)
            pasted.Left = left
            pasted.Top = CSng(top + topOffset)
            pasted.Width = width
            pasted.Height = height
            pasted.Placement = XlPlacement.xlMoveAndSize
            shape.Delete()
        Loop
        ' The two extra rows are the title row and the blank row under it.
        Return rowCount + 2
    End Function

    ''' <summary>
    ''' Replaces each character that is invalid in file names with an underscore, e.g. "A/B" becomes
    ''' "A_B".
    ''' </summary>
    Private Shared Function SafeName(value As String) As String
        For Each invalid In Path.GetInvalidFileNameChars()
            value = value.Replace(invalid, "_"c)
        Next
        Return value
    End Function
End Class
