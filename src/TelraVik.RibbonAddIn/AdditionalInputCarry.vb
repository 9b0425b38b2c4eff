' Records each worksheet's cells (address, value type, value, formula) as a baseline in one
' workbook custom XML part, and marks the cells that a template catalog lists as user inputs. When
' the workbook is rebuilt from another template selection, ChangeSelection reads that baseline (or
' builds one from the old template through LegacyBaseline), creates the new workbook, and hands
' both to Apply. Apply compares the live sheets with the baseline, copies edited input values to
' uniquely matching input cells in the new workbook, and lists every change on a review sheet.
' Changes that could not be copied are stored under a pending element and are offered again on the
' next run until the review sheet marks them as settled. Every reader and writer shares the single
' XML part selected by NamespaceUri, and WriteXml always replaces that part as a whole.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Xml.Linq
Imports Microsoft.Office.Interop.Excel

Friend NotInheritable Class AdditionalInputCarry
    ''' <summary>
    ''' ReadXml and WriteXml select the baseline part by this namespace, and every element they
    ''' build or query is qualified with it.
    ''' </summary>
    Private Const NamespaceUri As String = "urn:telravik:additional-input-baseline:1"
    ''' <summary>
    ''' WriteReview creates the review sheet under this name. Snapshot passes in CaptureBaseline and
    ''' Apply skip it, so the review never becomes baseline data or a change, and Apply reads
    ''' settled ids back from it.
    ''' </summary>
    Private Const ReviewName As String = "입력승계 확인"
    Private Shared ReadOnly Ns As XNamespace = NamespaceUri
    Private Shared ReadOnly RefPattern As New System.Text.RegularExpressions.Regex("(?<![A-Za-z0-9_])\$?[A-Z]{1,3}\$?[1-9][0-9]*(?![A-Za-z0-9_])")

    ''' <summary>
    ''' Converts a 1-based column to letters in bijective base 26. For column 28, col becomes 27, 27
    ''' Mod 26 = 1 gives "B", and 27 \ 26 = 1; that 1 becomes 0, giving "A", so the result is "AB"
    ''' followed by the row.
    ''' </summary>
    Private Shared Function CellAddress(row As Integer, col As Integer) As String
        Dim letters As String = ""
        Do While col > 0
            col -= 1
            letters = ChrW(&H41 + col Mod 26) & letters
            col \= 26
        Loop
        Return letters & row.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Builds one cell record. Nothing maps to "blank", String to "text", Boolean to "bool", and
    ''' any other value to "number".
    ''' </summary>
    Private Shared Function Record(address As String,
                                   formula As Object,
                                   value As Object) As XElement
        Dim formulaText As String = Convert.ToString(formula)
        Dim type As String = If(value Is Nothing, "blank", If(TypeOf value Is String, "text", If(TypeOf value Is Boolean, "bool", "number")))
        ' The invariant culture makes the text parse back exactly in ValueOf, whatever the user's
        ' locale.
        Dim valueText As String = If(value Is Nothing, "", Convert.ToString(value, CultureInfo.InvariantCulture))
        If type = "text" Then
            ' Line endings in text are normalised so that a CR/LF difference alone never makes
            ' Same report an edit.
            valueText = valueText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        End If
        ' Excel's Formula returns the constant itself for non-formula cells, so f is kept only
        ' when the text starts with "=". Constants therefore have an empty f and are compared by
        ' type and value.
        Return New XElement(Ns + "c",
            New XAttribute("a", address),
            New XAttribute("t", type),
            New XAttribute("v", valueText),
            New XAttribute("f", If(formulaText.StartsWith("="), formulaText, "")))
    End Function

    ''' <summary>
    ''' Reverses Record: blank returns Nothing, number and bool are parsed, and "text" or any
    ''' unknown type returns the raw string.
    ''' </summary>
    Private Shared Function ValueOf(c As XElement) As Object
        Select Case CStr(c.Attribute("t"))
            Case "blank"
                Return Nothing
            Case "number"
                Return Double.Parse(CStr(c.Attribute("v")), CultureInfo.InvariantCulture)
            Case "bool"
                Return Boolean.Parse(CStr(c.Attribute("v")))
            Case Else
                Return CStr(c.Attribute("v"))
        End Select
    End Function

    ''' <summary>
    ''' Equality rule for two records, where Nothing means the cell is absent. An absent cell equals
    ''' a blank cell with no formula.
    ''' </summary>
    Private Shared Function Same(a As XElement, b As XElement) As Boolean
        If a Is Nothing Then Return b Is Nothing OrElse (CStr(b.Attribute("f")) = "" AndAlso CStr(b.Attribute("t")) = "blank")
        ' Swaps the arguments so that the Nothing-handling branch above also covers a missing
        ' second cell.
        If b Is Nothing Then Return Same(b, a)
        If CStr(a.Attribute("f")) <> CStr(b.Attribute("f")) Then Return False
        ' When both cells carry the same formula, their computed values are ignored, so
        ' recalculation alone never counts as an edit. For example, "=A1*2" giving 4 before and 6
        ' after is still Same.
        Return If(CStr(a.Attribute("f")) <> "",
            True,
            (CStr(a.Attribute("t")) = CStr(b.Attribute("t")) AndAlso CStr(a.Attribute("v")) = CStr(b.Attribute("v"))))
    End Function

    ''' <summary>
    ''' Returns the first custom XML part in the namespace, parsed, or Nothing if there is none.
    ''' Calls are late-bound, and the part collection is 1-based.
    ''' </summary>
    Friend Shared Function ReadXml(book As Workbook) As XElement
        Dim found As Object = CallByName(CallByName(book, "CustomXMLParts", CallType.Get), "SelectByNamespace", CallType.Method, NamespaceUri)
        Return If(Convert.ToInt32(CallByName(found, "Count", CallType.Get)) = 0, Nothing, XElement.Parse(Convert.ToString(CallByName(CallByName(found, "Item", CallType.Get, 1), "XML", CallType.Get))))
    End Function

    Private Shared Sub WriteXml(book As Workbook, root As XElement)
        Dim parts As Object = CallByName(book, "CustomXMLParts", CallType.Get)
        Dim found As Object = CallByName(parts, "SelectByNamespace", CallType.Method, NamespaceUri)
        ' Deletes from the highest index down because each deletion shifts the later items. After
        ' the Add, the book holds exactly one part in this namespace.
        For i As Integer = Convert.ToInt32(CallByName(found, "Count", CallType.Get)) To 1 Step -1
            CallByName(CallByName(found, "Item", CallType.Get, i), "Delete", CallType.Method)
        Next
        CallByName(parts, "Add", CallType.Method, root.ToString(SaveOptions.DisableFormatting))
    End Sub

    ''' <summary>
    ''' Takes a snapshot of the sheet's UsedRange. Only cells with a value or a formula are
    ''' recorded, and each address appears at most once, which Cells relies on.
    ''' </summary>
    Private Shared Function Snapshot(sheet As Worksheet) As XElement
        Dim result As New XElement(Ns + "sheet", New XAttribute("name", sheet.Name), New XAttribute("code", sheet.CodeName))
        Dim range As Range = sheet.UsedRange
        Dim values As Object = range.Value2
        Dim formulas As Object = range.Formula
        ' A one-cell range returns scalars instead of arrays from Value2 and Formula, so it is
        ' handled separately to avoid the Object(,) casts below.
        If Convert.ToDouble(range.CountLarge) = 1 Then
            If values IsNot Nothing OrElse Convert.ToString(formulas) <> "" Then
                result.Add(Record(CellAddress(range.Row, range.Column), formulas, values))
            End If
            Return result
        End If
        ' Multi-cell Value2 and Formula are 1-based two-dimensional arrays relative to the range's
        ' top-left cell. With the range starting at C5, data(1,1) is recorded as CellAddress(5, 3)
        ' = "C5".
        Dim data(,) As Object = CType(values, Object(,))
        Dim formula(,) As Object = CType(formulas, Object(,))
        For row As Integer = 1 To data.GetLength(0)
            For col As Integer = 1 To data.GetLength(1)
                If data(row, col) IsNot Nothing OrElse Convert.ToString(formula(row, col)) <> "" Then
                    result.Add(Record(CellAddress(range.Row + row - 1, range.Column + col - 1), formula(row, col), data(row, col)))
                End If
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Indexes records by address with an ordinal comparison. ToDictionary would throw on a
    ''' repeated address.
    ''' </summary>
    Private Shared Function Cells(sheet As XElement) As Dictionary(Of String, XElement)
        Return sheet.Elements(Ns + "c").ToDictionary(Function(c) CStr(c.Attribute("a")), StringComparer.Ordinal)
    End Function

    Private Shared Function Layout(sheet As XElement) As String
        Dim text As New StringBuilder()
        For Each c In sheet.Elements(Ns + "c").OrderBy(Function(x) CStr(x.Attribute("a")), StringComparer.Ordinal)
            Dim formulaText As String = If(CStr(c.Attribute("input")) = "1", "@input", If(CStr(c.Attribute("f")) <> "", CStr(c.Attribute("f")), CStr(c.Attribute("t")) & ":" & CStr(c.Attribute("v"))))
            text.Append(CStr(c.Attribute("a"))).Append(ChrW(9)).Append(formulaText).Append(ChrW(10))
        Next
        Using algorithm As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Return Convert.ToBase64String(algorithm.ComputeHash(Encoding.UTF8.GetBytes(text.ToString())))
        End Using
    End Function

    ''' <summary>
    ''' Writes a fresh baseline for the whole workbook. Any earlier part, including its pending
    ''' changes, is replaced.
    ''' </summary>
    Friend Shared Sub CaptureBaseline(book As Workbook, entry As QuantityTemplateWorkflow.Entry, chosen As List(Of String))
        Dim root As New XElement(Ns + "baseline",
            New XAttribute("entry", entry.Id),
            New XAttribute("category", entry.Facility),
            New XAttribute("selected", String.Join("|", chosen)))
        Dim catalog As XElement
        Using stream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("AdditionalInputCatalog.xml")
            If stream Is Nothing Then Throw New InvalidOperationException("입력 승계 기준을 불러올 수 없습니다.")
            ' Single throws unless the embedded catalog holds exactly one template with this entry
            ' id.
            catalog = XDocument.Load(stream).Root.Elements("template").Single(Function(e) CStr(e.Attribute("id")) = entry.Id)
        End Using

        For Each sheet As Worksheet In book.Worksheets
            If sheet.Name = ReviewName Then Continue For
            Dim baselineSheet As XElement = Snapshot(sheet)
            ' Sheets of the facility tested here all share the family "road"; otherwise the family
            ' is the entry id. Apply only matches changes between sheets of the same family.
            baselineSheet.SetAttributeValue("family", If(entry.Facility = "부체도로공", "road", entry.Id))
            Dim baselineCells As Dictionary(Of String, XElement) = Cells(baselineSheet)
            Dim template As XElement = catalog.Elements("sheet").SingleOrDefault(Function(s) CStr(s.Attribute("name")) = sheet.Name)
            If template IsNot Nothing Then
                ' The catalog lists input addresses separated by spaces. A listed cell that is
                ' empty gets a blank record, so it still counts as an input and enters the Layout
                ' hash as "@input".
                For Each address As String In CStr(template.Attribute("cells")).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim c As XElement = Nothing
                    If Not baselineCells.TryGetValue(address, c) Then
                        c = Record(address, Nothing, Nothing)
                        baselineSheet.Add(c)
                        baselineCells.Add(address, c)
                    End If
                    ' A listed address that holds a formula stays a non-input cell and takes part
                    ' in structure checks instead.
                    If CStr(c.Attribute("f")) = "" Then c.SetAttributeValue("input", "1")
                Next
            End If
            root.Add(baselineSheet)
        Next
        WriteXml(book, root)
    End Sub

    ''' <summary>
    ''' Prefers the fingerprint saved before integration, so an integrated sheet keeps comparing
    ''' equal to the layout its changes were recorded against.
    ''' </summary>
    Private Shared Function CompatibleLayout(sheet As XElement) As String
        Return If(CStr(sheet.Attribute("compat")), Layout(sheet))
    End Function

    ''' <summary>
    ''' Only valid on an integrated baseline. It records the new selection and drops baseline sheets
    ''' whose names are no longer in the workbook (ordinal match), keeping the rest, including
    ''' pending changes.
    ''' </summary>
    Friend Shared Sub KeepSelectedBaseline(book As Workbook, chosen As List(Of String))
        Dim root As XElement = ReadXml(book)
        If root Is Nothing OrElse CStr(root.Attribute("integrated")) <> "1" Then
            Throw New InvalidOperationException("통합 양식 입력 기준이 없습니다.")
        End If
        root.SetAttributeValue("selected", String.Join("|", chosen))
        Dim bookNames As List(Of String) = book.Worksheets.Cast(Of Worksheet)().Select(Function(s) s.Name).ToList()
        For Each dropped As XElement In root.Elements(Ns + "sheet").Where(Function(s) Not bookNames.Contains(CStr(s.Attribute("name")))).ToList()
            dropped.Remove()
        Next
        WriteXml(book, root)
    End Sub

    ''' <summary>
    ''' Rebuilds the baseline after integration. It keeps the original root attributes (including
    ''' any pending element's absence; only attributes are copied) and re-snapshots every sheet.
    ''' </summary>
    Friend Shared Sub CaptureIntegratedBaseline(book As Workbook, original As XElement, moves As Dictionary(Of String, SortedDictionary(Of Integer, Integer)))
        Dim root As New XElement(Ns + "baseline", original.Attributes())
        root.SetAttributeValue("integrated", "1")
        For Each sheet As Worksheet In book.Worksheets
            ' Single throws unless each current sheet has exactly one original baseline sheet with
            ' the same name.
            Dim oldSheet As XElement = original.Elements(Ns + "sheet").Single(Function(s) CStr(s.Attribute("name")) = sheet.Name)
            Dim newSheet As XElement = Snapshot(sheet)
            Dim newCells As Dictionary(Of String, XElement) = Cells(newSheet)
            newSheet.SetAttributeValue("family", CStr(oldSheet.Attribute("family")))
            ' Stores the original sheet's Layout as compat, because the new snapshot's own cells
            ' may differ after moves.
            newSheet.SetAttributeValue("compat", Layout(oldSheet))
            Dim map As SortedDictionary(Of Integer, Integer) = Nothing
            moves.TryGetValue(sheet.Name, map)
            For Each oldCell As XElement In oldSheet.Elements(Ns + "c")
                Dim oldAddress As String = CStr(oldCell.Attribute("a"))
                ' Sheets with a move map have their old addresses translated through
                ' AdditionalIntegratedLayout.MappedAddress; other sheets keep their addresses
                ' unchanged.
                Dim newAddress As String = If(map Is Nothing, oldAddress, AdditionalIntegratedLayout.MappedAddress(oldAddress, map))
                Dim target As XElement = Nothing
                ' An old non-input cell with no counterpart is dropped. An old input gets a blank
                ' placeholder so it can still receive carried values.
                If Not newCells.TryGetValue(newAddress, target) Then
                    If CStr(oldCell.Attribute("input")) = "1" Then
                        target = Record(newAddress, Nothing, Nothing)
                        newSheet.Add(target)
                        newCells.Add(newAddress, target)
                    Else
                        Continue For
                    End If
                End If
                ' key keeps the pre-integration address. Apply matches a change's key against it,
                ' so changes recorded on old addresses still find the moved cell.
                target.SetAttributeValue("key", oldAddress)
                ' The input mark is carried over only if the new cell holds no formula.
                If CStr(oldCell.Attribute("input")) = "1" AndAlso CStr(target.Attribute("f")) = "" Then target.SetAttributeValue("input", "1")
            Next
            root.Add(newSheet)
        Next
        WriteXml(book, root)
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no workbook, no baseline, or no catalog entry matching both
    ''' the id and the category. SingleOrDefault throws if several entries match.
    ''' </summary>
    Friend Shared Function ReadEntry(book As Workbook) As QuantityTemplateWorkflow.Entry
        If book Is Nothing Then Return Nothing
        Dim baseline As XElement = ReadXml(book)
        If baseline Is Nothing Then Return Nothing
        Return AdditionalQuantityWorkflow.ReadCatalog().SingleOrDefault(Function(e) e.Id = CStr(baseline.Attribute("entry")) AndAlso e.Facility = CStr(baseline.Attribute("category")))
    End Function

    ''' <summary>
    ''' For workbooks without a baseline, finds sheets whose A1 text begins with a known facility
    ''' followed by a fixed suffix. It then keeps the entries whose sheet list contains every such
    ''' sheet. With found sheets X and Y, an entry listing X, Y and Z qualifies, but one listing
    ''' only X does not.
    ''' </summary>
    Friend Shared Function LegacyCandidates(book As Workbook, entries As List(Of QuantityTemplateWorkflow.Entry)) As List(Of QuantityTemplateWorkflow.Entry)
        If book Is Nothing Then Return New List(Of QuantityTemplateWorkflow.Entry)()
        Dim names As New List(Of String)()
        For Each sheet As Worksheet In book.Worksheets
            If entries.Any(Function(e) Convert.ToString(CType(sheet, _Worksheet).Range("A1").Value2).StartsWith(e.Facility & " 수량산출근거", StringComparison.Ordinal)) Then names.Add(sheet.Name)
        Next
        If names.Count = 0 Then Return New List(Of QuantityTemplateWorkflow.Entry)()
        Return entries.Where(Function(e) names.All(Function(n) e.Sheets.Contains(n))).ToList()
    End Function

    ''' <summary>
    ''' Builds a baseline from the untouched template of the previous entry. It writes the template
    ''' to a uniquely named temp file, opens it read-only, captures it with all of the entry's
    ''' sheets selected, and reads the part back before the copy is closed unsaved. Values the user
    ''' typed into the source therefore all show up as differences from this template baseline.
    ''' </summary>
    Private Shared Function LegacyBaseline(source As Workbook, entry As QuantityTemplateWorkflow.Entry) As XElement
        Dim tempPath As String = Path.Combine(Path.GetTempPath(), "WSAdditionalBaseline_" & Guid.NewGuid().ToString("N") & ".xlsx")
        Dim app As Application = source.Application
        Dim book As Workbook = Nothing
        ' AutomationSecurity is read and set by reflection for the duration of the open. The
        ' innermost Finally restores it even if closing the workbook or deleting the file throws.
        Dim oldSecurity As Object = app.GetType().InvokeMember("AutomationSecurity", BindingFlags.GetProperty, Nothing, app, Nothing)
        Try
            app.GetType().InvokeMember("AutomationSecurity", BindingFlags.SetProperty, Nothing, app, New Object() {3})
            File.WriteAllBytes(tempPath, QuantityTemplateWorkflow.ReadTemplate(entry))
            book = app.Workbooks.Open(tempPath, 0, True)
            CaptureBaseline(book, entry, entry.Sheets)
            LegacyBaseline = ReadXml(book)
        Finally
            Try
                If book IsNot Nothing Then book.Close(False)
                If File.Exists(tempPath) Then File.Delete(tempPath)
            Finally
                app.GetType().InvokeMember("AutomationSecurity", BindingFlags.SetProperty, Nothing, app, New Object() {oldSecurity})
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Matches by sheet name first, then by code name, so a renamed sheet is still found. Nothing
    ''' is returned when zero or several sheets share the code name.
    ''' </summary>
    Private Shared Function FindLive(book As Workbook, oldSheet As XElement) As Worksheet
        For Each sheet As Worksheet In book.Worksheets
            If sheet.Name = CStr(oldSheet.Attribute("name")) Then Return sheet
        Next
        Dim codeName As String = CStr(oldSheet.Attribute("code"))
        Dim matching As List(Of Worksheet) = book.Worksheets.Cast(Of Worksheet)().Where(Function(s) s.CodeName = codeName).ToList()
        Return If(matching.Count = 1, matching(0), Nothing)
    End Function

    ''' <summary>
    ''' True when every non-input baseline cell is still Same in the live sheet. Only baseline keys
    ''' are checked, so newly filled cells elsewhere do not break the structure.
    ''' </summary>
    Private Shared Function StructureMatches(before As Dictionary(Of String, XElement), after As Dictionary(Of String, XElement)) As Boolean
        For Each oldCell In before
            If CStr(oldCell.Value.Attribute("input")) <> "1" Then
                Dim changedCell As XElement = Nothing
                after.TryGetValue(oldCell.Key, changedCell)
                If Not Same(oldCell.Value, changedCell) Then Return False
            End If
        Next
        Return True
    End Function

    Friend Shared Sub Apply(source As Workbook, target As Workbook, original As XElement)
        ' Reads the baseline of the new target workbook. Its sheets are the candidates that
        ' changes are matched against.
        Dim root As XElement = ReadXml(target)
        Dim changes As New List(Of XElement)()
        Dim liveSheets As New HashSet(Of String)(StringComparer.Ordinal)
        For Each oldSheet As XElement In original.Elements(Ns + "sheet")
            Dim live As Worksheet = FindLive(source, oldSheet)
            ' A baseline sheet with no live counterpart produces no changes. Its cells are neither
            ' compared nor reported.
            If live Is Nothing Then Continue For
            liveSheets.Add(live.Name)
            Dim before = Cells(oldSheet)
            Dim after = Cells(Snapshot(live))
            ' Computed once per sheet and copied onto each of its changes. Only changes from
            ' sheets whose structure is intact can be applied automatically.
            Dim structural As Boolean = StructureMatches(before, after)
            ' The union covers cells that were edited, cleared or newly filled. Ordinal sorting
            ' makes the order of the review rows repeatable.
            For Each address As String In before.Keys.Union(after.Keys).OrderBy(Function(a) a, StringComparer.Ordinal)
                Dim beforeCell As XElement = Nothing
                Dim afterCell As XElement = Nothing
                before.TryGetValue(address, beforeCell)
                after.TryGetValue(address, afterCell)
                If Not Same(beforeCell, afterCell) Then
                    ' Missing sides are filled with blank records, so every change has exactly one
                    ' c under both before and after.
                    If beforeCell Is Nothing Then beforeCell = Record(address, Nothing, Nothing)
                    If afterCell Is Nothing Then afterCell = Record(address, Nothing, Nothing)
                    changes.Add(New XElement(Ns + "change",
                        New XAttribute("id", Guid.NewGuid().ToString("N")),
                        New XAttribute("sheet", live.Name),
                        New XAttribute("role", If(CStr(oldSheet.Attribute("origin")), CStr(oldSheet.Attribute("name")))),
                        New XAttribute("address", address),
                        New XAttribute("family", CStr(oldSheet.Attribute("family"))),
                        New XAttribute("layout", CompatibleLayout(oldSheet)),
                        New XAttribute("key", If(CStr(beforeCell.Attribute("key")), address)),
                        New XAttribute("structural", structural),
                        New XElement(Ns + "before", beforeCell),
                        New XElement(Ns + "after", afterCell)))
                End If
            Next
        Next

        ' Sheets matched to no baseline sheet (other than the review) report all of their cells as
        ' new. Their empty family and layout, together with structural False, keep them out of
        ' automatic transfer.
        For Each sheet As Worksheet In source.Worksheets
            If liveSheets.Contains(sheet.Name) OrElse sheet.Name = ReviewName Then Continue For
            For Each c As XElement In Snapshot(sheet).Elements(Ns + "c")
                changes.Add(New XElement(Ns + "change",
                    New XAttribute("id", Guid.NewGuid().ToString("N")),
                    New XAttribute("sheet", sheet.Name),
                    New XAttribute("role", sheet.Name),
                    New XAttribute("address", CStr(c.Attribute("a"))),
                    New XAttribute("family", ""),
                    New XAttribute("layout", ""),
                    New XAttribute("structural", False),
                    New XElement(Ns + "before", Record(CStr(c.Attribute("a")), Nothing, Nothing)),
                    New XElement(Ns + "after", c)))
            Next
        Next

        ' Collects the record ids of review rows whose status the user set to "수동 반영" or "제외".
        ' Rows 1 and 2 hold the title and the note, row 3 the headers, and column 9 the id,
        ' matching WriteReview's layout.
        Dim settled As New HashSet(Of String)(StringComparer.Ordinal)
        For Each sheet As Worksheet In source.Worksheets
            If sheet.Name = ReviewName Then
                Dim data(,) As Object = CType(sheet.UsedRange.Value2, Object(,))
                If data.GetLength(1) >= 9 Then
                    For row As Integer = 4 To data.GetLength(0)
                        If {"수동 반영", "제외"}.Contains(Convert.ToString(data(row, 1))) Then settled.Add(Convert.ToString(data(row, 9)))
                    Next
                End If
            End If
        Next
        ' Unsettled pending changes from earlier runs are added again as copies, so they keep
        ' appearing until they are marked settled.
        For Each previous As XElement In original.Elements(Ns + "pending").Elements(Ns + "change")
            If Not settled.Contains(CStr(previous.Attribute("id"))) Then changes.Add(New XElement(previous))
        Next

        ' With no changes, neither the target's baseline nor a review sheet is written.
        If changes.Count = 0 Then Return
        Dim pendingRows As New List(Of Object())()
        For Each c As XElement In changes
            Dim oldCell As XElement = c.Element(Ns + "before").Element(Ns + "c")
            Dim newCell As XElement = c.Element(Ns + "after").Element(Ns + "c")
            Dim oldTargetSheet As XElement = root.Elements(Ns + "sheet").SingleOrDefault(Function(s) CStr(s.Attribute("name")) = CStr(c.Attribute("role")))
            Dim targetAddress As String = Nothing
            Dim targetSheetName As String = If(oldTargetSheet Is Nothing, "", CStr(oldTargetSheet.Attribute("name")))
            Dim note As String = "동일 항목을 확정할 수 없어 확인 필요"
            ' A formula on either side is never transferred automatically; the new template's
            ' formula is kept.
            If CStr(oldCell.Attribute("f")) <> "" OrElse CStr(newCell.Attribute("f")) <> "" Then
                note = "계산식 직접 수정/덮어쓰기: 새 양식의 계산식을 유지하고 확인 필요"
            ElseIf CStr(oldCell.Attribute("input")) = "1" AndAlso CType(c.Attribute("structural"), Boolean) Then
                Dim key As String = If(CStr(c.Attribute("key")), CStr(c.Attribute("address")))
                Dim inputMatches As New List(Of Object())()
                For Each candidateSheet As XElement In root.Elements(Ns + "sheet")
                    ' Candidate sheets must match the change's role (origin, or else name),
                    ' family, and compatible layout. This lets one old sheet map onto several
                    ' split sheets of the same kind.
                    If If(CStr(candidateSheet.Attribute("origin")), CStr(candidateSheet.Attribute("name"))) = CStr(c.Attribute("role")) AndAlso CStr(candidateSheet.Attribute("family")) = CStr(c.Attribute("family")) AndAlso CompatibleLayout(candidateSheet) = CStr(c.Attribute("layout")) Then
                        For Each candidateCell As XElement In candidateSheet.Elements(Ns + "c")
                            ' Candidate cells are formula-free inputs whose key (or address, when
                            ' there is no key) equals the change's key.
                            If If(CStr(candidateCell.Attribute("key")), CStr(candidateCell.Attribute("a"))) = key AndAlso CStr(candidateCell.Attribute("input")) = "1" AndAlso CStr(candidateCell.Attribute("f")) = "" Then
                                inputMatches.Add(New Object() {CStr(candidateSheet.Attribute("name")), CStr(candidateCell.Attribute("a"))})
                            End If
                        Next
                    End If
                Next
                ' Only a single match is transferred. Zero or several candidates leave the change
                ' pending with the default note.
                If inputMatches.Count = 1 Then
                    targetSheetName = CStr(inputMatches(0)(0))
                    targetAddress = CStr(inputMatches(0)(1))
                    note = "같은 공종·입력 항목의 수정값 반영 (분리된 토적표 포함)"
                End If
            End If
            pendingRows.Add(New Object() {c, targetAddress, targetSheetName, note})
        Next
        ' Finds "sheet!address" targets claimed by more than one change. All of these are sent
        ' back to review rather than letting the last write win.
        Dim duplicates As List(Of String) = pendingRows.Where(Function(p) p(1) IsNot Nothing) _
            .GroupBy(Function(p) CStr(p(2)) & "!" & CStr(p(1))) _
            .Where(Function(g) g.Count() > 1) _
            .Select(Function(g) g.Key) _
            .ToList()
        Dim pending As New XElement(Ns + "pending")
        Dim rows As New List(Of Object())()
        For Each item As Object() In pendingRows
            Dim c As XElement = CType(item(0), XElement)
            Dim targetAddress As String = TryCast(item(1), String)
            Dim targetSheetName As String = CStr(item(2))
            Dim note As String = CStr(item(3))
            Dim oldCell As XElement = c.Element(Ns + "before").Element(Ns + "c")
            Dim newCell As XElement = c.Element(Ns + "after").Element(Ns + "c")
            If targetAddress IsNot Nothing AndAlso duplicates.Contains(targetSheetName & "!" & targetAddress) Then
                targetAddress = Nothing
                note = "여러 수정값이 같은 대상에 대응하여 확인 필요"
            End If
            If targetAddress IsNot Nothing Then
                Dim cell As Range = CType(target.Worksheets(targetSheetName), Worksheet).Range(targetAddress)
                If CStr(newCell.Attribute("t")) = "blank" Then
                    ' Clears the whole merged area, because Excel rejects clearing only part of a
                    ' merged cell.
                    cell.MergeArea.ClearContents()
                Else
                    Dim value As Object = ValueOf(newCell)
                    ' Text beginning with "=" is prefixed with an apostrophe so that Excel stores
                    ' it as text instead of parsing it as a formula.
                    If TypeOf value Is String AndAlso CStr(value).StartsWith("=") Then value = "'" & CStr(value)
                    cell.Value2 = value
                End If
            Else
                ' Changes that were not applied are stored as copies under pending, to be carried
                ' forward by the next Apply.
                pending.Add(New XElement(c))
            End If
            ' The nine values line up with WriteReview's headers. The last two, role and id, go
            ' into hidden columns H and I, and the id is what the settled scan reads back.
            rows.Add(New Object() {If(targetAddress Is Nothing, "확인 필요", "자동 반영"), CStr(c.Attribute("sheet")), CStr(c.Attribute("address")), Display(oldCell), Display(newCell), If(targetAddress Is Nothing, "", targetSheetName & "!" & targetAddress), note, CStr(c.Attribute("role")), CStr(c.Attribute("id"))})
        Next
        ' Replaces any earlier pending element so that the part holds only this run's unapplied
        ' changes.
        root.Elements(Ns + "pending").Remove()
        root.Add(pending)
        WriteXml(target, root)
        WriteReview(target, rows)
    End Sub

    ''' <summary>
    ''' Rebuilds the current workbook from another template selection and returns the reopened
    ''' result. The source stays untouched apart from an archive copy saved beside the output.
    ''' </summary>
    Friend Shared Function ChangeSelection(source As Workbook, previous As QuantityTemplateWorkflow.Entry, entry As QuantityTemplateWorkflow.Entry, chosen As List(Of String), outputPath As String) As Workbook
        ' The old and new entries must belong to the same facility. A source with its own baseline
        ' must also name the same previous entry.
        If source Is Nothing OrElse previous Is Nothing OrElse previous.Facility <> entry.Facility Then Throw New ArgumentException("현재 파일과 기존 공종 양식을 확인해 주세요.")
        Dim sourceEntry As QuantityTemplateWorkflow.Entry = ReadEntry(source)
        If sourceEntry IsNot Nothing AndAlso sourceEntry.Id <> previous.Id Then Throw New ArgumentException("현재 파일의 원래 양식과 선택한 기존 양식이 다릅니다.")
        outputPath = Path.GetFullPath(outputPath)
        If Not String.Equals(Path.GetExtension(outputPath), ".xlsx", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException(".xlsx 파일로 저장해 주세요.")
        AdditionalQuantityWorkflow.RequiredSheets(entry, chosen)
        For Each open As Workbook In source.Application.Workbooks
            ' Saving over a workbook that is open in this Excel instance is refused, since
            ' File.Replace or File.Move would then fail on the locked file.
            If String.Equals(open.FullName, outputPath, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("열려 있는 파일은 덮어쓸 수 없습니다. 새 파일 이름을 지정해 주세요.")
        Next

        Dim app As Application = source.Application
        Dim oldEvents As Boolean = app.EnableEvents
        Dim oldAlerts As Boolean = app.DisplayAlerts
        ' The temp file sits in the output folder, so File.Replace and File.Move stay on the same
        ' volume.
        Dim temporaryPath As String = Path.Combine(Path.GetDirectoryName(outputPath), "." & Guid.NewGuid().ToString("N") & ".xlsx")
        Dim target As Workbook = Nothing
        Try
            app.EnableEvents = False
            app.DisplayAlerts = False
            Dim baseline As XElement = ReadXml(source)
            ' Workbooks without a baseline part are compared against the old template's own
            ' baseline.
            If baseline Is Nothing Then baseline = LegacyBaseline(source, previous)
            Dim extension As String = Path.GetExtension(source.Name)
            ' The archive keeps the source's extension when it is one of the listed Excel types,
            ' and falls back to ".xlsx" otherwise.
            If Not {".xlsx", ".xlsm", ".xlsb", ".xls"}.Contains(extension.ToLowerInvariant()) Then extension = ".xlsx"
            Dim archivePath As String = Path.Combine(Path.GetDirectoryName(outputPath), Path.GetFileNameWithoutExtension(outputPath) & "_변경전입력보관_" & Guid.NewGuid().ToString("N").Substring(0, 8) & extension)
            ' Saves the unchanged source beside the output, under the output name plus a fixed
            ' marker and 8 hex characters, before anything is generated.
            source.SaveCopyAs(archivePath)
            target = AdditionalQuantityWorkflow.CreateWorkbook(app, entry, temporaryPath, chosen)
            Apply(source, target, baseline)
            ' Forces a full recalculation so that formulas reflect the carried values before the
            ' file is saved.
            app.CalculateFullRebuild()
            target.Save()
            target.Close(False)
            ' Cleared after closing so that the Finally block does not try to close the workbook a
            ' second time.
            target = Nothing
            If File.Exists(outputPath) Then
                ' An existing output is replaced and a new one is moved into place, so the output
                ' path only ever holds a finished workbook.
                File.Replace(temporaryPath, outputPath, Nothing)
            Else
                File.Move(temporaryPath, outputPath)
            End If
            Return app.Workbooks.Open(outputPath, 0)
        Finally
            Try
                ' On failure, the half-built target is closed unsaved and its temp file removed.
                ' Event and alert settings are restored in the innermost Finally.
                If target IsNot Nothing Then target.Close(False)
                If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
            Finally
                app.EnableEvents = oldEvents
                app.DisplayAlerts = oldAlerts
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Review value for a record: a formula, or text beginning with "=", gets a leading apostrophe
    ''' so that it shows as text rather than being evaluated.
    ''' </summary>
    Private Shared Function Display(c As XElement) As Object
        If CStr(c.Attribute("f")) <> "" Then Return "'" & CStr(c.Attribute("f"))
        Dim value As Object = ValueOf(c)
        If TypeOf value Is String AndAlso CStr(value).StartsWith("=") Then Return "'" & CStr(value)
        Return value
    End Function

    Private Shared Sub WriteReview(book As Workbook, rows As List(Of Object()))
        ' Adds the review sheet after the last sheet.
        Dim sheet As Worksheet = CType(book.Worksheets.Add(, book.Worksheets(book.Worksheets.Count)), Worksheet)
        sheet.Name = ReviewName
        sheet.Range("A1:G1").Merge()
        sheet.Range("A1").Value2 = "양식 변경 입력 승계 — 직접 수정한 값만 반영"
        sheet.Range("A2:G2").Merge()
        sheet.Range("A2").Value2 = "확인 필요 값은 아직 수량에 적용되지 않았습니다. 수동 반영 후 상태를 ‘수동 반영’ 또는 ‘제외’로 바꾸세요."
        ' A zero-based array of rows.Count + 1 rows by 9 columns, with row 0 holding the headers.
        Dim data(rows.Count, 8) As Object
        Dim titles() As Object = {"상태", "원래 시트", "원래 위치", "원본 값", "수정 값", "반영 위치", "처리 내용", "부위", "기록 ID"}
        For col As Integer = 0 To 8
            data(0, col) = titles(col)
        Next
        For row As Integer = 0 To rows.Count - 1
            For col As Integer = 0 To 8
                data(row + 1, col) = rows(row)(col)
            Next
        Next
        ' The text format is applied before writing so that values are kept as written. With 2
        ' rows the range is A3:I5: one header row and two data rows.
        sheet.Range("A3:I" & CStr(rows.Count + 3)).NumberFormat = "@"
        sheet.Range("A3:I" & CStr(rows.Count + 3)).Value2 = data
        sheet.Range("A1:I" & CStr(rows.Count + 3)).Font.Name = "맑은 고딕"
        sheet.Range("A1:I" & CStr(rows.Count + 3)).Font.Size = 10
        sheet.Range("A1").Font.Bold = True
        sheet.Range("A3:I3").Font.Bold = True
        sheet.Range("A3:I3").Interior.Color = Drawing.ColorTranslator.ToOle(Drawing.Color.LightSteelBlue)
        sheet.Range("A:A").ColumnWidth = 14
        sheet.Range("B:B").ColumnWidth = 25
        sheet.Range("C:C").ColumnWidth = 12
        sheet.Range("D:E").ColumnWidth = 22
        sheet.Range("F:F").ColumnWidth = 32
        sheet.Range("G:G").ColumnWidth = 54
        sheet.Range("H:I").EntireColumn.Hidden = True
        sheet.Range("A3:G" & CStr(rows.Count + 3)).WrapText = True
        sheet.Range("A3:G" & CStr(rows.Count + 3)).Rows.AutoFit()
        sheet.Range("A2").RowHeight = 36
        sheet.Range("A2").WrapText = True
        For row As Integer = 0 To rows.Count - 1
            ' Data starts at sheet row 4, so rows(row) lands on row + 4. Only rows that still need
            ' review are highlighted.
            If Convert.ToString(rows(row)(0)) = "확인 필요" Then sheet.Range("A" & CStr(row + 4) & ":G" & CStr(row + 4)).Interior.Color = Drawing.ColorTranslator.ToOle(Drawing.Color.LightYellow)
        Next
        ' The print area stops at column G, leaving out the hidden columns, and fits one page
        ' wide.
        sheet.PageSetup.PrintArea = "$A$1:$G$" & CStr(rows.Count + 3)
        sheet.PageSetup.Orientation = XlPageOrientation.xlLandscape
        sheet.PageSetup.Zoom = False
        sheet.PageSetup.FitToPagesWide = 1
        sheet.PageSetup.FitToPagesTall = False
        ' The review sheet is activated only when something still needs manual attention.
        If rows.Any(Function(r) Convert.ToString(r(0)) = "확인 필요") Then sheet.Activate()
    End Sub
End Class
