' Stands in for Excel (Microsoft.Office.Interop.Excel), which is not here: a worksheet and what
' hangs on it (page setup, page breaks, pictures, hyperlinks, tables, charts), over ClosedXML.
' Charts are kept in memory only: ClosedXML does not write charts.
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel
Imports ClosedXML.Excel.Drawings

Namespace Microsoft.Office.Interop.Excel

    Public Interface _Worksheet
        Sub Activate()
        Sub Copy(Optional Before As Object = Nothing, Optional After As Object = Nothing)
        Sub Paste()
        ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
    End Interface

    ''' <summary>One worksheet.</summary>
    Public Class Worksheet
        Implements _Worksheet

        Friend ReadOnly Book As Workbook
        Friend ReadOnly Xl As IXLWorksheet
        Friend ReadOnly Charts As New ChartObjects()

        Friend Sub New(book As Workbook, xl As IXLWorksheet)
            Me.Book = book : Me.Xl = xl
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return Book
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Book.Application
            End Get
        End Property

        Public Property Name As String
            Get
                Return Xl.Name
            End Get
            Set(value As String)
                Xl.Name = value
                Book.Saved = False
            End Set
        End Property

        Public ReadOnly Property CodeName As String
            Get
                Return Book.CodeName(Xl)
            End Get
        End Property

        Public Property Visible As XlSheetVisibility
            Get
                Return If(Xl.Visibility = XLWorksheetVisibility.Visible, XlSheetVisibility.xlSheetVisible, CType(If(Xl.Visibility = XLWorksheetVisibility.Hidden, 0, 2), XlSheetVisibility))
            End Get
            Set(value As XlSheetVisibility)
                Xl.Visibility = If(value = XlSheetVisibility.xlSheetVisible, XLWorksheetVisibility.Visible, If(CInt(value) = 2, XLWorksheetVisibility.VeryHidden, XLWorksheetVisibility.Hidden))
            End Set
        End Property

        Public ReadOnly Property ProtectContents As Boolean
            Get
                Return Xl.IsProtected
            End Get
        End Property

        ''' <summary>
        ''' Only kept in memory in this stub and has no effect on the sheet, whereas in Excel this
        ''' setting controls whether page-break lines are drawn on the worksheet.
        ''' </summary>
        Public Property DisplayPageBreaks As Boolean

        ''' <summary>An address such as "A1", "A1:B2", "A:C" or "3:5", or two corner cells.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range Implements _Worksheet.Range
            Get
                Dim first = If(TypeOf Cell1 Is Range, CType(Cell1, Range), Excel.Range.Parse(Me, CStr(Cell1)))
                If Cell2 Is Nothing OrElse TypeOf Cell2 Is Global.System.Reflection.Missing Then Return first
                Dim second = If(TypeOf Cell2 Is Range, CType(Cell2, Range), Excel.Range.Parse(Me, CStr(Cell2)))
                Return New Range(Me, Math.Min(first.R1, second.R1), Math.Min(first.C1, second.C1), Math.Max(first.R2, second.R2), Math.Max(first.C2, second.C2))
            End Get
        End Property

        ''' <summary>sheet("A1") is sheet.Range("A1").</summary>
        Default Public ReadOnly Property Item(Address As String) As Range
            Get
                Return Range(Address)
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, Excel.Range.MaxRow, Excel.Range.MaxColumn)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, 1, 1, Excel.Range.MaxRow, Excel.Range.MaxColumn, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, 1, 1, Excel.Range.MaxRow, Excel.Range.MaxColumn, RangeKind.Columns)
            End Get
        End Property

        ''' <summary>From the first to the last cell with content or format; A1 on an empty sheet.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                Dim used = Xl.RangeUsed(XLCellsUsedOptions.All)
                Return If(used Is Nothing, New Range(Me, 1, 1, 1, 1), Excel.Range.Of(Me, used))
            End Get
        End Property

        Public Sub Activate() Implements _Worksheet.Activate
            Book.SetActiveSheet(Me)
        End Sub

        ''' <summary>The last visible sheet cannot be deleted.</summary>
        Public Sub Delete()
            If Xl.Visibility = XLWorksheetVisibility.Visible AndAlso Enumerable.Count(Book.Xl.Worksheets, Function(s) s.Visibility = XLWorksheetVisibility.Visible) = 1 Then
                Throw New COMException("통합 문서에는 표시된 워크시트가 하나 이상 있어야 합니다.", &H800A03EC)
            End If
            Dim wasActive = Book.ActiveSheet Is Me
            ' The sheet is removed at once without asking, whereas Excel first asks the user to
            ' confirm the deletion unless Application.DisplayAlerts is False.
            Xl.Delete()
            Book.Forget(Me)
            Book.Saved = False
            If wasActive Then Book.Application.OnSheetActivate(CType(Book.ActiveSheet, Worksheet))
        End Sub

        Public Sub Calculate()
            Xl.RecalculateAllFormulas()
        End Sub

        ''' <summary>Without Before/After the copy goes into a new workbook, which becomes active.</summary>
        Public Sub Copy(Optional Before As Object = Nothing, Optional After As Object = Nothing) Implements _Worksheet.Copy
            Dim anchor = CType(If(Before, After), Worksheet)
            Dim target As Workbook, position As Integer
            If anchor Is Nothing Then
                target = Book.Application.Workbooks.Add()
                target.Xl.Worksheet(1).Name = Guid.NewGuid().ToString("N").Substring(0, 30)
                position = 1
            Else
                target = anchor.Book
                position = anchor.Xl.Position + If(Before Is Nothing, 1, 0)
            End If
            Dim name = Xl.Name, n = 1
            Do While target.Xl.Worksheets.Any(Function(s) s.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
                n += 1 : name = Xl.Name & " (" & n & ")"
            Loop
            Dim copied = target.Sheet(Xl.CopyTo(target.Xl, name, position))
            If target IsNot Book Then LinkToSource(copied)
            For Each picture In Xl.Pictures
                picture.CopyTo(copied.Xl)
            Next
            If anchor Is Nothing Then target.Xl.Worksheet(2).Delete()
            target.Saved = False
            copied.Activate()
        End Sub

        Private Shared ReadOnly SheetReference As New Text.RegularExpressions.Regex("(?<![\w.\]])('(?:[^'\[]|'')(?:[^']|'')*'|[^\s'!:(),=+\-*/^&<>;\[\]""]+)!")

        ''' <summary>
        ''' As in Excel, a copy in another workbook refers to the other sheets of this one through
        ''' external references ('[1]Sheet'!A1, [1] naming this book), which keep the values they had at the copy.
        ''' </summary>
        Private Sub LinkToSource(copied As Worksheet)
            For Each cell In copied.Xl.CellsUsed(XLCellsUsedOptions.Contents).Where(Function(c) c.HasFormula).ToList()
                Dim parts = cell.FormulaA1.Split(""""c)
                For i = 0 To parts.Length - 1 Step 2
                    parts(i) = SheetReference.Replace(parts(i), Function(m)
                                                                   Dim sheetName = m.Groups(1).Value.Trim("'"c).Replace("''", "'")
                                                                   If sheetName.Equals(Xl.Name, StringComparison.OrdinalIgnoreCase) Then Return "'" & copied.Xl.Name.Replace("'", "''") & "'!"
                                                                   If Not copied.Book.LinkBooks.Contains(Book.Name) Then copied.Book.LinkBooks.Add(Book.Name)
                                                                   Return "'[" & (copied.Book.LinkBooks.IndexOf(Book.Name) + 1) & "]" & sheetName.Replace("'", "''") & "'!"
                                                               End Function)
                Next
                Dim linked = String.Join("""", parts)
                If linked = cell.FormulaA1 Then Continue For
                copied.Book.LinkValues(Tuple.Create(copied.Xl, cell.Address.RowNumber, cell.Address.ColumnNumber)) = Xl.Cell(cell.Address.RowNumber, cell.Address.ColumnNumber).Value
                cell.FormulaA1 = linked
            Next
        End Sub

        Public Sub Move(Optional Before As Object = Nothing, Optional After As Object = Nothing)
            Dim anchor = CType(If(Before, After), Worksheet)
            ' With neither Before nor After, anchor is Nothing and this line throws a
            ' NullReferenceException in this stub, whereas Excel moves the sheet into a new
            ' workbook.
            If anchor.Book IsNot Book Then
                Copy(Before, After)
                Delete()
                Return
            End If
            Xl.Position = anchor.Xl.Position + If(Before Is Nothing AndAlso anchor.Xl.Position < Xl.Position, 1, 0)
            Book.Saved = False
        End Sub

        ''' <summary>Pastes what Copy put on the clipboard at the selection.</summary>
        Public Sub Paste() Implements _Worksheet.Paste
            Dim at = If(Book.Selection IsNot Nothing AndAlso Book.Selection.Worksheet Is Me, Book.Selection, Range("A1"))
            Dim clip = Book.Application.Clipboard
            If TypeOf clip Is Shape Then
                CType(clip, Shape).Xl.CopyTo(Xl).MoveTo(Xl.Cell(at.R1, at.C1))
            ElseIf TypeOf clip Is Range Then
                CType(clip, Range).Copy(at)
            Else
                Throw New COMException("Worksheet 클래스의 Paste 메서드를 실행하지 못했습니다.", &H800A03EC)
            End If
            Book.Saved = False
        End Sub

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return New PageSetup(Me)
            End Get
        End Property

        Public ReadOnly Property HPageBreaks As HPageBreaks
            Get
                Return New HPageBreaks(Me)
            End Get
        End Property

        Public Sub ResetAllPageBreaks()
            Xl.PageSetup.RowBreaks.Clear()
            Xl.PageSetup.ColumnBreaks.Clear()
        End Sub

        Public ReadOnly Property Shapes As Shapes
            Get
                Return New Shapes(Me)
            End Get
        End Property

        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                Return New Hyperlinks(Me)
            End Get
        End Property

        Public ReadOnly Property ListObjects As ListObjects
            Get
                Return New ListObjects(Me)
            End Get
        End Property

        ''' <summary>
        ''' Takes no index here and always returns the whole collection, whereas Excel's
        ''' ChartObjects(Index) can also return a single chart object.
        ''' </summary>
        Public Function ChartObjects() As Object
            Return Charts
        End Function
    End Class

    ''' <summary>Print settings, kept in the file. Sizes are in points.</summary>
    Public Class PageSetup
        Private ReadOnly sheet As Worksheet
        Private ReadOnly Property Xl As IXLPageSetup
            Get
                Return sheet.Xl.PageSetup
            End Get
        End Property

        Friend Sub New(sheet As Worksheet)
            Me.sheet = sheet
        End Sub

        ''' <summary>An absolute address, or "" when none is set.</summary>
        Public Property PrintArea As String
            Get
                Dim area = Xl.PrintAreas.FirstOrDefault()
                Return If(area Is Nothing, "", Range.Of(sheet, area).Address())
            End Get
            Set(value As String)
                Xl.PrintAreas.Clear()
                If Not String.IsNullOrEmpty(value) Then Xl.PrintAreas.Add(value.Replace("$", ""))
            End Set
        End Property

        ''' <summary>Rows such as "$1:$2", or "".</summary>
        Public Property PrintTitleRows As String
            Get
                Return If(Xl.FirstRowToRepeatAtTop = 0, "", "$" & Xl.FirstRowToRepeatAtTop & ":$" & Xl.LastRowToRepeatAtTop)
            End Get
            Set(value As String)
                Dim rows = value.Replace("$", "").Split(":"c)
                If value <> "" Then Xl.SetRowsToRepeatAtTop(CInt(rows(0)), CInt(rows(rows.Length - 1))) : Return
                ' ClosedXML takes no row 0; its own setters clear the rows.
                For Each rowProperty In {"FirstRowToRepeatAtTop", "LastRowToRepeatAtTop"} : Xl.GetType().GetProperty(rowProperty).SetValue(Xl, 0) : Next
            End Set
        End Property

        Public Property Orientation As XlPageOrientation
            Get
                Return If(Xl.PageOrientation = ClosedXML.Excel.XLPageOrientation.Landscape, XlPageOrientation.xlLandscape, XlPageOrientation.xlPortrait)
            End Get
            Set(value As XlPageOrientation)
                Xl.PageOrientation = If(value = XlPageOrientation.xlLandscape, ClosedXML.Excel.XLPageOrientation.Landscape, ClosedXML.Excel.XLPageOrientation.Portrait)
            End Set
        End Property

        ''' <summary>Excel's paper numbers are the file's (9 = A4, 8 = A3).</summary>
        Public Property PaperSize As XlPaperSize
            Get
                Return CType(CInt(Xl.PaperSize), XlPaperSize)
            End Get
            Set(value As XlPaperSize)
                Xl.PaperSize = CType(CInt(value), ClosedXML.Excel.XLPaperSize)
            End Set
        End Property

        ''' <summary>A percentage, or False to fit to FitToPagesWide/Tall.</summary>
        Public Property Zoom As Object
            Get
                Return If(Xl.PagesWide > 0 OrElse Xl.PagesTall > 0, CObj(False), Xl.Scale)
            End Get
            Set(value As Object)
                If TypeOf value Is Boolean Then
                    If Not CBool(value) AndAlso Xl.PagesWide = 0 AndAlso Xl.PagesTall = 0 Then Xl.PagesWide = 1 : Xl.PagesTall = 1
                Else
                    Xl.PagesWide = 0 : Xl.PagesTall = 0 : Xl.Scale = CInt(value)
                End If
            End Set
        End Property

        Public Property FitToPagesWide As Object
            Get
                Return If(Xl.PagesWide = 0, CObj(False), Xl.PagesWide)
            End Get
            Set(value As Object)
                Xl.PagesWide = If(TypeOf value Is Boolean, 0, CInt(value))
            End Set
        End Property

        Public Property FitToPagesTall As Object
            Get
                Return If(Xl.PagesTall = 0, CObj(False), Xl.PagesTall)
            End Get
            Set(value As Object)
                Xl.PagesTall = If(TypeOf value Is Boolean, 0, CInt(value))
            End Set
        End Property

        Public Property LeftMargin As Double
            Get
                Return Xl.Margins.Left * 72
            End Get
            Set(value As Double)
                Xl.Margins.Left = value / 72
            End Set
        End Property

        Public Property RightMargin As Double
            Get
                Return Xl.Margins.Right * 72
            End Get
            Set(value As Double)
                Xl.Margins.Right = value / 72
            End Set
        End Property

        Public Property TopMargin As Double
            Get
                Return Xl.Margins.Top * 72
            End Get
            Set(value As Double)
                Xl.Margins.Top = value / 72
            End Set
        End Property

        Public Property BottomMargin As Double
            Get
                Return Xl.Margins.Bottom * 72
            End Get
            Set(value As Double)
                Xl.Margins.Bottom = value / 72
            End Set
        End Property

        Public Property HeaderMargin As Double
            Get
                Return Xl.Margins.Header * 72
            End Get
            Set(value As Double)
                Xl.Margins.Header = value / 72
            End Set
        End Property

        Public Property FooterMargin As Double
            Get
                Return Xl.Margins.Footer * 72
            End Get
            Set(value As Double)
                Xl.Margins.Footer = value / 72
            End Set
        End Property

        Public Property CenterHorizontally As Boolean
            Get
                Return Xl.CenterHorizontally
            End Get
            Set(value As Boolean)
                Xl.CenterHorizontally = value
            End Set
        End Property

        Public Property CenterVertically As Boolean
            Get
                Return Xl.CenterVertically
            End Get
            Set(value As Boolean)
                Xl.CenterVertically = value
            End Set
        End Property

        Public Property PrintGridlines As Boolean
            Get
                Return Xl.ShowGridlines
            End Get
            Set(value As Boolean)
                Xl.ShowGridlines = value
            End Set
        End Property

        Public Property PrintHeadings As Boolean
            Get
                Return Xl.ShowRowAndColumnHeadings
            End Get
            Set(value As Boolean)
                Xl.ShowRowAndColumnHeadings = value
            End Set
        End Property

        Public Property LeftHeader As String
            Get
                Return Text(Xl.Header.Left)
            End Get
            Set(value As String)
                SetText(Xl.Header.Left, value)
            End Set
        End Property

        Public Property CenterHeader As String
            Get
                Return Text(Xl.Header.Center)
            End Get
            Set(value As String)
                SetText(Xl.Header.Center, value)
            End Set
        End Property

        Public Property RightHeader As String
            Get
                Return Text(Xl.Header.Right)
            End Get
            Set(value As String)
                SetText(Xl.Header.Right, value)
            End Set
        End Property

        Public Property CenterFooter As String
            Get
                Return Text(Xl.Footer.Center)
            End Get
            Set(value As String)
                SetText(Xl.Footer.Center, value)
            End Set
        End Property

        Private Shared Function Text(item As IXLHFItem) As String
            Return If(item.GetText(XLHFOccurrence.OddPages), "")
        End Function

        Private Shared Sub SetText(item As IXLHFItem, value As String)
            item.Clear(XLHFOccurrence.AllPages)
            If Not String.IsNullOrEmpty(value) Then item.AddText(value, XLHFOccurrence.AllPages)
        End Sub
    End Class

    ''' <summary>The manual page breaks above rows.</summary>
    Public Class HPageBreaks
        Implements IEnumerable

        Private ReadOnly sheet As Worksheet

        Friend Sub New(sheet As Worksheet)
            Me.sheet = sheet
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return sheet.Xl.PageSetup.RowBreaks.Count
            End Get
        End Property

        ''' <summary>A break above the row of Before.</summary>
        Public Function Add(Before As Object) As HPageBreak
            Dim row = CType(Before, Range).R1
            If Not sheet.Xl.PageSetup.RowBreaks.Contains(row - 1) Then sheet.Xl.PageSetup.AddHorizontalPageBreak(row - 1)
            Return New HPageBreak(sheet, row)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return sheet.Xl.PageSetup.RowBreaks.OrderBy(Function(b) b).Select(Function(b) New HPageBreak(sheet, b + 1)).ToList().GetEnumerator()
        End Function
    End Class

    Public Class HPageBreak
        Private ReadOnly sheet As Worksheet, row As Integer

        Friend Sub New(sheet As Worksheet, row As Integer)
            Me.sheet = sheet : Me.row = row
        End Sub

        ''' <summary>The first cell below the break.</summary>
        Public ReadOnly Property Location As Range
            Get
                Return New Range(sheet, row, 1, row, 1)
            End Get
        End Property
    End Class

    ''' <summary>The sheet's pictures.</summary>
    Public Class Shapes
        Implements IEnumerable

        Private ReadOnly sheet As Worksheet

        Friend Sub New(sheet As Worksheet)
            Me.sheet = sheet
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return sheet.Xl.Pictures.Count
            End Get
        End Property

        ''' <summary>1-based.</summary>
        Public Function Item(Index As Object) As Shape
            Return New Shape(sheet, sheet.Xl.Pictures.ElementAt(CInt(Index) - 1))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return sheet.Xl.Pictures.Select(Function(p) New Shape(sheet, p)).ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A picture; positions and sizes in points.</summary>
    Public Class Shape
        Private ReadOnly sheet As Worksheet
        Friend ReadOnly Xl As IXLPicture

        Friend Sub New(sheet As Worksheet, xl As IXLPicture)
            Me.sheet = sheet : Me.Xl = xl
        End Sub

        ''' <summary>msoPicture.</summary>
        Public ReadOnly Property Type As Integer
            Get
                Return 13
            End Get
        End Property

        ''' <summary>
        ''' Only stored in this stub, so setting Width or Height never changes the other, whereas in
        ''' Excel msoTrue makes a change to one dimension scale the other with it.
        ''' </summary>
        Public Property LockAspectRatio As Integer

        Public Property Placement As XlPlacement
            Get
                Return If(Xl.Placement = XLPicturePlacement.MoveAndSize, XlPlacement.xlMoveAndSize, If(Xl.Placement = XLPicturePlacement.Move, XlPlacement.xlMove, CType(3, XlPlacement)))
            End Get
            Set(value As XlPlacement)
                Xl.Placement = If(value = XlPlacement.xlMoveAndSize, XLPicturePlacement.MoveAndSize, If(value = XlPlacement.xlMove, XLPicturePlacement.Move, XLPicturePlacement.FreeFloating))
            End Set
        End Property

        Public Property Left As Single
            Get
                Return CSng(sheet.Cells(1, Xl.TopLeftCell.Address.ColumnNumber).Left + Xl.Left * 0.75)
            End Get
            Set(value As Single)
                MoveTo(value, Top)
            End Set
        End Property

        Public Property Top As Single
            Get
                Return CSng(sheet.Cells(Xl.TopLeftCell.Address.RowNumber, 1).Top + Xl.Top * 0.75)
            End Get
            Set(value As Single)
                MoveTo(Left, value)
            End Set
        End Property

        Public Property Width As Single
            Get
                Return CSng(Xl.Width * 0.75)
            End Get
            Set(value As Single)
                Xl.Width = CInt(value / 0.75)
            End Set
        End Property

        Public Property Height As Single
            Get
                Return CSng(Xl.Height * 0.75)
            End Get
            Set(value As Single)
                Xl.Height = CInt(value / 0.75)
            End Set
        End Property

        Public ReadOnly Property TopLeftCell As Range
            Get
                Return New Range(sheet, Xl.TopLeftCell.Address.RowNumber, Xl.TopLeftCell.Address.ColumnNumber, Xl.TopLeftCell.Address.RowNumber, Xl.TopLeftCell.Address.ColumnNumber)
            End Get
        End Property

        ''' <summary>The cell under the bottom-right corner.</summary>
        Public ReadOnly Property BottomRightCell As Range
            Get
                Dim right = Left + Width, bottom = Top + Height, row = 1, column = 1
                Do While sheet.Cells(row + 1, 1).Top < bottom : row += 1 : Loop
                Do While sheet.Cells(1, column + 1).Left < right : column += 1 : Loop
                Return New Range(sheet, row, column, row, column)
            End Get
        End Property

        Private Sub MoveTo(left As Double, top As Double)
            Dim row = 1, column = 1
            Do While sheet.Cells(row + 1, 1).Top <= top : row += 1 : Loop
            Do While sheet.Cells(1, column + 1).Left <= left : column += 1 : Loop
            Dim cell As Range = sheet.Cells(row, column)
            Xl.MoveTo(sheet.Xl.Cell(row, column), CInt((left - cell.Left) / 0.75), CInt((top - cell.Top) / 0.75))
        End Sub

        Public Sub Copy()
            sheet.Application.Clipboard = Me
        End Sub

        Public Sub Delete()
            Xl.Delete()
        End Sub
    End Class

    ''' <summary>The sheet's hyperlinks.</summary>
    Public Class Hyperlinks
        Private ReadOnly sheet As Worksheet

        Friend Sub New(sheet As Worksheet)
            Me.sheet = sheet
        End Sub

        ''' <summary>A link to a file or URL (Address), or to a place in the workbook (SubAddress).</summary>
        Public Sub Add(Anchor As Object, Address As String, Optional SubAddress As Object = Nothing, Optional ScreenTip As Object = Nothing, Optional TextToDisplay As Object = Nothing)
            Dim cell = sheet.Xl.Cell(CType(Anchor, Range).R1, CType(Anchor, Range).C1)
            Dim link = If(String.IsNullOrEmpty(Address), New XLHyperlink(CStr(SubAddress)), New XLHyperlink(New Uri(IO.Path.GetFullPath(Address))))
            ' ScreenTip is ignored in this stub and nothing is returned, whereas Excel sets
            ' ScreenTip as the link's tooltip and returns the new Hyperlink object.
            cell.SetHyperlink(link)
            cell.Value = If(TextToDisplay Is Nothing, If(String.IsNullOrEmpty(Address), CStr(SubAddress), Address), CStr(TextToDisplay))
            sheet.Book.Saved = False
        End Sub
    End Class

    ''' <summary>The sheet's tables.</summary>
    Public Class ListObjects
        Private ReadOnly sheet As Worksheet

        Friend Sub New(sheet As Worksheet)
            Me.sheet = sheet
        End Sub

        ''' <summary>1-based; a missing table throws COMException.</summary>
        Default Public ReadOnly Property Item(Index As Object) As ListObject
            Get
                If CInt(Index) < 1 OrElse CInt(Index) > sheet.Xl.Tables.Count() Then Throw New COMException("인덱스가 잘못되었습니다.", &H8002000B)
                Return New ListObject(sheet, sheet.Xl.Tables.ElementAt(CInt(Index) - 1))
            End Get
        End Property

        ''' <summary>A table over Source, whose first row holds the headers.</summary>
        Public Function Add(SourceType As XlListObjectSourceType, Source As Object, Optional LinkSource As Object = Nothing, Optional XlListObjectHasHeaders As XlYesNoGuess = XlYesNoGuess.xlYes) As ListObject
            ' SourceType, LinkSource and XlListObjectHasHeaders are ignored here, so the first row
            ' of Source always becomes the header row, whereas Excel uses XlListObjectHasHeaders
            ' to decide whether that row holds headers.
            Dim r = CType(Source, Range)
            Return New ListObject(sheet, sheet.Xl.Range(r.R1, r.C1, r.R2, r.C2).CreateTable())
        End Function
    End Class

    Public Class ListObject
        Private ReadOnly sheet As Worksheet
        Private ReadOnly table As IXLTable

        Friend Sub New(sheet As Worksheet, table As IXLTable)
            Me.sheet = sheet : Me.table = table
        End Sub

        Public Property Name As String
            Get
                Return table.Name
            End Get
            Set(value As String)
                table.Name = value
            End Set
        End Property

        Public Property TableStyle As Object
            Get
                Return table.Theme.Name
            End Get
            Set(value As Object)
                table.Theme = XLTableTheme.FromName(CStr(value))
            End Set
        End Property

        Public ReadOnly Property HeaderRowRange As Range
            Get
                Return Range.Of(sheet, table.HeadersRow().AsRange())
            End Get
        End Property

        ''' <summary>Turns the table back into plain cells; the contents stay.</summary>
        Public Sub Unlist()
            sheet.Xl.Tables.Remove(table.Name)
        End Sub
    End Class

    ''' <summary>The sheet's charts (memory only).</summary>
    Public Class ChartObjects
        Private ReadOnly items As New List(Of ChartObject)

        ''' <summary>
        ''' Left, Top, Width and Height are ignored in this stub, so the chart has no position or
        ''' size, whereas Excel places and sizes the new chart object from these four values in
        ''' points.
        ''' </summary>
        Public Function Add(Left As Double, Top As Double, Width As Double, Height As Double) As ChartObject
            Dim item As New ChartObject()
            items.Add(item)
            Return item
        End Function
    End Class

    Public Class ChartObject
        Public ReadOnly Property Chart As New Chart()
    End Class

    Public Class Chart
        Private ReadOnly series As New SeriesCollection()
        Private ReadOnly axisList As New Dictionary(Of XlAxisType, Axis)

        Public Property ChartType As XlChartType
        Public Property HasTitle As Boolean
        Public ReadOnly Property ChartTitle As New ChartTitle()

        Public Function SeriesCollection() As Object
            Return series
        End Function

        Public Function Axes(Type As XlAxisType) As Object
            If Not axisList.ContainsKey(Type) Then axisList(Type) = New Axis()
            Return axisList(Type)
        End Function
    End Class

    Public Class ChartTitle
        Public Property Text As String
    End Class

    Public Class Axis
        Public Property HasTitle As Boolean
        Public ReadOnly Property AxisTitle As New ChartTitle()
    End Class

    Public Class SeriesCollection
        Private ReadOnly items As New List(Of Series)

        Public Function NewSeries() As Series
            Dim item As New Series()
            items.Add(item)
            Return item
        End Function
    End Class

    Public Class Series
        Public Property Name As String
        Public Property XValues As Object
        Public Property Values As Object
    End Class

End Namespace
