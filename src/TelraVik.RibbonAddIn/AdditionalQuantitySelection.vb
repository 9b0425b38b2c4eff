' Gathers a user's choices for building quantity-calculation workbooks for a facility, then
' creates those workbooks. Run filters the catalog by facility and passes the entries to
' SelectOptions. For "축제공", SelectOptions returns a fixed request; for other facilities it shows a
' WinForms dialog whose controls depend on the facility, and turns the closed dialog's state into
' a Choice with one Request per workbook. Run then chooses output paths: a save dialog for one
' request, or a folder with de-duplicated names for several. It calls
' AdditionalQuantityWorkflow.CreateWorkbook for each request, pairing requests and paths by index,
' and shows any exception as a warning.
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>부대공 수량산출서 생성 시 필요한 선택 UI를 제공한다.</summary>
Friend NotInheritable Class AdditionalQuantitySelection

    ''' <summary>선택된 수량산출서 생성 요청이다.</summary>
    Friend Class Request

        ''' <summary>
        ''' The catalog entry whose template the workbook is built from; Sheets names which of its
        ''' sheets to include.
        ''' </summary>
        Friend Entry As QuantityTemplateWorkflow.Entry
        ''' <summary>
        ''' Order matters: for "부체도로공" Run builds the file name from the first sheet, so the road
        ''' sheet is added first.
        ''' </summary>
        Friend Sheets As List(Of String)

    End Class


    ''' <summary>사용자가 고른 수량산출서 생성 조합이다.</summary>
    Friend Class Choice

        ''' <summary>
        ''' Starts as an empty list so callers can add requests directly; Run treats a count of one
        ''' differently from larger counts.
        ''' </summary>
        Friend Requests As New List(Of Request)

    End Class


    ''' <summary>Select the sheet containing both the selected revetment location and direction.</summary>
    Friend Shared Function RoadSheet(entry As QuantityTemplateWorkflow.Entry, location As String, direction As String) As String

        ' Only these two locations and two directions pass; any other value, including Nothing,
        ' throws before the sheet search.
        If {"제내지", "제외지"}.Contains(location) = False OrElse {"예각", "직각"}.Contains(direction) = False Then
            Throw New ArgumentException("위치와 방향을 선택해 주세요.")
        End If

        ' Single throws unless exactly one sheet name contains the marker; for "제내지" and "직각" the
        ' search text is "(제내지-직각)".
        Return entry.Sheets.Single(Function(n) n.Contains($"({location}-{direction})"))

    End Function


    ''' <summary>필요한 선택을 사용자에게 받아 수량산출서 생성 목록을 만든다.</summary>
    Friend Shared Function SelectOptions(app As Excel.Application, facility As String, entries As List(Of QuantityTemplateWorkflow.Entry),
                                         source As Excel.Workbook) As Choice

        Const margin = 20
        ' Only "부체도로공" gets the slope, location and direction controls; every other facility gets
        ' the work checklist.
        Dim getsSlope As Boolean = facility = "부체도로공"

        ' No dialog is shown here, and entries.Single throws unless the filter left exactly one
        ' entry; Run's handler reports that.
        If facility = "축제공" Then
            '축제공은 토공규준틀 하나만 사용한다
            Return New Choice With {
                .Requests = New List(Of Request) From {
                    New Request With {.Entry = entries.Single, .Sheets = New List(Of String) From {"토공규준틀"}}
                }
            }
        End If

        ' In this mode each list item is a whole entry and each checked one becomes its own
        ' request; otherwise the items are the single entry's sheets.
        Dim getsMultipleEntries As Boolean = facility = "공통부대공" AndAlso entries.Count > 1

        ' The result holds the items to create, or nothing when the dialog is cancelled.
        Using dialog As New Form With {.Text = $"{facility} 수량산출서",
                                       .AutoScaleMode = AutoScaleMode.None,
                                       .Font = New Drawing.Font("맑은 고딕", 10),
                                       .MinimizeBox = False}

            ' Both control groups are always created, but only one is added to the form; the
            ' checklist is still read in confirm when getsSlope is true.
            Dim slopeList As New ComboBox With {.Name = "Slope",
                                                .Left = 150, .Top = margin, .Width = 460,
                                                .DropDownStyle = ComboBoxStyle.DropDownList}
            Dim locationList As New ComboBox With {.Name = "Location",
                                                   .Left = 150, .Top = margin + 44, .Width = 460,
                                                   .DropDownStyle = ComboBoxStyle.DropDownList}
            Dim directionList As New ComboBox With {.Name = "Direction",
                                                    .Left = 150, .Top = margin + 88, .Width = 460,
                                                    .DropDownStyle = ComboBoxStyle.DropDownList}
            Dim crestCheckBox As New CheckBox With {.Name = "Crest",
                                                    .Text = "둑마루 포장 함께 생성",
                                                    .Left = margin, .Top = margin + 132, .Width = 580}

            ' Shares the area below the top row with the slope controls, which works because only
            ' one group is ever shown.
            Dim worksList As New CheckedListBox With {.Name = "Works",
                                                      .Left = margin, .Top = margin + 45, .Width = 590, .Height = 200,
                                                      .CheckOnClick = True,
                                                      .HorizontalScrollbar = True}
            ' Starts checked because every item is added checked.
            Dim allCheck As New CheckBox With {.Text = "전체 선택", .Checked = True, .Left = 450, .Top = margin, .Width = 160}

            If getsSlope Then

                dialog.Controls.AddRange(New Control() _
                                         {New Label() With {.Text = "제방 사면경사", .Left = margin, .Top = margin + 4}, slopeList,
                                          New Label() With {.Text = "위치", .Left = margin, .Top = margin + 48}, locationList,
                                          New Label() With {.Text = "방향", .Left = margin, .Top = margin + 92}, directionList,
                                          crestCheckBox})

                ' Items are added in entry order, so SelectedIndex later indexes entries directly;
                ' setting index 0 throws if entries is empty.
                slopeList.Items.AddRange(entries.Select(Function(e) e.Size).Cast(Of Object).ToArray)
                locationList.Items.AddRange(New Object() {"제내지", "제외지"})
                directionList.Items.AddRange(New Object() {"예각", "직각"})
                slopeList.SelectedIndex = 0
                locationList.SelectedIndex = 0
                directionList.SelectedIndex = 0

            Else
                dialog.Controls.AddRange(New Control() _
                                         {New Label() With {.Text = "공종", .Left = margin, .Top = margin + 4},
                                          allCheck, worksList})

                If getsMultipleEntries Then
                    For Each item As QuantityTemplateWorkflow.Entry In entries
                        worksList.Items.Add(item.Form, True)
                    Next
                Else
                    ' Single requires exactly one catalog entry when the list shows sheets.
                    For Each item As String In entries.Single.Sheets
                        worksList.Items.Add(item, True)
                    Next
                End If

                If worksList.CheckedItems.Count = 0 AndAlso worksList.Items.Count > 0 Then
                    worksList.SetItemChecked(0, True)
                End If

                ' Sets every item to the state of the "전체 선택" box; unchecking single items does
                ' not update that box.
                Dim toggleAll =
                    Sub(sender As Object, e As EventArgs)
                        For i As Integer = 0 To worksList.Items.Count - 1
                            worksList.SetItemChecked(i, allCheck.Checked)
                        Next
                    End Sub

                AddHandler allCheck.CheckedChanged, toggleAll

            End If

            dialog.Controls.Add(New Label() With {.Text = If(getsSlope,
                    "선택한 경사·위치·방향에 맞춰 계획고·토적표를 산출근거 상단에 통합합니다.",
                    "선택한 공종을 각각의 시트로 구성하여 한 파일로 만듭니다."),
                                   .Left = margin, .Top = 290, .Width = 590, .Height = 45})

            Dim btnOK As New Button With {.Text = "수량산출서 만들기", .Left = 330, .Top = 480, .Width = 180}
            Dim btnCancel As New Button With {.Text = "취소", .Left = 520, .Top = 480, .Width = 90, .DialogResult = DialogResult.Cancel}

            dialog.Controls.AddRange(New Control() {btnOK, btnCancel})
            dialog.CancelButton = btnCancel

            ' The OK button has no DialogResult of its own, so an empty checklist shows a message
            ' and keeps the dialog open. Slope mode skips the check because its three lists always
            ' have a selection.
            Dim confirm =
                Sub(sender As Object, e As EventArgs)
                    If Not getsSlope AndAlso worksList.CheckedItems.Count = 0 Then
                        MessageBox.Show("생성할 공종을 선택해 주세요.")
                        Exit Sub
                    End If
                    dialog.DialogResult = DialogResult.OK
                End Sub

            AddHandler btnOK.Click, confirm

            QuantityDialogLayout.Prepare(dialog, app.Hwnd)
            ' Cancel or closing the window returns Nothing, which Run treats as a silent stop.
            If dialog.ShowDialog <> DialogResult.OK Then
                Return Nothing
            End If

            Dim result As New Choice

            If getsSlope Then
                ' Valid because the slope items were added in the same order as entries.
                Dim entry As QuantityTemplateWorkflow.Entry = entries(slopeList.SelectedIndex)
                Dim sheets As New List(Of String) From {
                    RoadSheet(entry, CStr(locationList.SelectedItem), CStr(directionList.SelectedItem))}
                ' With the box checked, Single throws unless exactly one sheet name starts with
                ' "둑마루"; that sheet goes after the road sheet.
                Dim crestSheet = If(crestCheckBox.Checked, _
                    entry.Sheets.Single(Function(n) n.StartsWith("둑마루")), Nothing)
                If crestSheet IsNot Nothing Then sheets.Add(crestSheet)

                result.Requests.Add(New Request With {.Entry = entry, .Sheets = sheets})
            ElseIf getsMultipleEntries Then
                ' CheckedIndices follow list order, which matches entries, so each index selects
                ' its entry; every sheet of that entry is included.
                For Each index As Integer In worksList.CheckedIndices
                    result.Requests.Add(
                        New Request With {
                            .Entry = entries(index),
                            .Sheets = entries(index).Sheets.ToList
                        })
                Next
            Else
                ' One request for the single entry, whose sheets are the checked names in list
                ' order.
                result.Requests.Add(
                    New Request With {
                        .Entry = entries.Single,
                        .Sheets = worksList.CheckedItems.Cast(Of String).ToList
                    })
            End If

            Return result
        End Using

    End Function

    ''' <summary>부대공 수량산출서를 생성할 파일과 선택 조합을 정하고 생성한다.</summary>
    Friend Shared Sub Run(app As Excel.Application, facility As String)

        Try
            ' "공통부대공" keeps only the entry with Id "e016"; other facilities keep every entry for
            ' that facility.
            Dim entries = AdditionalQuantityWorkflow.ReadCatalog.Where(
                    Function(e) e.Facility = facility AndAlso
                                (facility <> "공통부대공" OrElse e.Id = "e016")).ToList
            Dim source As Excel.Workbook = app.ActiveWorkbook

            Dim selected = SelectOptions(app, facility, entries, source)
            If selected Is Nothing Then Return

            Dim names As New List(Of String)
            ' A single request gets a save dialog with a suggested name; several requests get a
            ' folder and generated names.
            If selected.Requests.Count = 1 Then
                Dim target = selected.Requests(0)
                ' For "부체도로공" with Size "1:2" and first sheet "S", this gives
                ' "부체도로공_1대2_S_산출근거.xlsx"; otherwise the entry's Form is used.
                Dim baseName As String = $"{facility}_" &
                        If(facility = "부체도로공", $"{target.Entry.Size.Replace(":", "대")}_{target.Sheets(0)}",
                        If(facility = "축제공", "토공규준틀", target.Entry.Form)) & "_산출근거.xlsx"
                ' For these three facilities the name built above is replaced by the fixed form
                ' "{facility}_수량산출서.xlsx".
                If facility = "축제공" OrElse facility = "부대공" OrElse facility = "공통부대공" Then
                    baseName = $"{facility}_수량산출서.xlsx"
                End If
                ' Only entry "e005" with the "자연석헐기" sheet selected is saved as xlsm.
                ' ChangeExtension swaps the trailing extension of the suggested name to match.
                Dim extension As String =
                    If(target.Entry.Id = "e005" AndAlso target.Sheets.Contains("자연석헐기"), "xlsm", "xlsx")
                baseName = System.IO.Path.ChangeExtension(baseName, extension)
                Using saveFile As New SaveFileDialog With {
                    .Filter = $"Excel 수량산출서 (*.{extension})|*.{extension}",
                    .DefaultExt = extension,
                    .AddExtension = True,
                    .OverwritePrompt = True,
                    .FileName = baseName}
                    If saveFile.ShowDialog <> DialogResult.OK Then Exit Sub
                    names.Add(saveFile.FileName)
                End Using
            Else
                Using choosePath As New FolderBrowserDialog With {
                    .Description = "선택한 공종별 수량산출서를 저장할 폴더",
                    .ShowNewFolderButton = True}
                    If choosePath.ShowDialog <> DialogResult.OK Then Exit Sub
                    For Each target In selected.Requests
                        Dim baseName As String = $"{facility}_{target.Entry.Form}_산출근거"
                        Dim destination As String = System.IO.Path.Combine(choosePath.SelectedPath, baseName & ".xlsx")
                        ' The first clash yields "{baseName}_2.xlsx", then _3 and so on, until the
                        ' path exists neither on disk nor as the full name of a workbook open in
                        ' Excel, compared case-insensitively.
                        Dim version As Integer = 2
                        While System.IO.File.Exists(destination) OrElse
                              app.Workbooks.Cast(Of Excel.Workbook).Any(
                                  Function(b) String.Equals(b.FullName, destination, StringComparison.OrdinalIgnoreCase))
                            destination = System.IO.Path.Combine(
                                    choosePath.SelectedPath, $"{baseName}_{version}.xlsx")
                            version += 1
                        End While
                        names.Add(destination)
                    Next
                End Using
            End If

            ' names holds one path per request in the same order, so names(i) belongs to
            ' Requests(i).
            For i As Integer = 0 To selected.Requests.Count - 1
                Dim target = selected.Requests(i)
                AdditionalQuantityWorkflow.CreateWorkbook(
                        app, target.Entry, names(i), target.Sheets)
            Next

        Catch ex As Exception
            ' Errors from the Single lookups, the dialogs or CreateWorkbook all end here;
            ' workbooks created before a failure stay as they are.
            MessageBox.Show(ex.Message, facility & " 수량산출서",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub

End Class
