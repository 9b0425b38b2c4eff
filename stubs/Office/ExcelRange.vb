' Stands in for Excel (Microsoft.Office.Interop.Excel), which is not here: a rectangular range of
' cells and its formats, over ClosedXML. Values come back as Excel gives them: Nothing for an
' empty cell, Double for numbers, Int32 codes for errors, 1-based Object(,) for several cells.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Friend Enum RangeKind
        Cells
        Rows
        Columns
    End Enum

    ''' <summary>A block of cells; Rows and Columns give the same block counted by rows or columns.</summary>
    Public Class Range
        Implements IEnumerable

        Friend Const MaxRow = 1048576, MaxColumn = 16384
        Private Const BigRange = 100000
        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly R1 As Integer, C1 As Integer, R2 As Integer, C2 As Integer
        Private ReadOnly kind As RangeKind

        Friend Sub New(sheet As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, Optional kind As RangeKind = RangeKind.Cells)
            If r1 < 1 OrElse c1 < 1 OrElse r2 > MaxRow OrElse c2 > MaxColumn Then Throw New COMException("범위가 잘못되었습니다.", &H800A03EC)
            Me.Sheet = sheet : Me.R1 = r1 : Me.C1 = c1 : Me.R2 = r2 : Me.C2 = c2 : Me.kind = kind
        End Sub

        Friend Shared Function [Of](sheet As Worksheet, range As IXLRangeBase) As Range
            Dim a = range.RangeAddress
            Return New Range(sheet, a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber)
        End Function

        Private Shared ReadOnly AddressPattern As New Regex("^\$?([A-Za-z]{1,3})?\$?(\d+)?(?::\$?([A-Za-z]{1,3})?\$?(\d+)?)?$")

        ''' <summary>"A1", "A1:B2", "A:C", "3:5" or a defined name of the workbook.</summary>
        Friend Shared Function Parse(sheet As Worksheet, address As String) As Range
            Dim m = AddressPattern.Match(address.Trim())
            If m.Success AndAlso address.Trim() <> "" Then
                Dim col1 = m.Groups(1).Value, row1 = m.Groups(2).Value, col2 = m.Groups(3).Value, row2 = m.Groups(4).Value
                If Not m.Groups(3).Success AndAlso Not m.Groups(4).Success Then col2 = col1 : row2 = row1
                If (col1 = "") = (col2 = "") AndAlso (row1 = "") = (row2 = "") AndAlso (col1 <> "" OrElse row1 <> "") Then
                    Return New Range(sheet, If(row1 = "", 1, CInt(row1)), If(col1 = "", 1, ColumnNumber(col1)),
                                     If(row2 = "", MaxRow, CInt(row2)), If(col2 = "", MaxColumn, ColumnNumber(col2)))
                End If
            End If
            Dim name As IXLDefinedName = Nothing
            If sheet.Book.Xl.DefinedNames.TryGetValue(address, name) AndAlso name.Ranges.Any() Then
                Dim target = name.Ranges.First()
                Return [Of](sheet.Book.Sheet(target.Worksheet), target)
            End If
            Throw New COMException("'" & address & "'은(는) 올바른 범위가 아닙니다.", &H800A03EC)
        End Function

        Friend Shared Function ColumnNumber(letters As String) As Integer
            Dim n = 0
            For Each ch In letters.ToUpperInvariant()
                n = n * 26 + (AscW(ch) - 64)
            Next
            Return n
        End Function

        Friend Shared Function ColumnLetter(n As Integer) As String
            Dim s = ""
            Do While n > 0
                s = ChrW(65 + (n - 1) Mod 26) & s
                n = (n - 1) \ 26
            Loop
            Return s
        End Function

        Private ReadOnly Property Xl As IXLRange
            Get
                Return Sheet.Xl.Range(R1, C1, R2, C2)
            End Get
        End Property

        Private ReadOnly Property RowCount As Integer
            Get
                Return R2 - R1 + 1
            End Get
        End Property

        Private ReadOnly Property ColumnCount As Integer
            Get
                Return C2 - C1 + 1
            End Get
        End Property

        Private ReadOnly Property IsEntireRows As Boolean
            Get
                Return C1 = 1 AndAlso C2 = MaxColumn
            End Get
        End Property

        Private ReadOnly Property IsEntireColumns As Boolean
            Get
                Return R1 = 1 AndAlso R2 = MaxRow
            End Get
        End Property

        Private ReadOnly Property IsSingle As Boolean
            Get
                Return R1 = R2 AndAlso C1 = C2
            End Get
        End Property

        ''' <summary>Every cell of a normal range; only the first of a huge one.</summary>
        Private Iterator Function EachCell() As IEnumerable(Of IXLCell)
            If CLng(RowCount) * ColumnCount > BigRange Then Yield Sheet.Xl.Cell(R1, C1) : Return
            For r = R1 To R2
                For c = C1 To C2
                    Yield Sheet.Xl.Cell(r, c)
                Next
            Next
        End Function

        ''' <summary>The common value of the cells, or DBNull when they differ (as Excel gives Null).</summary>
        Private Function Uniform(read As Func(Of IXLCell, Object)) As Object
            Dim first As Object = Nothing, seen = False
            For Each cell In EachCell()
                Dim value = read(cell)
                If Not seen Then
                    first = value : seen = True
                ElseIf Not Equals(value, first) Then
                    Return DBNull.Value
                End If
            Next
            Return first
        End Function

        Private Sub Changed()
            Sheet.Application.OnSheetChange(Me)
        End Sub

        Private Sub Formatted()
            Sheet.Book.Saved = False
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return Sheet.Application
            End Get
        End Property

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return R1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return C1
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return CInt(Math.Min(Integer.MaxValue, CountLarge))
            End Get
        End Property

        ''' <summary>The number of cells, rows or columns, as Count but for any size.</summary>
        Public ReadOnly Property CountLarge As Object
            Get
                Return If(kind = RangeKind.Rows, RowCount, If(kind = RangeKind.Columns, ColumnCount, CLng(RowCount) * ColumnCount))
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, R1, C1, R2, C2)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, R1, C1, R2, C2, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, R1, C1, R2, C2, RangeKind.Columns)
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Sheet, R1, 1, R2, MaxColumn, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Sheet, 1, C1, MaxRow, C2, RangeKind.Columns)
            End Get
        End Property

        ''' <summary>
        ''' (row, column) from the top-left cell; one index counts cells, rows or columns; a string
        ''' is an address relative to the top-left cell.
        ''' </summary>
        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                If ColumnIndex IsNot Nothing Then
                    Dim r = R1 + CInt(RowIndex) - 1, c = C1 + CInt(ColumnIndex) - 1
                    Return New Range(Sheet, r, c, r, c)
                End If
                If TypeOf RowIndex Is String Then
                    Dim text = CStr(RowIndex)
                    If kind = RangeKind.Columns AndAlso Not text.Contains(":") AndAlso Not text.Any(AddressOf Char.IsDigit) Then text &= ":" & text
                    Dim at = Parse(Sheet, text)
                    Dim inner = New Range(Sheet, R1 + at.R1 - 1, C1 + at.C1 - 1, Math.Min(MaxRow, R1 + at.R2 - 1), Math.Min(MaxColumn, C1 + at.C2 - 1))
                    If kind = RangeKind.Rows Then Return New Range(Sheet, inner.R1, C1, inner.R2, C2, RangeKind.Rows)
                    If kind = RangeKind.Columns Then Return New Range(Sheet, R1, inner.C1, R2, inner.C2, RangeKind.Columns)
                    Return inner
                End If
                Dim i = CInt(RowIndex) - 1
                If kind = RangeKind.Rows Then Return New Range(Sheet, R1 + i, C1, R1 + i, C2, RangeKind.Rows)
                If kind = RangeKind.Columns Then Return New Range(Sheet, R1, C1 + i, R2, C1 + i, RangeKind.Columns)
                Return New Range(Sheet, R1 + i \ ColumnCount, C1 + i Mod ColumnCount, R1 + i \ ColumnCount, C1 + i Mod ColumnCount)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim n = CInt(CountLarge)
            Return Enumerable.Range(1, n).Select(Function(i) Item(i)).GetEnumerator()
        End Function

        Public ReadOnly Property Areas As Areas
            Get
                Return New Areas(Me)
            End Get
        End Property

        Public Function Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Return New Range(Sheet, R1, C1, R1 + If(RowSize Is Nothing, RowCount, CInt(RowSize)) - 1, C1 + If(ColumnSize Is Nothing, ColumnCount, CInt(ColumnSize)) - 1)
        End Function

        ''' <summary>Where Ctrl+arrow goes from the top-left cell.</summary>
        Public Function [End](Direction As XlDirection) As Range
            Dim up = Direction = XlDirection.xlUp
            Dim line = If(up, Sheet.Xl.Column(C1).CellsUsed(XLCellsUsedOptions.Contents), Sheet.Xl.Row(R1).CellsUsed(XLCellsUsedOptions.Contents))
            Dim used = New HashSet(Of Integer)(line.Select(Function(c) If(up, c.Address.RowNumber, c.Address.ColumnNumber)))
            Dim at = If(up, R1, C1)
            If at > 1 AndAlso used.Contains(at) AndAlso used.Contains(at - 1) Then
                Do While at > 1 AndAlso used.Contains(at - 1) : at -= 1 : Loop
            Else
                Dim start = at
                at = used.Where(Function(x) x < start).DefaultIfEmpty(1).Max()
            End If
            Return If(up, New Range(Sheet, at, C1, at, C1), New Range(Sheet, R1, at, R1, at))
        End Function

        ''' <summary>"$A$1:$B$2" by default; "A1" without the $ signs.</summary>
        Public Function Address(Optional RowAbsolute As Object = True, Optional ColumnAbsolute As Object = True, Optional ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1) As String
            Dim rowMark = If(CBool(RowAbsolute), "$", ""), columnMark = If(CBool(ColumnAbsolute), "$", "")
            If IsEntireColumns Then Return columnMark & ColumnLetter(C1) & ":" & columnMark & ColumnLetter(C2)
            If IsEntireRows Then Return rowMark & R1 & ":" & rowMark & R2
            Dim first = columnMark & ColumnLetter(C1) & rowMark & R1
            Return If(IsSingle, first, first & ":" & columnMark & ColumnLetter(C2) & rowMark & R2)
        End Function

        ' ---- values and formulas ----

        ''' <summary>Excel's CVErr codes, which Value2 gives for error cells.</summary>
        Private Shared Function ErrorCode(e As XLError) As Integer
            Select Case e
                Case XLError.NullValue : Return -2146826288
                Case XLError.DivisionByZero : Return -2146826281
                Case XLError.IncompatibleValue : Return -2146826273
                Case XLError.CellReference : Return -2146826265
                Case XLError.NameNotRecognized : Return -2146826259
                Case XLError.NumberInvalid : Return -2146826252
                Case Else : Return -2146826246
            End Select
        End Function

        Private Function ValueOf(cell As IXLCell) As Object
            Dim v As XLCellValue
            Try
                If Not cell.HasFormula OrElse Not cell.FormulaA1.Contains("[") OrElse
                   Not Sheet.Book.LinkValues.TryGetValue(Tuple.Create(Sheet.Xl, cell.Address.RowNumber, cell.Address.ColumnNumber), v) Then v = cell.Value
            Catch ex As Exception
                Return ErrorCode(XLError.NameNotRecognized)
            End Try
            Select Case v.Type
                Case XLDataType.Blank : Return If(cell.HasFormula, CObj(0.0), Nothing)
                Case XLDataType.Boolean : Return v.GetBoolean()
                Case XLDataType.Text : Return v.GetText()
                Case XLDataType.Error : Return ErrorCode(v.GetError())
                Case Else : Return v.GetUnifiedNumber()
            End Select
        End Function

        Private Shared Function FormulaOf(cell As IXLCell) As Object
            If cell.HasFormula Then Return "=" & cell.FormulaA1
            Dim v = cell.Value
            Select Case v.Type
                Case XLDataType.Blank : Return ""
                Case XLDataType.Boolean : Return If(v.GetBoolean(), "TRUE", "FALSE")
                Case XLDataType.Text : Return v.GetText()
                Case XLDataType.Error : Return v.ToString()
                Case Else : Return v.GetUnifiedNumber().ToString("G15", CultureInfo.InvariantCulture)
            End Select
        End Function

        ''' <summary>A scalar for one cell, else a 1-based Object(,) filled from the used cells.</summary>
        Private Function Read(one As Func(Of IXLCell, Object), empty As Object) As Object
            If IsSingle Then Return one(Sheet.Xl.Cell(R1, C1))
            Dim values = Array.CreateInstance(GetType(Object), {RowCount, ColumnCount}, {1, 1})
            If empty IsNot Nothing Then
                For r = 1 To RowCount
                    For c = 1 To ColumnCount
                        values.SetValue(empty, r, c)
                    Next
                Next
            End If
            For Each cell In Xl.CellsUsed(XLCellsUsedOptions.Contents)
                values.SetValue(one(cell), cell.Address.RowNumber - R1 + 1, cell.Address.ColumnNumber - C1 + 1)
            Next
            Return values
        End Function

        ''' <summary>Writes as typing does: "=..." is a formula, a number text is a number, "" empties.</summary>
        Private Shared Sub Put(cell As IXLCell, value As Object)
            If value Is Nothing OrElse TypeOf value Is DBNull Then cell.Clear(XLClearOptions.Contents) : Return
            If TypeOf value Is String Then
                Dim text = CStr(value), number As Double
                If text = "" Then
                    cell.Clear(XLClearOptions.Contents)
                ElseIf text.Length > 1 AndAlso text(0) = "="c Then
                    cell.FormulaA1 = text.Substring(1)
                ElseIf cell.Style.NumberFormat.Format <> "@" AndAlso Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
                    cell.Value = number
                ElseIf cell.Style.NumberFormat.Format <> "@" AndAlso (text.Equals("TRUE", StringComparison.OrdinalIgnoreCase) OrElse text.Equals("FALSE", StringComparison.OrdinalIgnoreCase)) Then
                    cell.Value = text.Equals("TRUE", StringComparison.OrdinalIgnoreCase)
                Else
                    cell.Value = text
                End If
            ElseIf TypeOf value Is Boolean Then
                cell.Value = CBool(value)
            ElseIf TypeOf value Is Date Then
                cell.Value = CDate(value)
            ElseIf TypeOf value Is IConvertible AndAlso IsNumeric(value) Then
                cell.Value = Convert.ToDouble(value, CultureInfo.InvariantCulture)
            Else
                cell.Value = value.ToString()
            End If
        End Sub

        ''' <summary>An array fills the cells it covers; one formula is adjusted per cell as Excel does.</summary>
        Private Sub Write(value As Object)
            If TypeOf value Is Array Then
                Dim values = CType(value, Array)
                Dim rows = If(values.Rank = 1, 1, values.GetLength(0)), columns = If(values.Rank = 1, values.Length, values.GetLength(1))
                For r = 0 To Math.Min(rows, RowCount) - 1
                    For c = 0 To Math.Min(columns, ColumnCount) - 1
                        Put(Sheet.Xl.Cell(R1 + r, C1 + c), If(values.Rank = 1, values.GetValue(values.GetLowerBound(0) + c),
                                                               values.GetValue(values.GetLowerBound(0) + r, values.GetLowerBound(1) + c)))
                    Next
                Next
            ElseIf value Is Nothing OrElse TypeOf value Is DBNull OrElse (TypeOf value Is String AndAlso CStr(value) = "") Then
                Xl.Clear(XLClearOptions.Contents)
            Else
                Dim top = Sheet.Xl.Cell(R1, C1)
                Put(top, value)
                Dim formula = If(top.HasFormula, top.FormulaR1C1, Nothing)
                For Each cell In EachCell().Skip(1)
                    If formula Is Nothing Then Put(cell, value) Else cell.FormulaR1C1 = formula
                Next
            End If
            Changed()
        End Sub

        Public Property Value2 As Object
            Get
                Return Read(AddressOf ValueOf, Nothing)
            End Get
            Set(value As Object)
                Write(value)
            End Set
        End Property

        ''' <summary>As Value2; xlRangeValueXMLSpreadsheet (11) gives the cells as XML Spreadsheet text.</summary>
        Public Property Value(Optional RangeValueDataType As Object = Nothing) As Object
            Get
                If RangeValueDataType IsNot Nothing AndAlso CInt(RangeValueDataType) = XlRangeValueDataType.xlRangeValueXMLSpreadsheet Then Return XmlSpreadsheet()
                Return Value2
            End Get
            Set(value As Object)
                Write(value)
            End Set
        End Property

        Public Property Formula As Object
            Get
                Return Read(AddressOf FormulaOf, "")
            End Get
            Set(value As Object)
                Write(value)
            End Set
        End Property

        Public ReadOnly Property HasFormula As Object
            Get
                Return Uniform(Function(c) c.HasFormula)
            End Get
        End Property

        Public Function ClearContents() As Object
            Xl.Clear(XLClearOptions.Contents)
            Changed()
            Return True
        End Function

        Public Function Clear() As Object
            UnMerge()
            Xl.Clear(XLClearOptions.All)
            Changed()
            Return True
        End Function

        ' ---- merges ----

        Private Function MergesTouching() As List(Of IXLRange)
            Return Sheet.Xl.MergedRanges.Where(Function(m) m.RangeAddress.FirstAddress.RowNumber <= R2 AndAlso m.RangeAddress.LastAddress.RowNumber >= R1 AndAlso
                                                           m.RangeAddress.FirstAddress.ColumnNumber <= C2 AndAlso m.RangeAddress.LastAddress.ColumnNumber >= C1).ToList()
        End Function

        ''' <summary>Keeps the top-left value, as Excel does.</summary>
        Public Sub Merge(Optional Across As Object = Nothing)
            UnMerge()
            Dim keep = Sheet.Xl.Cell(R1, C1)
            For Each cell In EachCell().Skip(1)
                cell.Clear(XLClearOptions.Contents)
            Next
            Xl.Merge(False)
            Formatted()
        End Sub

        Public Sub UnMerge()
            For Each m In MergesTouching()
                m.Unmerge()
            Next
            Formatted()
        End Sub

        ''' <summary>The merged block of the top-left cell, or the cell itself.</summary>
        Public ReadOnly Property MergeArea As Range
            Get
                Dim m = New Range(Sheet, R1, C1, R1, C1).MergesTouching().FirstOrDefault()
                Return If(m Is Nothing, New Range(Sheet, R1, C1, R1, C1), [Of](Sheet, m))
            End Get
        End Property

        ''' <summary>True when every cell is merged, False when none, DBNull for a mix.</summary>
        Public ReadOnly Property MergeCells As Object
            Get
                Dim merges = MergesTouching()
                Return Uniform(Function(c) merges.Any(Function(m) m.Contains(c)))
            End Get
        End Property

        ' ---- moving cells ----

        ''' <summary>ClosedXML cannot shift names of constants (="3"), so they stand aside while cells move.</summary>
        Private Sub Shifting(move As Action)
            Dim names = Sheet.Book.Xl.DefinedNames.Where(Function(n) Not n.Ranges.Any()).Select(Function(n) Tuple.Create(n.Name, n.RefersTo, n.Visible)).ToList()
            For Each n In names
                Sheet.Book.Xl.DefinedNames.Delete(n.Item1)
            Next
            Try
                move()
            Finally
                For Each n In names
                    Sheet.Book.Xl.DefinedNames.Add(n.Item1, n.Item2).Visible = n.Item3
                Next
            End Try
            Changed()
        End Sub

        Public Function Delete(Optional Shift As Object = Nothing) As Object
            Shifting(Sub()
                         If IsEntireRows Then
                             Sheet.Xl.Rows(R1, R2).Delete()
                         ElseIf IsEntireColumns Then
                             Sheet.Xl.Columns(C1, C2).Delete()
                         ElseIf If(Shift Is Nothing, ColumnCount >= RowCount, CInt(Shift) = XlDirection.xlUp) Then
                             Xl.Delete(XLShiftDeletedCells.ShiftCellsUp)
                         Else
                             Xl.Delete(XLShiftDeletedCells.ShiftCellsLeft)
                         End If
                     End Sub)
            Return True
        End Function

        Public Function Insert(Optional Shift As Object = Nothing) As Object
            Shifting(Sub()
                         If IsEntireRows Then
                             Sheet.Xl.Row(R1).InsertRowsAbove(RowCount)
                         ElseIf IsEntireColumns Then
                             Sheet.Xl.Column(C1).InsertColumnsBefore(ColumnCount)
                         ElseIf Shift Is Nothing OrElse CInt(Shift) = XlInsertShiftDirection.xlShiftDown Then
                             Xl.InsertRowsAbove(RowCount)
                         Else
                             Xl.InsertColumnsBefore(ColumnCount)
                         End If
                     End Sub)
            Return True
        End Function

        ''' <summary>Copies values, formulas (adjusted) and formats; without Destination to the clipboard.</summary>
        Public Function Copy(Optional Destination As Object = Nothing) As Object
            If Destination Is Nothing Then
                Sheet.Application.Clipboard = Me
            Else
                Dim target = CType(Destination, Range)
                Xl.CopyTo(target.Sheet.Xl.Cell(target.R1, target.C1))
                Call New Range(target.Sheet, target.R1, target.C1, target.R1 + RowCount - 1, target.C1 + ColumnCount - 1).Changed()
            End If
            Return True
        End Function

        ''' <summary>Pastes the copied range's formats (xlPasteFormats) or all of it, tiled over this range.</summary>
        Public Function PasteSpecial(Optional Paste As XlPasteType = XlPasteType.xlPasteFormats, Optional Operation As XlPasteSpecialOperation = XlPasteSpecialOperation.xlPasteSpecialOperationNone) As Object
            Dim source = TryCast(Sheet.Application.Clipboard, Range)
            If source Is Nothing Then Throw New COMException("Range 클래스의 PasteSpecial 메서드를 실행하지 못했습니다.", &H800A03EC)
            Dim rows = Math.Max(1, RowCount \ source.RowCount) * source.RowCount, columns = Math.Max(1, ColumnCount \ source.ColumnCount) * source.ColumnCount
            If IsEntireColumns OrElse IsEntireRows Then rows = source.RowCount : columns = source.ColumnCount
            For atRow = R1 To R1 + rows - 1 Step source.RowCount
                For atColumn = C1 To C1 + columns - 1 Step source.ColumnCount
                    If Paste <> XlPasteType.xlPasteFormats Then
                        source.Copy(New Range(Sheet, atRow, atColumn, atRow, atColumn))
                        Continue For
                    End If
                    For r = 0 To source.RowCount - 1
                        For c = 0 To source.ColumnCount - 1
                            Sheet.Xl.Cell(atRow + r, atColumn + c).Style = source.Sheet.Xl.Cell(source.R1 + r, source.C1 + c).Style
                        Next
                    Next
                    For Each m In source.MergesTouching()
                        Dim a = m.RangeAddress
                        Sheet.Xl.Range(a.FirstAddress.RowNumber - source.R1 + atRow, a.FirstAddress.ColumnNumber - source.C1 + atColumn,
                                       a.LastAddress.RowNumber - source.R1 + atRow, a.LastAddress.ColumnNumber - source.C1 + atColumn).Merge(False)
                    Next
                Next
            Next
            Formatted()
            Return True
        End Function

        ''' <summary>
        ''' Moves contents, formats and merges to Destination. Every formula and defined name of the
        ''' workbook that refers to moved cells follows them; moved formulas keep their references.
        ''' </summary>
        Public Function Cut(Optional Destination As Object = Nothing) As Object
            Dim target = CType(Destination, Range)
            Dim dr = target.R1 - R1, dc = target.C1 - C1, book = Sheet.Book
            For Each s In book.Xl.Worksheets
                For Each cell In s.CellsUsed(XLCellsUsedOptions.Contents).Where(Function(x) x.HasFormula).ToList()
                    Dim moved = Repoint(cell.FormulaA1, s, dr, dc, target.Sheet)
                    If moved <> cell.FormulaA1 Then cell.FormulaA1 = moved
                Next
            Next
            For Each name In book.Xl.DefinedNames.ToList()
                Dim moved = Repoint(name.RefersTo, Nothing, dr, dc, target.Sheet)
                If moved <> name.RefersTo Then name.SetRefersTo(moved)
            Next
            Dim merges = MergesTouching().Select(Function(m) m.RangeAddress).Select(Function(a) {a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber}).ToList()
            Dim cells As New List(Of Tuple(Of Integer, Integer, String, XLCellValue, IXLStyle))
            For Each cell In EachCell()
                cells.Add(Tuple.Create(cell.Address.RowNumber, cell.Address.ColumnNumber, If(cell.HasFormula, cell.FormulaA1, Nothing), If(cell.HasFormula, Blank.Value, cell.Value), CType(cell.Style, IXLStyle)))
            Next
            UnMerge()
            Xl.Clear(XLClearOptions.All)
            For Each moved In cells
                Dim cell = target.Sheet.Xl.Cell(moved.Item1 + dr, moved.Item2 + dc)
                cell.Clear(XLClearOptions.All)
                If moved.Item3 IsNot Nothing Then cell.FormulaA1 = moved.Item3 Else cell.Value = moved.Item4
                cell.Style = moved.Item5
            Next
            For Each m In merges
                target.Sheet.Xl.Range(m(0) + dr, m(1) + dc, m(2) + dr, m(3) + dc).Merge(False)
            Next
            Sheet.Application.Clipboard = Nothing
            Changed()
            Call New Range(target.Sheet, target.R1, target.C1, target.R1 + RowCount - 1, target.C1 + ColumnCount - 1).Changed()
            Return True
        End Function

        Private Shared ReadOnly ReferencePattern As New Regex("(?<![\w.$])(?:(?<sheet>'(?:[^']|'')+'|[^\s'!:(),=+\-*/^&<>;""]+)!)?(?<c1>\$?)(?<col1>[A-Z]{1,3})(?<r1>\$?)(?<row1>\d+)(?::(?<c2>\$?)(?<col2>[A-Z]{1,3})(?<r2>\$?)(?<row2>\d+))?(?![\w(!])")

        ''' <summary>References (outside string literals) that lie inside this range follow it by (dr, dc) onto target.</summary>
        Private Function Repoint(formula As String, home As IXLWorksheet, dr As Integer, dc As Integer, target As Worksheet) As String
            Dim parts = formula.Split(""""c)
            For i = 0 To parts.Length - 1 Step 2
                parts(i) = ReferencePattern.Replace(parts(i),
                    Function(m)
                        Dim sheetName = m.Groups("sheet").Value
                        Dim refSheet = If(sheetName = "", home, Sheet.Book.Xl.Worksheets.FirstOrDefault(Function(s) s.Name.Equals(sheetName.Trim("'"c).Replace("''", "'"), StringComparison.OrdinalIgnoreCase)))
                        If refSheet Is Nothing OrElse refSheet IsNot Sheet.Xl Then Return m.Value
                        Dim row1 = CInt(m.Groups("row1").Value), col1 = ColumnNumber(m.Groups("col1").Value)
                        Dim row2 = If(m.Groups("row2").Success, CInt(m.Groups("row2").Value), row1), col2 = If(m.Groups("col2").Success, ColumnNumber(m.Groups("col2").Value), col1)
                        If row1 < R1 OrElse row2 > R2 OrElse col1 < C1 OrElse col2 > C2 Then Return m.Value
                        Dim prefix = If(sheetName = "" AndAlso target.Xl Is home, "", "'" & target.Name.Replace("'", "''") & "'!")
                        Dim text = prefix & m.Groups("c1").Value & ColumnLetter(col1 + dc) & m.Groups("r1").Value & (row1 + dr)
                        If m.Groups("row2").Success Then text &= ":" & m.Groups("c2").Value & ColumnLetter(col2 + dc) & m.Groups("r2").Value & (row2 + dr)
                        Return text
                    End Function)
            Next
            Return String.Join("""", parts)
        End Function

        ' ---- selection and tables ----

        Public Function [Select]() As Object
            Sheet.Activate()
            Sheet.Book.Selection = Me
            Return True
        End Function

        Public Function AutoFilter() As Object
            Xl.SetAutoFilter()
            Formatted()
            Return True
        End Function

        ''' <summary>Fits row heights (Rows) or column widths (Columns) to the contents.</summary>
        Public Function AutoFit() As Object
            If kind = RangeKind.Columns Then
                For c = C1 To C2
                    Sheet.Xl.Column(c).AdjustToContents(R1, Math.Min(R2, If(Sheet.Xl.LastRowUsed()?.RowNumber(), R1)))
                Next
            Else
                For r = R1 To Math.Min(R2, If(Sheet.Xl.LastRowUsed()?.RowNumber(), R1))
                    Sheet.Xl.Row(r).AdjustToContents(C1, Math.Min(C2, If(Sheet.Xl.LastColumnUsed()?.ColumnNumber(), C1)))
                Next
            End If
            Formatted()
            Return True
        End Function

        Public ReadOnly Property ListObject As ListObject
            Get
                Dim table = Sheet.Xl.Tables.FirstOrDefault(Function(t) t.Contains(Sheet.Xl.Cell(R1, C1)))
                Return If(table Is Nothing, Nothing, New ListObject(Sheet, table))
            End Get
        End Property

        ' ---- formats ----

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property

        Public ReadOnly Property Validation As Validation
            Get
                Return New Validation(Me)
            End Get
        End Property

        Public ReadOnly Property FormatConditions As FormatConditions
            Get
                Return New FormatConditions(Me)
            End Get
        End Property

        Friend Function ReadStyle(read As Func(Of IXLStyle, Object)) As Object
            Return Uniform(Function(c) read(c.Style))
        End Function

        Friend Sub WriteStyle(write As Action(Of IXLStyle))
            ' Whole rows, columns or the sheet keep the style on them, as Excel does, not on each cell.
            If IsEntireRows AndAlso IsEntireColumns Then
                write(Sheet.Xl.Style)
            ElseIf IsEntireColumns Then
                write(Sheet.Xl.Columns(C1, C2).Style)
            ElseIf IsEntireRows Then
                write(Sheet.Xl.Rows(R1, R2).Style)
            Else
                write(Xl.Style)
            End If
            Formatted()
        End Sub

        ''' <summary>"General" for the default format.</summary>
        Public Property NumberFormat As Object
            Get
                Return ReadStyle(Function(s) If(s.NumberFormat.Format = "", If(s.NumberFormat.NumberFormatId = 49, "@", "General"), s.NumberFormat.Format))
            End Get
            Set(value As Object)
                WriteStyle(Sub(s) s.NumberFormat.Format = If(CStr(value) = "General", "", CStr(value)))
            End Set
        End Property

        Private Shared ReadOnly Horizontal As New Dictionary(Of Integer, XLAlignmentHorizontalValues) From {
            {1, XLAlignmentHorizontalValues.General}, {-4131, XLAlignmentHorizontalValues.Left}, {-4108, XLAlignmentHorizontalValues.Center}, {-4152, XLAlignmentHorizontalValues.Right},
            {-4130, XLAlignmentHorizontalValues.Justify}, {7, XLAlignmentHorizontalValues.CenterContinuous}, {5, XLAlignmentHorizontalValues.Fill}, {-4117, XLAlignmentHorizontalValues.Distributed}}
        Private Shared ReadOnly Vertical As New Dictionary(Of Integer, XLAlignmentVerticalValues) From {
            {-4160, XLAlignmentVerticalValues.Top}, {-4108, XLAlignmentVerticalValues.Center}, {-4107, XLAlignmentVerticalValues.Bottom},
            {-4130, XLAlignmentVerticalValues.Justify}, {-4117, XLAlignmentVerticalValues.Distributed}}

        Public Property HorizontalAlignment As Object
            Get
                Return ReadStyle(Function(s) Horizontal.First(Function(p) p.Value = s.Alignment.Horizontal).Key)
            End Get
            Set(value As Object)
                WriteStyle(Sub(s) s.Alignment.Horizontal = Horizontal(CInt(value)))
            End Set
        End Property

        Public Property VerticalAlignment As Object
            Get
                Return ReadStyle(Function(s) Vertical.First(Function(p) p.Value = s.Alignment.Vertical).Key)
            End Get
            Set(value As Object)
                WriteStyle(Sub(s) s.Alignment.Vertical = Vertical(CInt(value)))
            End Set
        End Property

        Public Property WrapText As Object
            Get
                Return ReadStyle(Function(s) s.Alignment.WrapText)
            End Get
            Set(value As Object)
                WriteStyle(Sub(s) s.Alignment.WrapText = CBool(value))
            End Set
        End Property

        Public Property ShrinkToFit As Object
            Get
                Return ReadStyle(Function(s) s.Alignment.ShrinkToFit)
            End Get
            Set(value As Object)
                WriteStyle(Sub(s) s.Alignment.ShrinkToFit = CBool(value))
            End Set
        End Property

        ' ---- sizes, in points ----

        Private Function RowPoints(r As Integer) As Double
            Dim xlRow = Sheet.Xl.Row(r)
            Return If(xlRow.IsHidden, 0, xlRow.Height)
        End Function

        ''' <summary>Excel's width of a column of n characters: n * 7 + 5 pixels at 96 dpi.</summary>
        Private Function ColumnPoints(c As Integer) As Double
            Dim xlColumn = Sheet.Xl.Column(c)
            Return If(xlColumn.IsHidden OrElse xlColumn.Width <= 0, 0, Math.Truncate(xlColumn.Width * 7 + 5) * 0.75)
        End Function

        Public ReadOnly Property Top As Double
            Get
                Return Enumerable.Range(1, R1 - 1).Sum(Function(r) RowPoints(r))
            End Get
        End Property

        Public ReadOnly Property Left As Double
            Get
                Return Enumerable.Range(1, C1 - 1).Sum(Function(c) ColumnPoints(c))
            End Get
        End Property

        Public ReadOnly Property Width As Double
            Get
                Return Enumerable.Range(C1, ColumnCount).Sum(Function(c) ColumnPoints(c))
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return Enumerable.Range(R1, RowCount).Sum(Function(r) RowPoints(r))
            End Get
        End Property

        Public Property RowHeight As Object
            Get
                Dim heights = Enumerable.Range(R1, Math.Min(RowCount, BigRange)).Select(Function(r) Sheet.Xl.Row(r).Height).Distinct().ToList()
                Return If(heights.Count = 1, CObj(heights(0)), DBNull.Value)
            End Get
            Set(value As Object)
                If IsEntireColumns Then
                    Sheet.Xl.RowHeight = CDbl(value)
                Else
                    Sheet.Xl.Rows(R1, R2).Height = CDbl(value)
                End If
                Formatted()
            End Set
        End Property

        Public Property ColumnWidth As Object
            Get
                Dim widths = Enumerable.Range(C1, ColumnCount).Select(Function(c) Sheet.Xl.Column(c).Width).Distinct().ToList()
                Return If(widths.Count = 1, CObj(widths(0)), DBNull.Value)
            End Get
            Set(value As Object)
                Sheet.Xl.Columns(C1, C2).Width = CDbl(value)
                Formatted()
            End Set
        End Property

        ''' <summary>Whole columns hide columns; anything else hides its rows.</summary>
        Public Property Hidden As Object
            Get
                If IsEntireColumns AndAlso Not IsEntireRows Then Return Enumerable.Range(C1, ColumnCount).All(Function(c) Sheet.Xl.Column(c).IsHidden)
                Return Enumerable.Range(R1, Math.Min(RowCount, BigRange)).All(Function(r) Sheet.Xl.Row(r).IsHidden)
            End Get
            Set(value As Object)
                If IsEntireColumns AndAlso Not IsEntireRows Then
                    If CBool(value) Then Sheet.Xl.Columns(C1, C2).Hide() Else Sheet.Xl.Columns(C1, C2).Unhide()
                ElseIf CBool(value) Then
                    Sheet.Xl.Rows(R1, R2).Hide()
                Else
                    Sheet.Xl.Rows(R1, R2).Unhide()
                End If
                Formatted()
            End Set
        End Property

        ' ---- XML Spreadsheet ----

        Private Shared ReadOnly SS As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"

        ''' <summary>The range as an XML Spreadsheet 2003 document: values, merges and borders.</summary>
        Private Function XmlSpreadsheet() As String
            Dim styles As New Dictionary(Of String, XElement)
            Dim merges = MergesTouching().Select(Function(m) m.RangeAddress).ToList()
            Dim table As New XElement(SS + "Table")
            For Each rowCells In Xl.CellsUsed(XLCellsUsedOptions.All).GroupBy(Function(c) c.Address.RowNumber).OrderBy(Function(g) g.Key)
                Dim rowElement As New XElement(SS + "Row", New XAttribute(SS + "Index", rowCells.Key - R1 + 1))
                For Each cell In rowCells.OrderBy(Function(c) c.Address.ColumnNumber)
                    Dim r = cell.Address.RowNumber, c = cell.Address.ColumnNumber
                    Dim merge = merges.FirstOrDefault(Function(a) a.FirstAddress.RowNumber <= r AndAlso a.LastAddress.RowNumber >= r AndAlso a.FirstAddress.ColumnNumber <= c AndAlso a.LastAddress.ColumnNumber >= c)
                    If merge IsNot Nothing AndAlso (merge.FirstAddress.RowNumber <> r OrElse merge.FirstAddress.ColumnNumber <> c) Then Continue For
                    Dim cellElement As New XElement(SS + "Cell", New XAttribute(SS + "Index", c - C1 + 1))
                    If merge IsNot Nothing Then
                        If merge.LastAddress.ColumnNumber > c Then cellElement.Add(New XAttribute(SS + "MergeAcross", Math.Min(merge.LastAddress.ColumnNumber, C2) - c))
                        If merge.LastAddress.RowNumber > r Then cellElement.Add(New XAttribute(SS + "MergeDown", Math.Min(merge.LastAddress.RowNumber, R2) - r))
                    End If
                    Dim borders = XmlBorders(cell.Style.Border)
                    If borders IsNot Nothing Then
                        Dim key = borders.ToString()
                        If Not styles.ContainsKey(key) Then styles(key) = New XElement(SS + "Style", New XAttribute(SS + "ID", "s" & (styles.Count + 21)), borders)
                        cellElement.Add(New XAttribute(SS + "StyleID", styles(key).Attribute(SS + "ID").Value))
                    End If
                    Dim v = ValueOf(cell)
                    If v IsNot Nothing Then
                        Dim type = If(TypeOf v Is String, "String", If(TypeOf v Is Boolean, "Boolean", If(TypeOf v Is Integer, "Error", "Number")))
                        Dim text = If(type = "Number", CDbl(v).ToString("R", CultureInfo.InvariantCulture), If(type = "Boolean", If(CBool(v), "1", "0"), If(type = "Error", cell.Value.ToString(), CStr(v))))
                        cellElement.Add(New XElement(SS + "Data", New XAttribute(SS + "Type", type), text))
                    End If
                    rowElement.Add(cellElement)
                Next
                table.Add(rowElement)
            Next
            Dim document As New XElement(SS + "Workbook", New XAttribute(XNamespace.Xmlns + "ss", SS.NamespaceName),
                                         New XElement(SS + "Styles", New XElement(SS + "Style", New XAttribute(SS + "ID", "Default")), styles.Values),
                                         New XElement(SS + "Worksheet", New XAttribute(SS + "Name", Sheet.Name), table))
            Return "<?xml version=""1.0""?>" & vbCrLf & document.ToString()
        End Function

        Private Shared Function XmlBorders(border As IXLBorder) As XElement
            Dim sides = {Tuple.Create("Left", border.LeftBorder), Tuple.Create("Top", border.TopBorder), Tuple.Create("Right", border.RightBorder), Tuple.Create("Bottom", border.BottomBorder)}
            Dim drawn = sides.Where(Function(s) s.Item2 <> XLBorderStyleValues.None).ToList()
            If drawn.Count = 0 Then Return Nothing
            Return New XElement(SS + "Borders", drawn.Select(Function(s) New XElement(SS + "Border", New XAttribute(SS + "Position", s.Item1),
                New XAttribute(SS + "LineStyle", If(s.Item2 = XLBorderStyleValues.Dotted, "Dot", If(s.Item2 = XLBorderStyleValues.Dashed, "Dash", If(s.Item2 = XLBorderStyleValues.Double, "Double", "Continuous")))),
                New XAttribute(SS + "Weight", If(s.Item2 = XLBorderStyleValues.Hair, 0, If(s.Item2 = XLBorderStyleValues.Medium OrElse s.Item2 = XLBorderStyleValues.MediumDashed, 2, If(s.Item2 = XLBorderStyleValues.Thick, 3, 1)))))))
        End Function
    End Class

    ''' <summary>A range's areas; ranges here have one.</summary>
    Public Class Areas
        Private ReadOnly range As Range

        Friend Sub New(range As Range)
            Me.range = range
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return 1
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Range
            Get
                If Index <> 1 Then Throw New COMException("인덱스가 잘못되었습니다.", &H8002000B)
                Return range
            End Get
        End Property
    End Class

    ''' <summary>Colours are OLE (BGR) integers, as Excel gives them.</summary>
    Friend Module OleColor
        Public Function ToOle(color As XLColor) As Integer
            Try
                Return Drawing.ColorTranslator.ToOle(color.Color)
            Catch ex As Exception
                Return 0
            End Try
        End Function

        Public Function FromOle(value As Object) As XLColor
            Return XLColor.FromColor(Drawing.ColorTranslator.FromOle(CInt(value)))
        End Function
    End Module

    Public Class Font
        Private ReadOnly range As Range

        Friend Sub New(range As Range)
            Me.range = range
        End Sub

        Public Property Bold As Object
            Get
                Return range.ReadStyle(Function(s) s.Font.Bold)
            End Get
            Set(value As Object)
                range.WriteStyle(Sub(s) s.Font.Bold = CBool(value))
            End Set
        End Property

        Public Property Name As Object
            Get
                Return range.ReadStyle(Function(s) s.Font.FontName)
            End Get
            Set(value As Object)
                range.WriteStyle(Sub(s) s.Font.FontName = CStr(value))
            End Set
        End Property

        Public Property Size As Object
            Get
                Return range.ReadStyle(Function(s) s.Font.FontSize)
            End Get
            Set(value As Object)
                range.WriteStyle(Sub(s) s.Font.FontSize = CDbl(value))
            End Set
        End Property

        Public Property Color As Object
            Get
                Return range.ReadStyle(Function(s) ToOle(s.Font.FontColor))
            End Get
            Set(value As Object)
                range.WriteStyle(Sub(s) s.Font.FontColor = FromOle(value))
            End Set
        End Property
    End Class

    Public Class Interior
        Private ReadOnly range As Range

        Friend Sub New(range As Range)
            Me.range = range
        End Sub

        ''' <summary>White (16777215) where there is no fill.</summary>
        Public Property Color As Object
            Get
                Return range.ReadStyle(Function(s) If(s.Fill.PatternType = XLFillPatternValues.None, 16777215, ToOle(s.Fill.BackgroundColor)))
            End Get
            Set(value As Object)
                range.WriteStyle(Sub(s) s.Fill.BackgroundColor = FromOle(value))
            End Set
        End Property

        ''' <summary>Only xlColorIndexNone is set: it removes the fill.</summary>
        Public Property ColorIndex As Object
            Get
                Return range.ReadStyle(Function(s) If(s.Fill.PatternType = XLFillPatternValues.None, XlColorIndex.xlColorIndexNone, CObj(0)))
            End Get
            Set(value As Object)
                If CInt(value) = XlColorIndex.xlColorIndexNone Then range.WriteStyle(Sub(s) s.Fill.PatternType = XLFillPatternValues.None)
            End Set
        End Property

        Public Property Pattern As Object
            Get
                Return range.ReadStyle(Function(s) If(s.Fill.PatternType = XLFillPatternValues.None, XlPattern.xlPatternNone, CObj(1)))
            End Get
            Set(value As Object)
                If CInt(value) = XlPattern.xlPatternNone Then range.WriteStyle(Sub(s) s.Fill.PatternType = XLFillPatternValues.None)
            End Set
        End Property
    End Class

    ''' <summary>The borders of a range; set here, they apply to every edge and inside line.</summary>
    Public Class Borders
        Private ReadOnly range As Range
        Private Shared ReadOnly All As XlBordersIndex() = {XlBordersIndex.xlEdgeLeft, XlBordersIndex.xlEdgeTop, XlBordersIndex.xlEdgeBottom, XlBordersIndex.xlEdgeRight, XlBordersIndex.xlInsideVertical, XlBordersIndex.xlInsideHorizontal}

        Friend Sub New(range As Range)
            Me.range = range
        End Sub

        Default Public ReadOnly Property Item(Index As XlBordersIndex) As Border
            Get
                Return New Border(range, Index)
            End Get
        End Property

        Public Property LineStyle As Object
            Get
                Return Item(XlBordersIndex.xlEdgeLeft).LineStyle
            End Get
            Set(value As Object)
                For Each index In All
                    Item(index).LineStyle = value
                Next
            End Set
        End Property

        Public Property Color As Object
            Get
                Return Item(XlBordersIndex.xlEdgeLeft).Color
            End Get
            Set(value As Object)
                For Each index In All
                    Item(index).Color = value
                Next
            End Set
        End Property
    End Class

    ''' <summary>One edge (or the inside lines) of a range: line style and weight make the file's border style.</summary>
    Public Class Border
        Private ReadOnly range As Range, index As XlBordersIndex

        Friend Sub New(range As Range, index As XlBordersIndex)
            Me.range = range : Me.index = index
        End Sub

        ''' <summary>The cells and the side of each that draw this edge.</summary>
        Private Iterator Function Sides() As IEnumerable(Of Tuple(Of IXLRange, Integer))
            Dim ws = range.Sheet.Xl
            Select Case index
                Case XlBordersIndex.xlEdgeLeft : Yield Tuple.Create(ws.Range(range.R1, range.C1, range.R2, range.C1), 0)
                Case XlBordersIndex.xlEdgeTop : Yield Tuple.Create(ws.Range(range.R1, range.C1, range.R1, range.C2), 1)
                Case XlBordersIndex.xlEdgeRight : Yield Tuple.Create(ws.Range(range.R1, range.C2, range.R2, range.C2), 2)
                Case XlBordersIndex.xlEdgeBottom : Yield Tuple.Create(ws.Range(range.R2, range.C1, range.R2, range.C2), 3)
                Case XlBordersIndex.xlInsideVertical
                    If range.C2 > range.C1 Then Yield Tuple.Create(ws.Range(range.R1, range.C1, range.R2, range.C2 - 1), 2) : Yield Tuple.Create(ws.Range(range.R1, range.C1 + 1, range.R2, range.C2), 0)
                Case XlBordersIndex.xlInsideHorizontal
                    If range.R2 > range.R1 Then Yield Tuple.Create(ws.Range(range.R1, range.C1, range.R2 - 1, range.C2), 3) : Yield Tuple.Create(ws.Range(range.R1 + 1, range.C1, range.R2, range.C2), 1)
            End Select
        End Function

        Private Shared Function GetStyle(b As IXLBorder, side As Integer) As XLBorderStyleValues
            Return {b.LeftBorder, b.TopBorder, b.RightBorder, b.BottomBorder}(side)
        End Function

        Private Shared Sub SetStyle(b As IXLBorder, side As Integer, value As XLBorderStyleValues)
            Select Case side
                Case 0 : b.LeftBorder = value
                Case 1 : b.TopBorder = value
                Case 2 : b.RightBorder = value
                Case Else : b.BottomBorder = value
            End Select
        End Sub

        Private ReadOnly Property Current As XLBorderStyleValues
            Get
                Dim first = Sides().FirstOrDefault()
                Return If(first Is Nothing, XLBorderStyleValues.None, GetStyle(first.Item1.FirstCell().Style.Border, first.Item2))
            End Get
        End Property

        Private Sub Apply(value As XLBorderStyleValues)
            For Each s In Sides()
                SetStyle(s.Item1.Style.Border, s.Item2, value)
            Next
            range.Sheet.Book.Saved = False
        End Sub

        Public Property LineStyle As Object
            Get
                Dim style = Current
                Return If(style = XLBorderStyleValues.None, XlLineStyle.xlLineStyleNone, If(style = XLBorderStyleValues.Dotted, XlLineStyle.xlDot, XlLineStyle.xlContinuous))
            End Get
            Set(value As Object)
                Dim weight = If(Current = XLBorderStyleValues.Medium, XlBorderWeight.xlMedium, XlBorderWeight.xlThin)
                Apply(If(CInt(value) = XlLineStyle.xlLineStyleNone, XLBorderStyleValues.None, If(CInt(value) = XlLineStyle.xlDot, XLBorderStyleValues.Dotted,
                         If(weight = XlBorderWeight.xlMedium, XLBorderStyleValues.Medium, XLBorderStyleValues.Thin))))
            End Set
        End Property

        Public Property Weight As Object
            Get
                Return If(Current = XLBorderStyleValues.Medium, XlBorderWeight.xlMedium, XlBorderWeight.xlThin)
            End Get
            Set(value As Object)
                If Current = XLBorderStyleValues.Dotted Then Return
                Apply(If(CInt(value) = XlBorderWeight.xlMedium, XLBorderStyleValues.Medium, XLBorderStyleValues.Thin))
            End Set
        End Property

        Public Property Color As Object
            Get
                Dim first = Sides().FirstOrDefault()
                If first Is Nothing Then Return 0
                Dim b = first.Item1.FirstCell().Style.Border
                Return ToOle({b.LeftBorderColor, b.TopBorderColor, b.RightBorderColor, b.BottomBorderColor}(first.Item2))
            End Get
            Set(value As Object)
                Dim color = FromOle(value)
                For Each s In Sides()
                    Dim b = s.Item1.Style.Border
                    Select Case s.Item2
                        Case 0 : b.LeftBorderColor = color
                        Case 1 : b.TopBorderColor = color
                        Case 2 : b.RightBorderColor = color
                        Case Else : b.BottomBorderColor = color
                    End Select
                Next
            End Set
        End Property
    End Class

    ''' <summary>The data validation of a range; Add fails where one exists already, as in Excel.</summary>
    Public Class Validation
        Private ReadOnly range As Range

        Friend Sub New(range As Range)
            Me.range = range
        End Sub

        Private Function Touching() As List(Of IXLDataValidation)
            Dim ws = range.Sheet.Xl
            Dim area = ws.Range(range.R1, range.C1, range.R2, range.C2)
            Return ws.DataValidations.Where(Function(v) v.Ranges.Any(Function(r) r.Intersects(area))).ToList()
        End Function

        Private Function Current() As IXLDataValidation
            Dim found = Touching().FirstOrDefault()
            If found Is Nothing Then Throw New COMException("유효성 검사가 없습니다.", &H800A03EC)
            Return found
        End Function

        ''' <summary>A list (Formula1 "a,b,c"), or whole or decimal numbers compared with Formula1 (and Formula2).</summary>
        Public Sub Add(Type As XlDVType, Optional AlertStyle As Object = Nothing, Optional [Operator] As Object = Nothing, Optional Formula1 As Object = Nothing, Optional Formula2 As Object = Nothing)
            If Touching().Count > 0 Then Throw New COMException("Validation 클래스의 Add 메서드를 실행하지 못했습니다.", &H800A03EC)
            Dim v = range.Sheet.Xl.Range(range.R1, range.C1, range.R2, range.C2).CreateDataValidation()
            Dim first = CStr(Formula1).TrimStart("="c), second = If(Formula2 Is Nothing, "", CStr(Formula2).TrimStart("="c))
            If Type = XlDVType.xlValidateList Then
                If CStr(Formula1).StartsWith("=") Then v.List(first) Else v.List("""" & first & """")
            Else
                Dim rule = If(Type = XlDVType.xlValidateWholeNumber, v.WholeNumber, v.Decimal)
                Select Case If([Operator] Is Nothing, XlFormatConditionOperator.xlBetween, CType([Operator], XlFormatConditionOperator))
                    Case XlFormatConditionOperator.xlGreaterEqual : rule.EqualOrGreaterThan(first)
                    Case Else : rule.Between(first, second)
                End Select
            End If
            v.ErrorStyle = XLErrorStyle.Stop
            range.Sheet.Book.Saved = False
        End Sub

        Public Sub Delete()
            Dim found = Touching()
            range.Sheet.Xl.DataValidations.Delete(Function(v) found.Contains(v))
        End Sub

        Public Property IgnoreBlank As Boolean
            Get
                Return Current().IgnoreBlanks
            End Get
            Set(value As Boolean)
                Current().IgnoreBlanks = value
            End Set
        End Property

        Public Property InCellDropdown As Boolean
            Get
                Return Current().InCellDropdown
            End Get
            Set(value As Boolean)
                Current().InCellDropdown = value
            End Set
        End Property

        Public Property ShowInput As Boolean
            Get
                Return Current().ShowInputMessage
            End Get
            Set(value As Boolean)
                Current().ShowInputMessage = value
            End Set
        End Property

        Public Property ShowError As Boolean
            Get
                Return Current().ShowErrorMessage
            End Get
            Set(value As Boolean)
                Current().ShowErrorMessage = value
            End Set
        End Property

        Public Property InputTitle As String
            Get
                Return Current().InputTitle
            End Get
            Set(value As String)
                Current().InputTitle = value
            End Set
        End Property

        Public Property InputMessage As String
            Get
                Return Current().InputMessage
            End Get
            Set(value As String)
                Current().InputMessage = value
            End Set
        End Property

        Public Property ErrorTitle As String
            Get
                Return Current().ErrorTitle
            End Get
            Set(value As String)
                Current().ErrorTitle = value
            End Set
        End Property

        Public Property ErrorMessage As String
            Get
                Return Current().ErrorMessage
            End Get
            Set(value As String)
                Current().ErrorMessage = value
            End Set
        End Property
    End Class

    Public Class FormatConditions
        Private ReadOnly range As Range

        Friend Sub New(range As Range)
            Me.range = range
        End Sub

        ''' <summary>Removes the conditional formats that touch the range.</summary>
        Public Sub Delete()
            Dim ws = range.Sheet.Xl, area = ws.Range(range.R1, range.C1, range.R2, range.C2)
            ws.ConditionalFormats.Remove(Function(f) f.Ranges.Any(Function(r) r.Intersects(area)))
        End Sub
    End Class

End Namespace
