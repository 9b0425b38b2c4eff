' Stands in for Excel (Microsoft.Office.Interop.Excel), which is not here: a workbook, its sheets
' and defined names, held by ClosedXML; custom XML parts and sheet code names go through the
' Open XML package on open and save.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Packaging

Namespace Microsoft.Office.Interop.Excel

    Public Interface _Workbook
        Sub Activate()
    End Interface

    ''' <summary>An open workbook.</summary>
    Public Class Workbook
        Implements _Workbook

        Friend ReadOnly Xl As XLWorkbook
        Private ReadOnly app As Application
        Private nameValue As String, pathValue As String, isReadOnly As Boolean
        Private ReadOnly sheetObjects As New Dictionary(Of IXLWorksheet, Worksheet)
        Private ReadOnly codeNames As New Dictionary(Of IXLWorksheet, String)
        Private activeSheetValue As Worksheet
        Private savedTo As IO.MemoryStream
        Friend Selection As Range
        ''' <summary>The values that external references had when their sheet was copied here.</summary>
        Friend ReadOnly LinkValues As New Dictionary(Of Tuple(Of IXLWorksheet, Integer, Integer), XLCellValue)
        Friend ReadOnly Window As Window

        Public ReadOnly Property CustomXMLParts As New Microsoft.Office.Core.CustomXMLParts()
        Public Property Saved As Boolean = True

        Friend Sub New(app As Application, xl As XLWorkbook, name As String, path As String, isReadOnly As Boolean)
            Me.app = app : Me.Xl = xl : nameValue = name : pathValue = path : Me.isReadOnly = isReadOnly
            Window = New Window(Me)
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return app
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return nameValue
            End Get
        End Property

        ''' <summary>The full path, or the name while the workbook was never saved.</summary>
        Public ReadOnly Property FullName As String
            Get
                Return If(pathValue, nameValue)
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return If(pathValue Is Nothing, "", IO.Path.GetDirectoryName(pathValue))
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public ReadOnly Property Names As Names
            Get
                Return New Names(Me)
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                If activeSheetValue Is Nothing OrElse Not sheetObjects.ContainsKey(activeSheetValue.Xl) Then
                    activeSheetValue = Sheet(Xl.Worksheets.First(Function(w) w.Visibility = XLWorksheetVisibility.Visible))
                End If
                Return activeSheetValue
            End Get
        End Property

        Public Sub Activate() Implements _Workbook.Activate
            app.Activate(Me)
        End Sub

        ''' <summary>The one Worksheet object for a ClosedXML sheet, so that sheets compare with Is.</summary>
        Friend Function Sheet(xlSheet As IXLWorksheet) As Worksheet
            Dim found As Worksheet = Nothing
            If Not sheetObjects.TryGetValue(xlSheet, found) Then
                found = New Worksheet(Me, xlSheet)
                sheetObjects(xlSheet) = found
            End If
            Return found
        End Function

        Friend Sub Forget(sheet As Worksheet)
            sheetObjects.Remove(sheet.Xl)
        End Sub

        Friend Sub SetActiveSheet(sheet As Worksheet)
            Activate()
            If activeSheetValue Is sheet Then Return
            activeSheetValue = sheet
            app.OnSheetActivate(sheet)
        End Sub

        Friend Function CodeName(sheet As IXLWorksheet) As String
            Dim found As String = Nothing
            If Not codeNames.TryGetValue(sheet, found) Then
                Dim n = 1
                Do While codeNames.ContainsValue("Sheet" & n) : n += 1 : Loop
                found = "Sheet" & n
                codeNames(sheet) = found
            End If
            Return found
        End Function

        Friend Sub LoadCodeNames(byName As Dictionary(Of String, String))
            For Each s In Xl.Worksheets
                If byName.ContainsKey(s.Name) Then codeNames(s) = byName(s.Name)
            Next
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing)
            If SaveChanges IsNot Nothing AndAlso TypeOf SaveChanges IsNot Global.System.Reflection.Missing AndAlso CBool(SaveChanges) Then Save()
            app.Workbooks.Items.Remove(Me)
            app.Closed(Me)
            Xl.Dispose()
        End Sub

        Public Sub Save()
            If isReadOnly Then Throw New COMException("'" & nameValue & "'은(는) 읽기 전용입니다.", &H800A03EC)
            If pathValue Is Nothing Then Throw New COMException("저장할 경로가 없습니다.", &H800A03EC)
            Write(pathValue)
            Saved = True
        End Sub

        ''' <summary>Saves under a new path, which the workbook then has.</summary>
        Public Sub SaveAs(Filename As Object, Optional FileFormat As Object = Nothing)
            Dim path = IO.Path.GetFullPath(CStr(Filename))
            Write(path)
            pathValue = path : nameValue = IO.Path.GetFileName(path) : isReadOnly = False
            Saved = True
        End Sub

        Public Sub SaveCopyAs(Filename As Object)
            Write(IO.Path.GetFullPath(CStr(Filename)))
        End Sub

        Private Sub Write(path As String)
            Dim names = Xl.Worksheets.ToDictionary(Function(s) s.Name, Function(s) CodeName(s))
            Try
                ' ClosedXML reads the stream it last saved to at its next save, so that one stays open.
                savedTo = New IO.MemoryStream()
                Xl.SaveAs(savedTo)
                Using stream As New IO.MemoryStream()
                    stream.Write(savedTo.GetBuffer(), 0, CInt(savedTo.Length))
                    WorkbookPackage.Write(stream, path.EndsWith(".xlsm", StringComparison.OrdinalIgnoreCase), CustomXMLParts.Texts(), names)
                    IO.File.WriteAllBytes(path, stream.ToArray())
                End Using
            Catch ex As Exception When TypeOf ex IsNot COMException
                Throw New COMException("'" & path & "'에 저장할 수 없습니다. " & ex.Message, &H800A03EC)
            End Try
        End Sub

        Private Shared ReadOnly LinkPattern As New Regex("\[([^\]]+)\]")

        Private Iterator Function FormulaCells() As IEnumerable(Of IXLCell)
            For Each s In Xl.Worksheets
                For Each c In s.CellsUsed(XLCellsUsedOptions.Contents)
                    If c.HasFormula Then Yield c
                Next
            Next
        End Function

        ''' <summary>The names of the other workbooks that formulas refer to, or Nothing.</summary>
        Public Function LinkSources(Optional Type As Object = Nothing) As Object
            Dim found = FormulaCells().SelectMany(Function(c) LinkPattern.Matches(c.FormulaA1).Cast(Of Match)().Select(Function(m) m.Groups(1).Value)).Distinct(StringComparer.OrdinalIgnoreCase).ToArray()
            Return If(found.Length = 0, Nothing, CObj(found))
        End Function

        ''' <summary>Formulas that refer to the given workbook keep only their values.</summary>
        Public Sub BreakLink(Name As String, Type As XlLinkType)
            For Each c In FormulaCells().ToList()
                If c.FormulaA1.IndexOf("[" & Name & "]", StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                Dim value As XLCellValue = XLError.CellReference
                LinkValues.TryGetValue(Tuple.Create(c.Worksheet, c.Address.RowNumber, c.Address.ColumnNumber), value)
                c.Value = value
            Next
        End Sub
    End Class

    ''' <summary>A workbook's worksheets, in tab order.</summary>
    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly book As Workbook

        Friend Sub New(book As Workbook)
            Me.book = book
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return book.Xl.Worksheets.Count
            End Get
        End Property

        ''' <summary>By 1-based position or by name; a missing sheet throws COMException.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Dim found As IXLWorksheet = Nothing
                If TypeOf Index Is String Then
                    found = book.Xl.Worksheets.FirstOrDefault(Function(s) s.Name.Equals(CStr(Index), StringComparison.OrdinalIgnoreCase))
                ElseIf CInt(Index) >= 1 AndAlso CInt(Index) <= Count Then
                    found = book.Xl.Worksheet(CInt(Index))
                End If
                If found Is Nothing Then Throw New COMException("인덱스가 잘못되었습니다.", &H8002000B)
                Return book.Sheet(found)
            End Get
        End Property

        ''' <summary>A new sheet named SheetN, before the active sheet unless Before/After is given; it becomes active.</summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing) As Object
            Dim n = Count + 1
            Do While book.Xl.Worksheets.Any(Function(s) s.Name.Equals("Sheet" & n, StringComparison.OrdinalIgnoreCase)) : n += 1 : Loop
            Dim position = If(After IsNot Nothing, CType(After, Worksheet).Xl.Position + 1,
                              If(Before IsNot Nothing, CType(Before, Worksheet).Xl.Position, CType(book.ActiveSheet, Worksheet).Xl.Position))
            Dim sheet = book.Sheet(book.Xl.Worksheets.Add("Sheet" & n, position))
            book.Saved = False
            sheet.Activate()
            Return sheet
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return book.Xl.Worksheets.OrderBy(Function(s) s.Position).Select(Function(s) book.Sheet(s)).ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>The workbook's defined names.</summary>
    Public Class Names
        Implements IEnumerable

        Private ReadOnly book As Workbook

        Friend Sub New(book As Workbook)
            Me.book = book
        End Sub

        ''' <summary>RefersTo is a formula such as ="text" or ='Sheet'!$A$1.</summary>
        Public Function Add(Name As Object, RefersTo As Object, Optional Visible As Object = Nothing) As Name
            Dim text = CStr(RefersTo).TrimStart("="c)
            Dim existing As IXLDefinedName = Nothing
            If book.Xl.DefinedNames.TryGetValue(CStr(Name), existing) Then existing.SetRefersTo(text) Else existing = book.Xl.DefinedNames.Add(CStr(Name), text)
            If Visible IsNot Nothing AndAlso TypeOf Visible IsNot Global.System.Reflection.Missing Then existing.Visible = CBool(Visible)
            book.Saved = False
            Return New Name(book, existing)
        End Function

        ''' <summary>A missing name throws COMException.</summary>
        Public Function Item(Index As Object) As Name
            Dim found As IXLDefinedName = Nothing
            If Not book.Xl.DefinedNames.TryGetValue(CStr(Index), found) Then Throw New COMException("인덱스가 잘못되었습니다.", &H8002000B)
            Return New Name(book, found)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return book.Xl.DefinedNames.Select(Function(n) New Name(book, n)).ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>One defined name.</summary>
    Public Class Name
        Private ReadOnly book As Workbook
        Private ReadOnly xlName As IXLDefinedName

        Friend Sub New(book As Workbook, xlName As IXLDefinedName)
            Me.book = book : Me.xlName = xlName
        End Sub

        Public Property RefersTo As Object
            Get
                Return "=" & xlName.RefersTo
            End Get
            Set(value As Object)
                xlName.SetRefersTo(CStr(value).TrimStart("="c))
            End Set
        End Property

        ''' <summary>The range the name refers to; a name of a constant throws COMException.</summary>
        Public ReadOnly Property RefersToRange As Range
            Get
                Dim target = xlName.Ranges.FirstOrDefault()
                If target Is Nothing Then Throw New COMException("이름이 범위를 가리키지 않습니다.", &H800A03EC)
                Return Range.Of(book.Sheet(target.Worksheet), target)
            End Get
        End Property

        Public Sub Delete()
            xlName.Delete()
            book.Saved = False
        End Sub
    End Class

    ''' <summary>Reads and writes what ClosedXML does not keep: custom XML parts and sheet code names.</summary>
    Friend NotInheritable Class WorkbookPackage
        Public Shared Sub Read(bytes As Byte(), ByRef parts As List(Of String), ByRef codeNames As Dictionary(Of String, String))
            parts = New List(Of String) : codeNames = New Dictionary(Of String, String)
            Using package = SpreadsheetDocument.Open(New IO.MemoryStream(bytes), False)
                Dim wbPart = package.WorkbookPart
                For Each part In wbPart.CustomXmlParts
                    Using reader As New IO.StreamReader(part.GetStream())
                        parts.Add(reader.ReadToEnd())
                    End Using
                Next
                For Each s In wbPart.Workbook.Sheets.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Sheet)()
                    Dim sheetPart = TryCast(wbPart.GetPartById(s.Id), WorksheetPart)
                    Dim props = sheetPart?.Worksheet.SheetProperties
                    If props?.CodeName IsNot Nothing Then codeNames(s.Name) = props.CodeName.Value
                Next
            End Using
        End Sub

        Public Shared Sub Write(stream As IO.MemoryStream, macroEnabled As Boolean, parts As List(Of String), codeNames As Dictionary(Of String, String))
            Using package = SpreadsheetDocument.Open(stream, True)
                ' The package type follows the file's extension, also for a book loaded from the other type.
                package.ChangeDocumentType(If(macroEnabled, DocumentFormat.OpenXml.SpreadsheetDocumentType.MacroEnabledWorkbook, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook))
                Dim wbPart = package.WorkbookPart
                wbPart.DeleteParts(wbPart.CustomXmlParts.ToList())
                For Each partText In parts
                    Dim part = wbPart.AddCustomXmlPart(CustomXmlPartType.CustomXml)
                    Using writer As New IO.StreamWriter(part.GetStream(IO.FileMode.Create), New Global.System.Text.UTF8Encoding(False))
                        writer.Write(partText)
                    End Using
                Next
                For Each s In wbPart.Workbook.Sheets.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Sheet)()
                    Dim sheetPart = TryCast(wbPart.GetPartById(s.Id), WorksheetPart)
                    If sheetPart Is Nothing OrElse Not codeNames.ContainsKey(s.Name) Then Continue For
                    Dim sheet = sheetPart.Worksheet
                    If sheet.SheetProperties Is Nothing Then sheet.InsertAt(New DocumentFormat.OpenXml.Spreadsheet.SheetProperties(), 0)
                    sheet.SheetProperties.CodeName = codeNames(s.Name)
                    sheet.Save()
                Next
            End Using
        End Sub
    End Class

End Namespace
