' Prepares the visible worksheets of a workbook for printing, skipping one sheet with a fixed
' name. For each sheet, FormatSheet reads the single-area print area and looks in the first five
' rows for a header cell. When that header sits in row 2, the sheet is treated as a standard
' table: stray pictures are stacked under it, empty rows and columns are shrunk, the frames are
' redrawn, and CleanDetailBordersAndText trims inner borders and grows rows to fit their text.
' FormatSheet then rewrites the page setup and calls ConstrainPrintWidth for the zoom. Last, it
' adds horizontal page breaks that try not to split shapes, vertical merges or numbered sections.
Imports System.Drawing
Imports Excel = Microsoft.Office.Interop.Excel

Friend NotInheritable Class QuantityPrintLayout

    Friend Shared Sub Apply(book As Excel.Workbook)
        ' ActiveSheet can be a chart sheet, and TryCast then gives Nothing, so no sheet is
        ' reactivated at the end.
        Dim activeTarget = TryCast(book.ActiveSheet, Excel.Worksheet)
        Try
            For Each sheet As Excel.Worksheet In book.Worksheets
                ' Hidden and very-hidden sheets are skipped, and so is the sheet whose name
                ' matches the literal exactly.
                If sheet.Name <> "입력승계 확인" AndAlso sheet.Visible = Excel.XlSheetVisibility.xlSheetVisible Then FormatSheet(sheet, book)
            Next
        Finally
            ' FormatSheet and ConstrainPrintWidth activate each sheet they format, so the starting
            ' sheet is restored here even when formatting throws; the exception still propagates.
            If Not activeTarget Is Nothing Then activeTarget.Activate()
        End Try
    End Sub

    ''' <summary>
    ''' Draws a thin continuous black line (color 0) on one edge of the range; every frame and
    ''' separator in this class goes through here.
    ''' </summary>
    Private Shared Sub Rule(area As Excel.Range, edge As Excel.XlBordersIndex)
        Dim border = area.Borders(edge)
        border.LineStyle = Excel.XlLineStyle.xlContinuous
        border.Weight = Excel.XlBorderWeight.xlThin
        border.Color = 0
    End Sub

    Private Shared Sub FormatSheet(sheet As Excel.Worksheet, book As Excel.Workbook)
        Trace.WriteLine("Print start " & sheet.Name)
        Dim setup = sheet.PageSetup
        Dim area = setup.PrintArea
        ' Sheets without a print area are left untouched.
        If String.IsNullOrWhiteSpace(area) Then Return
        Dim used As Excel.Range = sheet.Range(area)
        If used.Areas.Count <> 1 Then Return
        ' These are the absolute last row and column of the print area, not counts: a print area
        ' of B3:F20 gives rowCount 20 and colCount 6, and all later ranges start from A1.
        Dim rowCount = used.Row + used.Rows.Count - 1, colCount = used.Column + used.Columns.Count - 1
        If rowCount > 5000 OrElse colCount > 200 Then Return
        Dim sheetRange = sheet.Range(sheet.Cells(1, 1), sheet.Cells(rowCount, colCount))
        ' Formula on a multi-cell range returns a 1-based two-dimensional array indexed (row,
        ' column). A single cell gives a scalar, so TryCast yields Nothing and the sheet is
        ' skipped.
        Dim values = TryCast(sheetRange.Formula, Object(,))
        If values Is Nothing Then Return
        Dim quantityColumn = 0, headerRow = 0
        ' Searches rows 1 to 5 and columns from B rightward in row-major order; the first cell
        ' whose text minus spaces equals the literal is used.
        For row = 1 To Math.Min(5, rowCount)
            For col = 2 To colCount
                If Convert.ToString(values(row, col)).Replace(" ", "") = "수량" Then quantityColumn = col : headerRow = row : Exit For
            Next
            If quantityColumn > 0 Then Exit For
        Next
        ' The standard layout needs the header in row 2, because rows 1 and 2 are later repeated
        ' as print titles and body work starts at row 3.
        Dim standard = quantityColumn > 0 AndAlso headerRow = 2
        Dim pageBreaks = sheet.DisplayPageBreaks
        ' Page-break display is switched off while the sheet is changed and restored at the end;
        ' no return follows this point.
        sheet.DisplayPageBreaks = False
        If standard Then
            ' shapesEnd is the row under the lowest stacked picture, or the last row before any
            ' picture is moved.
            Dim shapesEnd = rowCount
            For Each shp As Excel.Shape In sheet.Shapes
                Dim shapeType = CInt(CallByName(shp, "Type", CallType.Get))
                ' Shapes of type 13 or 11 that start inside the rows but reach past the last
                ' column are moved under the table. Each is scaled to fit columns B up to the
                ' header column, with 5 points of inset on each side, and is never enlarged. For
                ' example, 300 points of room and a 450-point-wide shape give a scale of 0.667.
                If (shapeType = 13 OrElse shapeType = 11) AndAlso shp.TopLeftCell.Row <= rowCount AndAlso shp.BottomRightCell.Column > colCount Then
                    Dim left = CDbl(sheet.Cells(1, 2).Left) + 5, width = CDbl(sheet.Range(sheet.Cells(1, 2), sheet.Cells(1, quantityColumn - 1)).Width) - 10
                    Dim scale = Math.Min(1, width / shp.Width), oldWidth = shp.Width, oldHeight = shp.Height
                    ' With the aspect lock off, width and height are set separately; both still
                    ' get the same factor, so the proportions are kept.
                    CallByName(shp, "LockAspectRatio", CallType.Let, 0)
                    shp.Width = oldWidth * scale
                    shp.Height = oldHeight * scale
                    shp.Left = left
                    ' Each moved shape goes three rows below the current stack end, and shapesEnd
                    ' then follows its bottom, so the shapes stack downward in the order they are
                    ' enumerated.
                    shp.Top = CDbl(sheet.Cells(shapesEnd + 3, 2).Top)
                    shapesEnd = shp.BottomRightCell.Row + 1
                ElseIf (shapeType = 13 OrElse shapeType = 11) AndAlso shp.TopLeftCell.Row <= rowCount AndAlso shp.TopLeftCell.Column <= colCount AndAlso shp.BottomRightCell.Row >= rowCount Then
                    shapesEnd = Math.Max(shapesEnd, shp.BottomRightCell.Row + 1)
                End If
            Next
            ' The working range and the formula array grow to cover the stacked pictures, so the
            ' later passes include those rows.
            If shapesEnd > rowCount Then
                rowCount = shapesEnd
                sheetRange = sheet.Range(sheet.Cells(1, 1), sheet.Cells(rowCount, colCount))
                values = sheetRange.Formula
            End If
        End If

        ' The arrays are sized rowCount+1 and colCount+1 so that sheet row and column numbers
        ' index them directly; index 0 is unused.
        Dim printedRows As Boolean() = New Boolean(rowCount) {}, printedColumns As Boolean() = New Boolean(colCount) {}
        ' The XML Spreadsheet export gives merge spans and cell style IDs in a single read; ss is
        ' its namespace.
        Dim grid = XDocument.Parse(CStr(sheetRange.Value(Excel.XlRangeValueDataType.xlRangeValueXMLSpreadsheet))), ss = CType("urn:schemas-microsoft-com:office:spreadsheet", XNamespace)
        Trace.WriteLine("Print XML " & sheet.Name)
        Dim merges As New Dictionary(Of String, Tuple(Of Integer, Integer))
        Dim gridRow = 0
        For Each rowElement In grid.Descendants(ss + "Row")
            ' A Row element with an Index attribute jumps to that row, which is how empty rows are
            ' skipped; otherwise the row follows the previous one.
            gridRow = If(rowElement.Attribute(ss + "Index") Is Nothing, gridRow + 1, CInt(rowElement.Attribute(ss + "Index")))
            Dim gridColumn = 0
            For Each cell In rowElement.Elements(ss + "Cell")
                gridColumn = If(cell.Attribute(ss + "Index") Is Nothing, gridColumn + 1, CInt(cell.Attribute(ss + "Index")))
                Dim down = If(cell.Attribute(ss + "MergeDown") Is Nothing, 0, CInt(cell.Attribute(ss + "MergeDown")))
                Dim across = If(cell.Attribute(ss + "MergeAcross") Is Nothing, 0, CInt(cell.Attribute(ss + "MergeAcross")))
                ' Keyed "row,column" at the merge's top-left cell, the value holds (rows down,
                ' columns across) beyond that cell.
                If down > 0 OrElse across > 0 Then merges($"{gridRow},{gridColumn}") = Tuple.Create(down, across)
                ' Cells covered by a merge are absent from the XML, so the position moves past
                ' them: a cell at column 2 with MergeAcross 2 puts the next unindexed cell at
                ' column 5.
                gridColumn += across
            Next
        Next
        ' dataEnd starts at the header row (or row 1) and grows to the last row that holds content
        ' or a marked block.
        Dim dataEnd = If(standard, headerRow, 1), dataRanges As New List(Of Tuple(Of Integer, Integer))
        For row = 1 To rowCount
            For col = 1 To colCount
                If Not String.IsNullOrEmpty(Convert.ToString(values(row, col))) Then
                    printedRows(row) = True : printedColumns(col) = True : dataEnd = Math.Max(dataEnd, row)
                    Dim merge As Tuple(Of Integer, Integer) = Nothing
                    If Not merges.TryGetValue($"{row},{col}", merge) Then merge = Tuple.Create(0, 0)
                    dataEnd = Math.Max(dataEnd, Math.Min(rowCount, row + merge.Item1))
                    ' Below row 2, and in standard sheets only strictly between column A and the
                    ' header column, a non-empty cell marks its whole merged block as printed;
                    ' elsewhere only its own row and column are marked.
                    If row > 2 AndAlso (Not standard OrElse (col > 1 AndAlso col < quantityColumn)) Then
                        For panelRow = row To Math.Min(rowCount, row + merge.Item1) : printedRows(panelRow) = True : Next
                        For panelColumn = col To Math.Min(colCount, col + merge.Item2) : printedColumns(panelColumn) = True : Next
                    End If
                End If
            Next
        Next
        Trace.WriteLine("Print values " & sheet.Name)
        ' Custom XML parts are read late-bound; only the two namespace URIs tested below are used.
        Dim xmlParts = CallByName(book, "CustomXMLParts", CallType.Get)
        For Each xmlPart In xmlParts
            Dim xmlId As String = CStr(CallByName(xmlPart, "NamespaceURI", CallType.Get))
            If xmlId <> "urn:telravik:additional-input-baseline:1" AndAlso xmlId <> "urn:telravik:weir-input-baseline:1" Then Continue For
            ' Children with input="1" under a sheet element named after this sheet carry an A1
            ' reference in attribute a; their cells count as printed even when empty.
            For Each element In XDocument.Parse(CStr(CallByName(xmlPart, "XML", CallType.Get))).Descendants().Where(Function(x) x.Name.LocalName = "sheet" AndAlso CStr(x.Attribute("name")) = sheet.Name)
                For Each value In element.Elements().Where(Function(x) CStr(x.Attribute("input")) = "1")
                    Dim currentRef = CStr(value.Attribute("a"))
                    If String.IsNullOrEmpty(currentRef) Then Continue For
                    Dim currentMatch = System.Text.RegularExpressions.Regex.Match(currentRef, "^\$?([A-Z]+)\$?([0-9]+)$")
                    If Not currentMatch.Success Then Continue For
                    Dim row = Integer.Parse(currentMatch.Groups(2).Value), column = 0
                    For Each ch In currentMatch.Groups(1).Value
                        ' Column letters are read in base 26 with A as 1: "AB" gives 1*26+2 = 28.
                        column = column * 26 + AscW(ch) - 64
                    Next
                    ' References beyond the working range are ignored.
                    If row > rowCount OrElse column > colCount Then Continue For
                    Dim merge As Tuple(Of Integer, Integer) = Nothing
                    If Not merges.TryGetValue($"{row},{column}", merge) Then merge = Tuple.Create(0, 0)
                    For panelRow = row To Math.Min(rowCount, row + merge.Item1) : printedRows(panelRow) = True : Next
                    For panelColumn = column To Math.Min(colCount, column + merge.Item2) : printedColumns(panelColumn) = True : Next
                    dataEnd = Math.Max(dataEnd, Math.Min(rowCount, row + merge.Item1))
                Next
            Next
        Next
        ' Every shape inside the range, not just pictures, marks its rows through one row past its
        ' bottom. Its row span is recorded for page breaking, and it is set to move with its cells
        ' so later row-height changes carry it along.
        For Each shp As Excel.Shape In sheet.Shapes
            Dim topLeft = shp.TopLeftCell, bottomRight = shp.BottomRightCell
            If topLeft.Row > rowCount OrElse topLeft.Column > colCount Then Continue For
            For panelRow = topLeft.Row To Math.Min(rowCount, bottomRight.Row + 1) : printedRows(panelRow) = True : Next
            For panelColumn = topLeft.Column To Math.Min(colCount, bottomRight.Column) : printedColumns(panelColumn) = True : Next
            dataEnd = Math.Max(dataEnd, Math.Min(rowCount, bottomRight.Row + 1))
            dataRanges.Add(Tuple.Create(topLeft.Row, Math.Min(rowCount, bottomRight.Row + 1)))
            shp.Placement = Excel.XlPlacement.xlMove
        Next
        ' The merge spans above are already clamped, so this only limits the shape spans to the
        ' working range.
        dataEnd = Math.Min(rowCount, dataEnd)
        Trace.WriteLine("Print protected " & sheet.Name)
        If standard Then
            Dim row = 3
            While row <= dataEnd
                ' Runs of unprinted rows from row 3 to dataEnd are collapsed: the run's first row
                ' is capped at 6 points and the rest at 3, with heights only ever lowered. Borders
                ' in the body columns of the run are removed.
                If printedRows(row) Then row += 1 : Continue While
                Dim last = row
                While last < dataEnd AndAlso Not printedRows(last + 1) : last += 1 : End While
                If last >= row Then
                    For emptyRow = row To last
                        Dim current = CType(sheet.Rows(emptyRow), Excel.Range), maxHeight = If(emptyRow = row, 6.0, 3.0)
                        If CDbl(current.RowHeight) > maxHeight Then current.RowHeight = maxHeight
                    Next
                    sheet.Range(sheet.Cells(row, 2), sheet.Cells(last, quantityColumn - 1)).Borders.LineStyle = Excel.XlLineStyle.xlLineStyleNone
                End If
                row = last + 1
            End While
            ' Unprinted body columns between B and the header column are narrowed to at most 2.5.
            For column = 2 To quantityColumn - 1
                If Not printedColumns(column) Then
                    Dim current = CType(sheet.Columns(column), Excel.Range)
                    If CDbl(current.ColumnWidth) > 2.5 Then current.ColumnWidth = 2.5
                End If
            Next
            ' Three frames run from row 2 to dataEnd: the whole table, column A alone, and the
            ' header column through the last column.
            Dim tableBorder = {sheet.Range(sheet.Cells(2, 1), sheet.Cells(dataEnd, colCount)),
                               sheet.Range(sheet.Cells(2, 1), sheet.Cells(dataEnd, 1)),
                               sheet.Range(sheet.Cells(2, quantityColumn), sheet.Cells(dataEnd, colCount))}
            For Each currentBorder In tableBorder
                Rule(currentBorder, Excel.XlBordersIndex.xlEdgeLeft)
                Rule(currentBorder, Excel.XlBordersIndex.xlEdgeRight)
                Rule(currentBorder, Excel.XlBordersIndex.xlEdgeTop)
                Rule(currentBorder, Excel.XlBordersIndex.xlEdgeBottom)
            Next
            ' A rule under row 2 separates the title rows from the body.
            Rule(sheet.Range(sheet.Cells(2, 1), sheet.Cells(2, colCount)), Excel.XlBordersIndex.xlEdgeBottom)
        End If
        CleanDetailBordersAndText(sheet, grid, ss, values, merges, dataEnd, colCount, quantityColumn, standard)

        ' With PrintCommunication off, the page-setup writes are sent to the printer driver
        ' together; the Finally block restores the previous value. The new print area runs from A1
        ' to dataEnd, so it can shrink to the content or grow over stacked pictures.
        Dim previousPrintCommunication = book.Application.PrintCommunication, printArea = sheet.Range(sheet.Cells(1, 1), sheet.Cells(dataEnd, colCount))
        book.Application.PrintCommunication = False
        Try
            setup.PrintArea = printArea.Address
            Trace.WriteLine("Print compact " & sheet.Name)
            setup.PaperSize = Excel.XlPaperSize.xlPaperA4
            ' Sheets whose names end with the suffix keep their current orientation.
            If Not sheet.Name.EndsWith("_토적표", StringComparison.Ordinal) Then setup.Orientation = Excel.XlPageOrientation.xlPortrait
            setup.LeftMargin = 28
            setup.RightMargin = 28
            setup.TopMargin = 30
            setup.BottomMargin = 30
            setup.HeaderMargin = 10
            setup.FooterMargin = 12
            setup.CenterHorizontally = True
            setup.CenterVertically = False
            setup.PrintGridlines = False
            setup.PrintHeadings = False
            Dim viewportWidth = If(setup.Orientation = Excel.XlPageOrientation.xlLandscape, 785.9, 539.3)
            Dim worksheetWidth = CDbl(sheet.Range(sheet.Cells(1, 1), sheet.Cells(1, colCount)).Width)
            setup.FitToPagesWide = False
            setup.FitToPagesTall = False
            ' Zoom is the page width over the table width, clamped to 10–100: a 1000-point-wide
            ' table in landscape gives floor(78.59) = 78. Fit-to-page is turned off just above so
            ' that Zoom takes effect.
            setup.Zoom = Math.Max(10, Math.Min(100, CInt(Math.Floor(viewportWidth / worksheetWidth * 100))))
            If standard Then setup.PrintTitleRows = "$1:$2"
            ' A page-number/page-count footer is added only when the center footer is blank.
            If String.IsNullOrWhiteSpace(setup.CenterFooter) Then setup.CenterFooter = "&P / &N"
        Finally
            book.Application.PrintCommunication = previousPrintCommunication
        End Try
        ' Manual breaks are cleared before new ones are added. ConstrainPrintWidth then replaces
        ' the zoom set above with its own narrower page widths.
        sheet.ResetAllPageBreaks()
        ConstrainPrintWidth(sheet, colCount)

        Trace.WriteLine("Print setup " & sheet.Name)
        Dim print = CDbl(sheet.Range(sheet.Cells(1, 1), sheet.Cells(1, colCount)).Width)
        Dim horizontal = setup.Orientation = Excel.XlPageOrientation.xlLandscape, _zoom = CDbl(setup.Zoom) / 100
        ' viewport is the printable body height in unscaled sheet points. At 50% zoom in portrait
        ' with title rows 40 points high, it is 690/0.5 − 40 = 1340.
        Dim viewport = ((If(horizontal, 450, 690) / _zoom) - If(standard, CDbl(sheet.Range("1:2").Height), 0))

        ' generatedRanges holds row spans that a page break should avoid cutting through.
        Dim generatedRanges As New List(Of Tuple(Of Integer, Integer))
        ' Shape spans sorted by start and overlapping each other are joined: (5,9) and (8,12)
        ' become (5,12). The raw spans are appended afterwards as well.
        For Each row In dataRanges.OrderBy(Function(x) x.Item1)
            If generatedRanges.Count > 0 AndAlso row.Item1 <= generatedRanges.Last().Item2 Then
                Dim current = generatedRanges.Last()
                generatedRanges(generatedRanges.Count - 1) = Tuple.Create(current.Item1, Math.Max(current.Item2, row.Item2))
            Else
                generatedRanges.Add(row)
            End If
        Next
        generatedRanges.AddRange(dataRanges)
        ' A numbered section starts at each column-A text that begins with digits and a period or
        ' parenthesis, and ends the row before the next one or at dataEnd. Starts at 5 and 12 with
        ' dataEnd 20 give (5,11) and (12,20).
        If standard Then
            Dim substeps As New List(Of Integer)
            For row = 3 To dataEnd
                If System.Text.RegularExpressions.Regex.IsMatch(Convert.ToString(values(row, 1)).Trim(), "^\d+[.)]\s*") Then substeps.Add(row)
            Next
            For index = 0 To substeps.Count - 1
                generatedRanges.Add(Tuple.Create(substeps(index), If(index + 1 < substeps.Count, substeps(index + 1) - 1, dataEnd)))
            Next
        End If
        For Each merge In merges
            Dim parts = merge.Key.Split(","c)
            Dim mergeRow = Integer.Parse(parts(0)), mergeColumn = Integer.Parse(parts(1))
            ' Vertical merges below row 2 within dataEnd that hold content add their row span.
            If mergeRow > 2 AndAlso mergeRow <= dataEnd AndAlso mergeColumn <= colCount AndAlso merge.Value.Item1 > 0 AndAlso Not String.IsNullOrEmpty(Convert.ToString(values(mergeRow, mergeColumn))) Then
                generatedRanges.Add(Tuple.Create(mergeRow, Math.Min(dataEnd, mergeRow + merge.Value.Item1)))
            End If
        Next

        sheet.Activate()
        '가로 페이지 수가 확정되면 페이지 제목과 물리 row 높이를 고려한 세로 범위로 훑어
        '셀 병합 경계가 아닌 row 경계에서만 자른다.
        Dim rowBottom(dataEnd) As Double
        ' rowBottom(r) is the total height of rows 1..r, with rowBottom(0) = 0, so rows a..b
        ' measure rowBottom(b) − rowBottom(a−1).
        For row = 1 To dataEnd : rowBottom(row) = rowBottom(row - 1) + CDbl(sheet.Rows(row).RowHeight) : Next
        ' In standard sheets the bands start at row 3, because rows 1–2 repeat on every page.
        Dim first = If(standard, 3, 1), band = first
        While band <= dataEnd
            Dim next_ = band
            ' next_ becomes the first row that no longer fits in the band.
            While next_ <= dataEnd AndAlso rowBottom(next_) - rowBottom(band - 1) <= viewport : next_ += 1 : End While
            If next_ > dataEnd Then Exit While
            ' A single row taller than the viewport still moves the break forward one row, so the
            ' loop always ends.
            If next_ <= band Then next_ = band + 1
            Dim bodyBreak = next_
            For Each group In generatedRanges
                ' A span that starts strictly inside the band and that the break would cut pulls
                ' the break up to its start; the earliest such start wins.
                If group.Item1 > band AndAlso group.Item1 < next_ AndAlso next_ <= group.Item2 Then
                    bodyBreak = Math.Min(bodyBreak, group.Item1)
                End If
            Next
            ' The earlier break is used only if the page keeps at least 15% of the viewport. With
            ' a viewport of 1000 and rows 3–39 measuring 200 points, a break at row 40 is
            ' accepted; at 120 points the original break stays.
            If rowBottom(bodyBreak - 1) - rowBottom(band - 1) >= viewport * 0.15 Then next_ = bodyBreak
            sheet.HPageBreaks.Add(sheet.Cells(next_, 1))
            ' Each page of a standard sheet ends with a bottom rule on its last row.
            If standard Then Rule(sheet.Range(sheet.Cells(next_ - 1, 1), sheet.Cells(next_ - 1, colCount)), Excel.XlBordersIndex.xlEdgeBottom)
            band = next_
        End While

        sheet.DisplayPageBreaks = pageBreaks
        Trace.WriteLine("Print done " & sheet.Name)
    End Sub

    ''' <summary>
    ''' Sets Zoom from the width of row 1 across columns 1..endCol against fixed page widths of 740
    ''' (landscape) and 500 (portrait), clamped to 10–100: a 1000-point table in portrait gives 50.
    ''' The sheet is activated, and page-break display is turned on while the zoom is written, then
    ''' restored.
    ''' </summary>
    Friend Shared Sub ConstrainPrintWidth(sheet As Excel.Worksheet, endCol As Integer)
        sheet.Activate()
        Dim pageBreaks = sheet.DisplayPageBreaks : sheet.DisplayPageBreaks = True
        Dim setup = sheet.PageSetup
        Dim worksheetWidth = CDbl(sheet.Range(sheet.Cells(1, 1), sheet.Cells(1, endCol)).Width)
        Dim printPageWidth = If(setup.Orientation = Excel.XlPageOrientation.xlLandscape, 740, 500)
        setup.Zoom = Math.Max(10, Math.Min(100, CInt(Math.Floor(printPageWidth / worksheetWidth * 100))))
        sheet.DisplayPageBreaks = pageBreaks
    End Sub

    ''' <summary>
    ''' Standard sheets only, with last = dataEnd and endCol = colCount. Using the XML styles, it
    ''' finds framed rows, strips vertical borders from unframed runs and long thin side borders on
    ''' empty cells, and grows rows to fit wrapped text. It then redraws the row separators and
    ''' outer frames.
    ''' </summary>
    Private Shared Sub CleanDetailBordersAndText(sheet As Excel.Worksheet, grid As XDocument, ss As XNamespace, values As Object(,), merges As Dictionary(Of String, Tuple(Of Integer, Integer)), last As Integer, endCol As Integer, quantityColumn As Integer, standard As Boolean)
        If Not standard Then Return
        ' framedRows is indexed by sheet row up to last.
        Dim styles = grid.Descendants(ss + "Style").ToDictionary(Function(x) CStr(x.Attribute(ss + "ID"))), framedRows(last) As Boolean
        Dim cells As New List(Of Tuple(Of Integer, Integer, XElement)), sideBorderRows As New Dictionary(Of String, List(Of Integer))
        Dim row = 0
        For Each rowElement In grid.Descendants(ss + "Row")
            row = If(rowElement.Attribute(ss + "Index") Is Nothing, row + 1, CInt(rowElement.Attribute(ss + "Index")))
            If row > last Then Exit For
            Dim column = 0, framedCellsInRow = 0
            For Each cell In rowElement.Elements(ss + "Cell")
                column = If(cell.Attribute(ss + "Index") Is Nothing, column + 1, CInt(cell.Attribute(ss + "Index")))
                Dim across = If(cell.Attribute(ss + "MergeAcross") Is Nothing, 0, CInt(cell.Attribute(ss + "MergeAcross")))
                ' Every cell within endCol is kept, with its XML element, for the merge and text
                ' passes below.
                If column <= endCol Then cells.Add(Tuple.Create(row, column, cell))
                Dim style As XElement = Nothing, styleId = CStr(cell.Attribute(ss + "StyleID"))
                If column > 1 AndAlso column < quantityColumn AndAlso styleId IsNot Nothing AndAlso styles.TryGetValue(styleId, style) Then
                    Dim borders = style.Descendants(ss + "Border").ToList()
                    ' An empty body cell without a top or bottom border records its left or right
                    ' borders whose weight is missing, 0 or 0.5, keyed by column and side.
                    If String.IsNullOrEmpty(Convert.ToString(values(row, column))) AndAlso Not borders.Any(Function(x) CStr(x.Attribute(ss + "Position")) = "Top" OrElse CStr(x.Attribute(ss + "Position")) = "Bottom") Then
                        For Each borderElement In borders
                            Dim position = CStr(borderElement.Attribute(ss + "Position")), weight = CStr(borderElement.Attribute(ss + "Weight"))
                            If (position = "Left" OrElse position = "Right") AndAlso (String.IsNullOrEmpty(weight) OrElse weight = "0" OrElse weight = "0.5") Then
                                Dim key = $"{column},{position}"
                                If Not sideBorderRows.ContainsKey(key) Then sideBorderRows(key) = New List(Of Integer)
                                sideBorderRows(key).Add(row)
                            End If
                        Next
                    End If
                    ' A row is framed when at least three body cells have a top or bottom border,
                    ' or when one body cell has four distinct border positions.
                    If borders.Any(Function(x) CStr(x.Attribute(ss + "Position")) = "Top" OrElse CStr(x.Attribute(ss + "Position")) = "Bottom") Then framedCellsInRow += 1
                    If borders.Select(Function(x) CStr(x.Attribute(ss + "Position"))).Distinct().Count() >= 4 Then framedRows(row) = True
                End If
                ' The position skips the columns covered by a horizontal merge, as in FormatSheet.
                column += across
            Next
            If framedCellsInRow >= 3 Then framedRows(row) = True
        Next
        For Each coordinate In cells
            Dim merge As Tuple(Of Integer, Integer) = Nothing
            ' A framed row spreads framing over every row its vertical merges cover.
            If framedRows(coordinate.Item1) AndAlso merges.TryGetValue($"{coordinate.Item1},{coordinate.Item2}", merge) Then
                For visibleRow = coordinate.Item1 To Math.Min(last, coordinate.Item1 + merge.Item1) : framedRows(visibleRow) = True : Next
            End If
        Next

        For row = 3 To last
            If Not framedRows(row) Then
                Dim endRow = row
                ' endRow + 1 is either beyond last or a framed row, so setting the loop variable
                ' past it skips nothing that needs clearing.
                While endRow < last AndAlso Not framedRows(endRow + 1) : endRow += 1 : End While
                Dim clear = sheet.Range(sheet.Cells(row, 2), sheet.Cells(endRow, quantityColumn - 1))
                ' In unframed runs only the vertical lines of the body columns are removed;
                ' horizontal lines stay.
                For Each edge In {Excel.XlBordersIndex.xlInsideVertical, Excel.XlBordersIndex.xlEdgeLeft, Excel.XlBordersIndex.xlEdgeRight}
                    clear.Borders(edge).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                Next
                row = endRow + 1
            End If
        Next
        ' Side borders recorded on 8 or more rows for the same column and side are removed from
        ' exactly those cells: Right of column 4 on rows 5–12 counts as 8.
        For Each boundary In sideBorderRows.Where(Function(x) x.Value.Count >= 8)
            Dim split = boundary.Key.Split(","c), column = Integer.Parse(split(0))
            Dim edge = If(split(1) = "Left", Excel.XlBordersIndex.xlEdgeLeft, Excel.XlBordersIndex.xlEdgeRight)
            For Each currentRow In boundary.Value : CType(sheet.Cells(currentRow, column), Excel.Range).Borders(edge).LineStyle = Excel.XlLineStyle.xlLineStyleNone : Next
        Next
        ' The 1×1 bitmap exists only to supply a Graphics object that measures text in points.
        Using scratch As New Bitmap(1, 1), measure = Graphics.FromImage(scratch)
            measure.PageUnit = GraphicsUnit.Point
            For Each coordinate In cells
                row = coordinate.Item1
                Dim column = coordinate.Item2, dataCell = coordinate.Item3.Element(ss + "Data")
                If dataCell Is Nothing OrElse CStr(dataCell.Attribute(ss + "Type")) <> "String" OrElse String.IsNullOrWhiteSpace(dataCell.Value) Then Continue For
                Dim sourceCell = CType(sheet.Cells(row, column), Excel.Range), merged = sourceCell.MergeArea
                Dim fontSize = sourceCell.Font.Size, fontName = sourceCell.Font.Name
                ' When a cell's formatting is mixed, Font.Size and Font.Name may come back as
                ' DBNull or not as a string; 10 points and the literal face are used then.
                Dim size = If(fontSize Is Nothing OrElse Convert.IsDBNull(fontSize), 10.0, Convert.ToDouble(fontSize))
                Dim face = If(TypeOf fontName Is String, CStr(fontName), "맑은 고딕")
                If size <= 0 OrElse size > 40 Then Continue For
                Dim value = dataCell.Value
                If Not Convert.IsDBNull(sourceCell.Font.Color) AndAlso Not Convert.IsDBNull(sourceCell.Interior.Color) Then
                    Dim backColor = Convert.ToInt32(sourceCell.Interior.Color)
                    ' Excel packs colors with red in the low byte; this is the usual weighted
                    ' luminance. A background of three 217 channels gives 217, above 170, so a
                    ' white font (all channels 255) becomes black.
                    Dim luminance = 0.299 * (backColor And 255) + 0.587 * ((backColor >> 8) And 255) + 0.114 * ((backColor >> 16) And 255)
                    If Convert.ToInt32(sourceCell.Font.Color) = 16777215 AndAlso luminance > 170 Then sourceCell.Font.Color = 0
                End If
                Using _font = New Font(face, CSng(size), If(Object.Equals(sourceCell.Font.Bold, True), FontStyle.Bold, FontStyle.Regular))
                    ' Usable width is the merge width minus 5 points, at least 6; textSize is the
                    ' unwrapped size of the text.
                    Dim width = Math.Max(6.0, CDbl(merged.Width) - 5), textSize = measure.MeasureString(value, _font, 100000, StringFormat.GenericTypographic), measuredWrap = Object.Equals(sourceCell.WrapText, True)
                    ' Wrapping is only switched on for multi-column merges, column A and the
                    ' header column onward, and only when the text is too wide or contains a line
                    ' feed.
                    If merged.Columns.Count > 1 OrElse column = 1 OrElse column >= quantityColumn Then
                        If textSize.Width > width OrElse value.Contains(vbLf) Then
                            merged.WrapText = True
                            merged.ShrinkToFit = False
                            measuredWrap = True
                        End If
                    End If
                    Dim neededWithoutInflation = CSng(If(measuredWrap, measure.MeasureString(value, _font, New SizeF(CSng(width), 100000), StringFormat.GenericDefault).Height, textSize.Height)) + 4, originalHeight As Double = merged.Height
                    ' Only growth of more than 1 point and under 400 applies. The extra height
                    ' goes to the merge's last row, capped at 409: a 30-point merge that needs 52
                    ' gains 22.
                    If neededWithoutInflation > originalHeight + 1 AndAlso neededWithoutInflation < 400 Then
                        Dim lastRow = CType(sheet.Rows(merged.Row + merged.Rows.Count - 1), Excel.Range)
                        lastRow.RowHeight = Math.Min(409.0, CDbl(lastRow.RowHeight) + neededWithoutInflation - originalHeight)
                    End If
                End Using
            Next
        End Using
        For Each column In {1, quantityColumn}
            ' Inner horizontal lines are removed from column A and from the header column through
            ' endCol, starting at row 3.
            sheet.Range(sheet.Cells(3, column), sheet.Cells(last, If(column = 1, 1, endCol))).Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
        Next
        For row = 3 To last
            ' Each numbered-section row gets a top rule across the full width.
            If System.Text.RegularExpressions.Regex.IsMatch(Convert.ToString(values(row, 1)).Trim(), "^\d+[.)]\s*") Then Rule(sheet.Range(sheet.Cells(row, 1), sheet.Cells(row, endCol)), Excel.XlBordersIndex.xlEdgeTop)
        Next
        ' The three frames drawn in FormatSheet are drawn again, because the clearing above can
        ' remove their edges.
        For Each edge In {sheet.Range(sheet.Cells(2, 1), sheet.Cells(last, endCol)), sheet.Range(sheet.Cells(2, 1), sheet.Cells(last, 1)), sheet.Range(sheet.Cells(2, quantityColumn), sheet.Cells(last, endCol))}
            For Each sideEdge In {Excel.XlBordersIndex.xlEdgeLeft, Excel.XlBordersIndex.xlEdgeRight, Excel.XlBordersIndex.xlEdgeTop, Excel.XlBordersIndex.xlEdgeBottom}
                Rule(edge, sideEdge)
            Next
        Next
    End Sub

End Class
