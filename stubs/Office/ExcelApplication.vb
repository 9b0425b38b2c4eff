' Stands in for Excel (Microsoft.Office.Interop.Excel), which is not here: the application, its
' workbook list, window and events. Workbooks live in memory over ClosedXML.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' The Excel application. CreateObject("Excel.Application") makes one. The host hands in its
    ''' main window handle through Hwnd; resizing that window raises WindowResize.
    ''' </summary>
    <ComVisible(True), ProgId("Excel.Application")>
    Public Class Application
        Private ReadOnly books As New Workbooks(Me)
        Private hostHandle As Integer
        Private active As Workbook

        Public Event WorkbookActivate(Wb As Workbook)
        Public Event SheetActivate(Sh As Object)
        Public Event SheetChange(Sh As Object, Target As Range)
        Public Event WindowResize(Wb As Workbook, Wn As Window)

        Public Property EnableEvents As Boolean = True
        Public Property ScreenUpdating As Boolean = True
        Public Property DisplayAlerts As Boolean = True
        Public Property PrintCommunication As Boolean = True
        Public Property Calculation As XlCalculation = XlCalculation.xlCalculationAutomatic
        ''' <summary>The status bar text, or False for Excel's own.</summary>
        Public Property StatusBar As Object = False
        ''' <summary>msoAutomationSecurity as an Integer (1 = low, 3 = force disable).</summary>
        Public Property AutomationSecurity As Integer = 1
        Public ReadOnly Property CommandBars As New Microsoft.Office.Core.CommandBars()
        Public ReadOnly Property WorksheetFunction As New WorksheetFunction()

        ''' <summary>What Copy put on the clipboard: a Range or a Shape.</summary>
        Friend Clipboard As Object

        ''' <summary>The host's main window handle; its Resize raises WindowResize.</summary>
        Public Property Hwnd As Integer
            Get
                Return hostHandle
            End Get
            Set(value As Integer)
                hostHandle = value
                ' Excel's Hwnd is read-only and gives Excel's own window. Here the host sets it,
                ' and Control.FromHandle finds only a Windows Forms control of this process, so
                ' any other handle never raises WindowResize. Each set adds one more Resize
                ' handler.
                Dim host = Control.FromHandle(New IntPtr(value))
                If host IsNot Nothing Then AddHandler host.Resize, Sub() If EnableEvents AndAlso active IsNot Nothing Then RaiseEvent WindowResize(active, active.Window)
            End Set
        End Property

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return books
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return active
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return If(active Is Nothing, Nothing, active.ActiveSheet)
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return If(active Is Nothing, Nothing, active.Window)
            End Get
        End Property

        ''' <summary>0 or False empties the clipboard.</summary>
        Public Property CutCopyMode As Object
            Get
                ' This gives xlCopy while anything is held and never gives xlCut. Range.Cut here
                ' moves the cells at once and empties the clipboard, whereas Excel holds a cut
                ' until it is pasted.
                Return If(Clipboard Is Nothing, CObj(False), XlCutCopyMode.xlCopy)
            End Get
            Set(value As Object)
                If Not CBool(value) Then Clipboard = Nothing
            End Set
        End Property

        Public Sub Calculate()
            For Each book As Workbook In books
                ' Every formula of every open book is recalculated, where Excel's Calculate redoes
                ' only what is out of date. CalculateFull and CalculateFullRebuild below do
                ' exactly this too.
                book.Xl.RecalculateAllFormulas()
            Next
        End Sub

        Public Sub CalculateFull()
            Calculate()
        End Sub

        Public Sub CalculateFullRebuild()
            Calculate()
        End Sub

        ''' <summary>There is no VBA here, so no macro can run.</summary>
        Public Function Run(Macro As Object, Optional Arg1 As Object = Nothing, Optional Arg2 As Object = Nothing, Optional Arg3 As Object = Nothing,
                            Optional Arg4 As Object = Nothing, Optional Arg5 As Object = Nothing, Optional Arg6 As Object = Nothing) As Object
            Throw New COMException("'" & CStr(Macro) & "' 매크로를 실행할 수 없습니다. 이 통합 문서에서 매크로를 사용할 수 없거나 모든 매크로가 비활성화되었을 수 있습니다.", &H800A03EC)
        End Function

        ''' <summary>Type 8 asks for a range address on the active sheet; cancel gives False.</summary>
        Public Function InputBox(Prompt As String, Optional Title As Object = Nothing, Optional Type As Object = Nothing) As Object
            Dim answer = Interaction.InputBox(Prompt, If(Title Is Nothing, "Microsoft Excel", CStr(Title)))
            If answer = "" Then Return False
            ' Any Type other than 8 returns the text as typed. Excel's InputBox would return a
            ' number for Type 1 and a Boolean for Type 4.
            If Type Is Nothing OrElse CInt(Type) <> 8 Then Return answer
            Dim sheet = CType(ActiveSheet, Worksheet), bang = answer.LastIndexOf("!"c)
            If bang > 0 Then
                sheet = CType(active.Worksheets(answer.Substring(0, bang).Trim("'"c).Replace("''", "'")), Worksheet)
                answer = answer.Substring(bang + 1)
            End If
            Return sheet.Range(answer)
        End Function

        ''' <summary>The overlap of two ranges on one sheet, or Nothing.</summary>
        Public Function Intersect(Arg1 As Range, Arg2 As Range) As Range
            ' Ranges on different sheets give Nothing here; Excel raises an error for them.
            If Arg1.Worksheet IsNot Arg2.Worksheet Then Return Nothing
            Dim r1 = Math.Max(Arg1.R1, Arg2.R1), c1 = Math.Max(Arg1.C1, Arg2.C1), r2 = Math.Min(Arg1.R2, Arg2.R2), c2 = Math.Min(Arg1.C2, Arg2.C2)
            Return If(r1 > r2 OrElse c1 > c2, Nothing, New Range(Arg1.Worksheet, r1, c1, r2, c2))
        End Function

        Friend Sub Activate(book As Workbook)
            If active Is book Then Return
            active = book
            If book IsNot Nothing AndAlso EnableEvents Then RaiseEvent WorkbookActivate(book)
        End Sub

        Friend Sub Closed(book As Workbook)
            If active IsNot book Then Return
            active = Nothing
            If books.Count > 0 Then Activate(books(books.Count))
        End Sub

        Friend Sub OnSheetActivate(sheet As Worksheet)
            If EnableEvents Then RaiseEvent SheetActivate(sheet)
        End Sub

        Friend Sub OnSheetChange(target As Range)
            target.Worksheet.Book.Saved = False
            If EnableEvents Then RaiseEvent SheetChange(target.Worksheet, target)
        End Sub
    End Class

    ''' <summary>The open workbooks, in the order they were opened.</summary>
    Public Class Workbooks
        Implements IEnumerable

        Private ReadOnly app As Application
        Friend ReadOnly Items As New List(Of Workbook)
        Private created As Integer

        Friend Sub New(app As Application)
            Me.app = app
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        ''' <summary>By 1-based position or by name; a missing one throws COMException.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                If TypeOf Index Is String Then
                    Dim found = Items.FirstOrDefault(Function(b) b.Name.Equals(CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found IsNot Nothing Then Return found
                ElseIf CInt(Index) >= 1 AndAlso CInt(Index) <= Items.Count Then
                    Return Items(CInt(Index) - 1)
                End If
                Throw New COMException("인덱스가 잘못되었습니다.", &H8002000B)
            End Get
        End Property

        ''' <summary>A new workbook with one empty sheet.</summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            ' Template is ignored, where Excel would open a copy of a template file or make a
            ' sheet of the given type.
            created += 1
            Dim xl As New ClosedXML.Excel.XLWorkbook()
            xl.AddWorksheet("Sheet1")
            Return Opened(New Workbook(app, xl, "Book" & created, Nothing, False))
        End Function

        ''' <summary>Loads an .xlsx/.xlsm file (an open one is returned as it is).</summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing, Optional Format As Object = Nothing,
                             Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing, Optional IgnoreReadOnlyRecommended As Object = Nothing,
                             Optional Origin As Object = Nothing, Optional Delimiter As Object = Nothing, Optional Editable As Object = Nothing, Optional Notify As Object = Nothing,
                             Optional Converter As Object = Nothing, Optional AddToMru As Object = Nothing, Optional Local As Object = Nothing, Optional CorruptLoad As Object = Nothing) As Workbook
            Dim path = IO.Path.GetFullPath(Filename)
            Dim existing = Items.FirstOrDefault(Function(b) String.Equals(b.FullName, path, StringComparison.OrdinalIgnoreCase))
            If existing IsNot Nothing Then
                app.Activate(existing)
                Return existing
            End If
            If Not IO.File.Exists(path) Then Throw New COMException("'" & path & "'을(를) 찾을 수 없습니다.", &H800A03EC)
            ' Only ReadOnly is read from the optional arguments. Password, UpdateLinks and the
            ' rest are ignored, though Excel acts on them.
            Dim isReadOnly = [ReadOnly] IsNot Nothing AndAlso TypeOf [ReadOnly] IsNot Global.System.Reflection.Missing AndAlso CBool([ReadOnly])
            Dim xl As ClosedXML.Excel.XLWorkbook
            Dim parts As List(Of String), codeNames As Dictionary(Of String, String)
            Try
                Dim bytes = IO.File.ReadAllBytes(path)
                xl = New ClosedXML.Excel.XLWorkbook(New IO.MemoryStream(bytes))
                ' Recalculated on open, as Excel does, so that later edits reach the saved formulas.
                xl.RecalculateAllFormulas()
                WorkbookPackage.Read(bytes, parts, codeNames)
            Catch ex As Exception
                Throw New COMException("'" & IO.Path.GetFileName(path) & "' 파일을 열 수 없습니다. " & ex.Message, &H800A03EC)
            End Try
            Dim book As New Workbook(app, xl, IO.Path.GetFileName(path), path, isReadOnly)
            book.CustomXMLParts.Load(parts)
            book.LoadCodeNames(codeNames)
            Return Opened(book)
        End Function

        Private Function Opened(book As Workbook) As Workbook
            Items.Add(book)
            app.Activate(book)
            Return book
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A workbook's window: view settings, and Zoom = True fits the selection to the host window.</summary>
    Public Class Window
        Private ReadOnly book As Workbook
        Private zoomValue As Object = 100

        Friend Sub New(book As Workbook)
            Me.book = book
        End Sub

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return book.ActiveSheet
            End Get
        End Property

        Public Property ScrollRow As Integer = 1
        Public Property ScrollColumn As Integer = 1
        Public Property SplitRow As Integer
        Public Property FreezePanes As Boolean
        Public Property DisplayGridlines As Boolean = True

        ''' <summary>A percentage; True fits the selected range into the host window.</summary>
        Public Property Zoom As Object
            Get
                Return zoomValue
            End Get
            Set(value As Object)
                If TypeOf value IsNot Boolean Then zoomValue = value : Return
                If Not CBool(value) Then Return
                Dim host = Control.FromHandle(New IntPtr(book.Application.Hwnd)), selection = book.Selection
                If host Is Nothing OrElse selection Is Nothing Then Return
                ' Points to pixels at 96 dpi.
                Dim fit = Math.Min(host.ClientSize.Width / (selection.Width * 4 / 3), host.ClientSize.Height / (selection.Height * 4 / 3))
                zoomValue = CInt(Math.Max(10, Math.Min(400, Math.Floor(fit * 100))))
            End Set
        End Property
    End Class

    ''' <summary>Worksheet functions called from code.</summary>
    Public Class WorksheetFunction
        ''' <summary>The number of non-empty cells.</summary>
        Public Function CountA(Arg1 As Object) As Double
            Dim r = CType(Arg1, Range)
            ' Only one Range is taken. Excel's CountA accepts up to 30 arguments and also counts
            ' plain values.
            Return r.Worksheet.Xl.Range(r.R1, r.C1, r.R2, r.C2).CellsUsed(ClosedXML.Excel.XLCellsUsedOptions.Contents).Count()
        End Function
    End Class

End Namespace
