' Builds the quantity-calculation layout from resources embedded in the assembly.
' ReadReadyTemplate returns a template workbook's bytes only after their SHA-256 matches the hash
' listed in an embedded manifest. Apply reads a per-template XML contract and opens a temporary
' read-only frame workbook that serves only as a source of cell formats. For each listed sheet it
' inserts rows so that every output gets a three-row block, then writes headers, labels, formulas
' pointing at the moved old results, borders, page setup and page breaks. MappedAddress turns
' pre-insertion addresses into post-insertion ones inside Apply, and Apply returns the same
' insertion maps so callers can do that mapping too.
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Has only shared members and keeps no state between calls; the temporary frame file exists only
''' for the length of one Apply call.
''' </summary>
Friend NotInheritable Class AdditionalIntegratedLayout

    ''' <summary>
    ''' 양식 워크북 bytes 를 읽고 SHA-256 무결성을 검증한다.
    ''' </summary>
    Friend Shared Function ReadReadyTemplate(entry As QuantityTemplateWorkflow.Entry) As Byte()
        Dim assembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        ' The resource name comes from the entry id. Id "e005" is loaded as a macro-enabled .xlsm
        ' and every other id as .xlsx.
        Using resourceStream As Stream = assembly.GetManifestResourceStream(
            "AdditionalIntegrated." & entry.Id & If(entry.Id = "e005", ".xlsm", ".xlsx"))
            If resourceStream Is Nothing Then
                Throw New InvalidOperationException("통합 수량산출서 양식이 없습니다.")
            End If

            Using memoryStream As New MemoryStream()
                ' Buffers the whole template in memory, so the bytes that are hashed are the same
                ' bytes that are returned.
                resourceStream.CopyTo(memoryStream)
                Dim templateBytes As Byte() = memoryStream.ToArray()

                Dim expectedHash As String
                Using manifestStream As Stream = assembly.GetManifestResourceStream("AdditionalIntegratedHashes.xml")
                    ' Single throws unless the manifest has exactly one template element for the
                    ' id.
                    expectedHash = CStr(XDocument.Load(manifestStream).Root _
                        .Elements("template") _
                        .Single(Function(t) CStr(t.Attribute("id")) = entry.Id) _
                        .Attribute("sha256"))
                End Using

                Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
                    ' Produces lowercase hex with no separators; for example bytes AB 01 give
                    ' "AB-01" and then "ab01". The comparison is exact, so hashes in the manifest
                    ' must be written in that form.
                    Dim actualHash As String = BitConverter.ToString(sha.ComputeHash(templateBytes)) _
                        .Replace("-", "").ToLowerInvariant()
                    If actualHash <> expectedHash Then
                        Throw New InvalidOperationException("통합 양식의 무결성을 확인할 수 없습니다.")
                    End If
                End Using

                Return templateBytes
            End Using
        End Using
    End Function

    ''' <summary>
    ''' 원본 셀 주소를 삽입 매핑에 따라 목적지 주소로 바꾼다.
    ''' </summary>
    Friend Shared Function MappedAddress(address As String, inserts As SortedDictionary(Of Integer, Integer)) As String
        ' Only uppercase column letters followed by row digits match. Addresses such as "$A$5",
        ' "a5", "Sheet1!A5" or ranges are returned unchanged.
        Dim match As Match = Regex.Match(address, "^([A-Z]+)([0-9]+)$")
        If Not match.Success Then
            Return address
        End If

        Dim originalRow As Integer = Integer.Parse(match.Groups(2).Value)
        ' Adds the sizes of all insertions whose anchor lies strictly above the row. With inserts
        ' {10:5, 20:2}, "C15" becomes "C20" and "C25" becomes "C32". "C10" stays "C10", because
        ' the anchor row itself does not move.
        Return match.Groups(1).Value & (originalRow + inserts _
            .Where(Function(p) p.Key < originalRow) _
            .Sum(Function(p) p.Value)).ToString()
    End Function

    ''' <summary>
    ''' 기존 수량산출 역할 구역을 중앙 양식으로 이전한다. 산출 행이 늘어나며
    ''' 생기는 그리기 개체 겹침은 삽입 확장과 역순 MOVE 로 방지한다.
    ''' </summary>
    Friend Shared Function Apply(book As Excel.Workbook, entry As QuantityTemplateWorkflow.Entry) _
        As Dictionary(Of String, SortedDictionary(Of Integer, Integer))

        ' Keyed by target sheet name with ordinal comparison, and filled only for sheets that
        ' exist in the workbook.
        Dim layoutMap As Dictionary(Of String, SortedDictionary(Of Integer, Integer)) _
            = New Dictionary(Of String, SortedDictionary(Of Integer, Integer))(StringComparer.Ordinal)
        Dim templateInfo As XElement

        Using contract As Stream = Reflection.Assembly.GetExecutingAssembly() _
            .GetManifestResourceStream("AdditionalIntegratedLayout.xml")
            ' Single requires exactly one contract entry per template id.
            templateInfo = XDocument.Load(contract).Root.Elements("template") _
                .Single(Function(t) CStr(t.Attribute("id")) = entry.Id)
        End Using

        ' A GUID in the file name keeps separate calls from sharing a temp file. The Finally block
        ' deletes it.
        Dim frameworkPath As String = Path.Combine(Path.GetTempPath(), "WSFrame_" & Guid.NewGuid().ToString("N") & ".xlsx")
        Using frameworkStream As Stream = Reflection.Assembly.GetExecutingAssembly() _
            .GetManifestResourceStream("AdditionalIntegratedFrame.xlsx")
            Using fileStream As FileStream = File.Create(frameworkPath)
                frameworkStream.CopyTo(fileStream)
            End Using
        End Using

        Dim framework As Excel.Workbook = Nothing
        Try
            ' Opened read-only with link updates off, because the frame is only copied from and is
            ' never saved.
            framework = book.Application.Workbooks.Open(frameworkPath,
                                                        0,
                                                        True,
                                                        Missing.Value,
                                                        Missing.Value,
                                                        Missing.Value,
                                                        Missing.Value,
                                                        Missing.Value,
                                                        Missing.Value,
                                                        Missing.Value,
                                                        Missing.Value,
                                                        Missing.Value,
                                                        Missing.Value,
                                                        Missing.Value,
                                                        Missing.Value)
            ' The frame's first sheet holds the format samples: A6 for the title, A2:A4 for an
            ' output label block, and row 1 columns 1 to 3 for the headers.
            Dim source As Excel.Worksheet = CType(framework.Worksheets(1), Excel.Worksheet)

            For Each sheetInfo As XElement In templateInfo.Elements("sheet")
                ' Contract sheets are matched to workbook sheets by exact name. A sheet that is
                ' missing is skipped and gets no entry in the returned map.
                Dim target As Excel.Worksheet = book.Worksheets.Cast(Of Excel.Worksheet)() _
                    .SingleOrDefault(Function(s) s.Name = CStr(sheetInfo.Attribute("name")))
                If target Is Nothing Then
                    Continue For
                End If

                ' Rows 5 through this count are hidden below, and the first work row is the row
                ' after it.
                Dim frameworkRowCount As Integer = CInt(sheetInfo.Attribute("shift"))
                Dim quantityColumn As Integer = CInt(sheetInfo.Attribute("q"))
                Dim outputs As List(Of XElement) = sheetInfo.Elements("output").ToList()
                Dim insertMap As SortedDictionary(Of Integer, Integer) = New SortedDictionary(Of Integer, Integer)()

                For Each anchorGroup As IGrouping(Of Integer, XElement) In outputs.GroupBy(Function(o) CInt(o.Attribute("anchor")))
                    ' An anchor with n outputs needs 3n rows, and the anchor row is the first of
                    ' them, so 3n−1 rows are inserted. For example, two outputs at anchor 12
                    ' insert rows 13 to 17, giving the block 12 to 17.
                    insertMap.Add(anchorGroup.Key, 3 * anchorGroup.Count() - 1)
                Next
                ' Add throws if the contract lists the same sheet twice.
                layoutMap.Add(target.Name, insertMap)

                Dim preservedShapes As List(Of Object()) = New List(Of Object())()
                ' Records each shape's size and sets it to move without resizing, so inserted rows
                ' push shapes down instead of stretching them.
                For Each shape As Excel.Shape In target.Shapes
                    preservedShapes.Add(New Object() {shape, shape.Width, shape.Height})
                    shape.Placement = Excel.XlPlacement.xlMove
                Next

                ' Inserts from the lowest anchor upward, so each insertion still uses the original
                ' row numbers of the anchors above it. For anchors {10:5, 20:2}, rows 21:22 are
                ' inserted first and then rows 11:15.
                For Each insertInfo As KeyValuePair(Of Integer, Integer) In insertMap.Reverse()
                    target.Rows((insertInfo.Key + 1).ToString() & ":" & (insertInfo.Key + insertInfo.Value).ToString()) _
                        .Insert()
                Next

                ' Writes back the sizes recorded before insertion, so every shape keeps its
                ' original width and height.
                For Each shapeInfo As Object() In preservedShapes
                    Dim shape As Excel.Shape = CType(shapeInfo(0), Excel.Shape)
                    shape.Width = CSng(shapeInfo(1))
                    shape.Height = CSng(shapeInfo(2))
                Next

                ' "end" is an original row number, mapped through column A; with inserts {10:5,
                ' 20:2}, an end of 30 becomes 37.
                Dim regionEndNumber As Integer = Integer.Parse(Regex.Match(MappedAddress("A" & CStr(sheetInfo.Attribute("end")),
                                                                                          insertMap), "[0-9]+$").Value)
                Dim firstWorkRow As Integer = frameworkRowCount + 1
                ' The region runs from A1 to the mapped end row in the quantity column. It later
                ' becomes the print area, and its width sets the page orientation.
                Dim regionRange As Excel.Range = target.Range(target.Cells(1, 1), target.Cells(regionEndNumber, quantityColumn))

                target.Columns(1).ColumnWidth = 18
                target.Columns(quantityColumn).ColumnWidth = 18
                ' Row 4, the header row, stays visible between the two hidden spans.
                target.Rows("2:3").Hidden = True
                target.Rows("5:" & frameworkRowCount.ToString()).Hidden = True
                If sheetInfo.Attribute("hideThrough") IsNot Nothing Then
                    Dim hideThrough As Integer = CInt(sheetInfo.Attribute("hideThrough"))
                    ' hideThrough is used as written and is not passed through MappedAddress.
                    target.Rows(firstWorkRow.ToString() & ":" & hideThrough.ToString()).Hidden = True
                End If

                ' Only the formats of A6 are pasted. The title text is written after the merge
                ' across to the quantity column.
                source.Range("A6").Copy()
                target.Range("A1").PasteSpecial(Excel.XlPasteType.xlPasteFormats, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                target.Range(target.Cells(1, 1), target.Cells(1, quantityColumn)).Merge()
                target.Range("A1").Value2 = entry.Facility & " 수량산출근거 · " & target.Name
                target.Rows(1).RowHeight = 32

                For Each columnNameIndex As Integer In {1, 2, quantityColumn}
                    ' Column 1 takes the format of frame cell A1, the quantity column takes C1,
                    ' and column 2 takes B1; with quantityColumn 6 the pairs are 1→1, 2→2 and 6→3.
                    source.Cells(1, If(columnNameIndex = 1, 1, If(columnNameIndex = quantityColumn, 3, 2))).Copy()
                    target.Cells(4, columnNameIndex).PasteSpecial(Excel.XlPasteType.xlPasteFormats, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                Next

                ' The basis header spans every column between the first column and the quantity
                ' column.
                target.Range(target.Cells(4, 2), target.Cells(4, quantityColumn - 1)).Merge()
                target.Cells(4, 1).Value2 = "공 종"
                target.Cells(4, 2).Value2 = "산 출 근 거"
                target.Cells(4, quantityColumn).Value2 = "수 량"
                target.Rows(4).RowHeight = 26

                For Each anchorGroup As IGrouping(Of Integer, XElement) In
                    outputs.GroupBy(Function(o) CInt(o.Attribute("anchor")))

                    ' Anchor rows move only by insertions above them, so this is where the group's
                    ' first block starts.
                    Dim firstAnchorRow As Integer = Integer.Parse(
                        Regex.Match(MappedAddress("A" & CStr(anchorGroup.Key), insertMap), "[0-9]+$").Value)
                    Dim rowOffset As Integer = 0

                    For Each output As XElement In anchorGroup
                        ' Output k of the group occupies rows firstAnchorRow+3k to
                        ' firstAnchorRow+3k+2.
                        Dim outputFirstRow As Integer = firstAnchorRow + rowOffset
                        Dim sourceAddress As String = MappedAddress(CStr(output.Attribute("source")), insertMap)
                        Dim outputRange As Excel.Range = target.Range(target.Cells(outputFirstRow, 1), target.Cells(outputFirstRow + 2, 1))

                        source.Range("A2:A4").Copy()
                        outputRange.PasteSpecial(Excel.XlPasteType.xlPasteFormats, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                        ' The pasted sample formats may carry a merge, which is removed so the
                        ' three lines can hold index and label, spec, and unit in parentheses.
                        outputRange.UnMerge()
                        target.Cells(outputFirstRow, 1).Value2 = CStr(output.Attribute("index")) & ". " & CStr(output.Attribute("label"))
                        target.Cells(outputFirstRow + 1, 1).Value2 = CStr(output.Attribute("spec"))
                        target.Cells(outputFirstRow + 2, 1).Value2 = "(" & CStr(output.Attribute("unit")) & ")"
                        outputRange.WrapText = True
                        ' The first line keeps its current height if that is taller than 30.
                        target.Rows(outputFirstRow).RowHeight = Math.Max(CDbl(target.Rows(outputFirstRow).RowHeight), 30)
                        target.Rows(outputFirstRow + 1).RowHeight = 22
                        target.Rows(outputFirstRow + 2).RowHeight = 18

                        Dim formulaRange As Excel.Range = target.Range(target.Cells(outputFirstRow, quantityColumn),
                                                                       target.Cells(outputFirstRow + 2, quantityColumn))
                        formulaRange.Merge()
                        ' The old result moved down with the rows inserted above it.
                        Dim resultAddress As String = MappedAddress(CStr(output.Attribute("oldresult")), insertMap)
                        ' With inserts {10:5}, an old result of "F15" yields "=F20", and the
                        ' number format is taken from that moved cell. Absolute forms such as
                        ' "$F$15" pass through MappedAddress unchanged.
                        formulaRange.Formula = "=" & resultAddress
                        formulaRange.NumberFormat = target.Range(resultAddress).NumberFormat
                        formulaRange.Font.Name = "맑은 고딕"
                        formulaRange.Font.Size = 10
                        formulaRange.Font.Bold = False
                        formulaRange.HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                        formulaRange.VerticalAlignment = Excel.XlVAlign.xlVAlignBottom
                        formulaRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous

                        rowOffset += 3
                    Next
                Next

                For Each sideColumn As Integer In {1, quantityColumn}
                    ' Draws medium black left and right edges on column 1 and on the quantity
                    ' column, from the header row to the region end.
                    Dim sideRange As Excel.Range = target.Range(target.Cells(4, sideColumn), target.Cells(regionEndNumber, sideColumn))
                    For Each borderIndex As Excel.XlBordersIndex In {Excel.XlBordersIndex.xlEdgeLeft, Excel.XlBordersIndex.xlEdgeRight}
                        sideRange.Borders(borderIndex).LineStyle = Excel.XlLineStyle.xlContinuous
                        sideRange.Borders(borderIndex).Weight = Excel.XlBorderWeight.xlMedium
                        sideRange.Borders(borderIndex).Color = 0
                    Next
                Next

                target.PageSetup.PrintArea = regionRange.Address()
                ' Repeats the title and header rows, 1 to 4, on every printed page.
                target.PageSetup.PrintTitleRows = "$1:$4"
                ' Range width is measured in points; a region wider than 720 points prints
                ' landscape.
                target.PageSetup.Orientation = If(CDbl(regionRange.Width) > 720,
                                                  Excel.XlPageOrientation.xlLandscape,
                                                  Excel.XlPageOrientation.xlPortrait)
                ' Zoom must be False for the FitTo settings to apply. The page is forced to one
                ' page wide, and FitToPagesTall False lets it run over as many pages as needed.
                target.PageSetup.Zoom = False
                target.PageSetup.FitToPagesWide = 1
                target.PageSetup.FitToPagesTall = False
                target.PageSetup.LeftMargin = 18
                target.PageSetup.RightMargin = 18
                target.PageSetup.TopMargin = 24
                target.PageSetup.BottomMargin = 24
                ' The footer shows the page number out of the total page count.
                target.PageSetup.CenterFooter = "&P / &N"

                ' The window settings below act on the active sheet, so the book and the sheet are
                ' activated first. The casts pick the Activate method rather than the same-named
                ' event.
                CType(book, Excel._Workbook).Activate()
                CType(target, Excel._Worksheet).Activate()
                book.Application.ActiveWindow.DisplayGridlines = False
                ' Clears any existing freeze before setting the split, so that exactly rows 1 to 4
                ' stay frozen.
                book.Application.ActiveWindow.FreezePanes = False
                book.Application.ActiveWindow.SplitRow = 4
                book.Application.ActiveWindow.FreezePanes = True
                book.Application.ActiveWindow.ScrollRow = 1

                ' Break positions are read after page setup, because automatic breaks depend on
                ' the print area, margins and fit settings.
                Dim regionPageBreakRows As List(Of Integer) = target.HPageBreaks _
                    .Cast(Of Excel.HPageBreak)() _
                    .Select(Function(b) b.Location.Row) _
                    .ToList()
                For Each anchorGroup As IGrouping(Of Integer, XElement) In
                    outputs.GroupBy(Function(o) CInt(o.Attribute("anchor")))

                    Dim firstAnchorRow As Integer = Integer.Parse(
                        Regex.Match(MappedAddress("A" & CStr(anchorGroup.Key), insertMap), "[0-9]+$").Value)

                    For outputIndex As Integer = 0 To anchorGroup.Count() - 1
                        Dim pageBreakRow As Integer = firstAnchorRow + 3 * outputIndex
                        ' A break on the second or third row of a block would split it, so a
                        ' manual break is placed at the block's first row. For example, a block at
                        ' row 40 with a break at row 41 gets a break at row 40.
                        If regionPageBreakRows.Any(Function(b) b > pageBreakRow AndAlso b <= pageBreakRow + 2) Then
                            target.HPageBreaks.Add(target.Cells(pageBreakRow, 1))
                            ' The new break moves the automatic breaks below it.
                            regionPageBreakRows = target.HPageBreaks.Cast(Of Excel.HPageBreak)().Select(Function(b) b.Location.Row).ToList()
                        End If
                    Next
                Next
            Next

        Finally
            If framework IsNot Nothing Then
                ' Closes the frame without saving. The Finally block also runs when any step above
                ' throws, so the temp file is removed in that case as well.
                framework.Close(False)
            End If
            If IO.File.Exists(frameworkPath) Then
                File.Delete(frameworkPath)
            End If
        End Try

        ' Each key is a processed sheet name, and its value maps each original anchor row to the
        ' number of rows inserted below it.
        Return layoutMap
    End Function

End Class
