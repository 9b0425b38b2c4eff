' Records every worksheet's non-empty cells (address, value type, value, formula) as an XML
' baseline and stores it in the workbook as a custom XML part under one namespace. Apply later
' re-snapshots a source workbook, compares it with that baseline to find the cells a user edited,
' and tries to place each edit into the matching cell of a target workbook built from a template.
' It matches by an explicit key, by an identical layout hash, or by a formula-consumer signature
' from InputIndex. Edits with no single target become pending changes in the target's XML part,
' and every change is listed on a generated review sheet whose status column is read on the next
' run. The target must already hold a baseline from one of the capture methods before Apply runs,
' because Apply reads it with ReadXml.
Imports System.Drawing
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Xml.Linq
Imports excel = Microsoft.Office.Interop.Excel

Friend NotInheritable Class WeirInputCarry
    ''' <summary>
    ''' ReadXml and WriteXml select the stored part by this namespace, so changing it makes
    ''' baselines already saved in workbooks invisible.
    ''' </summary>
    Private Const NamespaceUri As String = "urn:telravik:weir-input-baseline:1"
    ''' <summary>
    ''' The review sheet is left out of every capture, so its own rows never become tracked changes,
    ''' and Apply reads its status and ID columns on the next run.
    ''' </summary>
    Private Const ReviewName As String = "입력승계 확인"
    Private Shared ReadOnly Ns As XNamespace = NamespaceUri
    ''' <summary>
    ''' Matches A1-style references with optional $ signs, 1–3 letters and a row with no leading
    ''' zero; the lookarounds stop a match inside a longer token, so in "=AB12+C3" it finds "AB12"
    ''' and "C3" but never "B12".
    ''' </summary>
    Private Shared ReadOnly RefPattern As New Regex("(?<![A-Za-z0-9_])\$?[A-Z]{1,3}\$?[1-9][0-9]*(?![A-Za-z0-9_])")

    ''' <summary>
    ''' Converts a 1-based column to bijective base-26 letters: for column 28, col becomes 27, 27
    ''' Mod 26 = 1 gives "B" and col becomes 1; then col becomes 0 and gives "A", so row 5 yields
    ''' "AB5".
    ''' </summary>
    Private Shared Function CellAddress(row As Integer, col As Integer) As String
        Dim s As String = ""
        Do While col > 0
            col -= 1
            s = ChrW(65 + (col Mod 26)) & s
            col \= 26
        Loop

        Return s & row.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Builds one snapshot cell; any value that is not Nothing, String or Boolean is typed
    ''' "number", and ValueOf reverses this mapping when a value is written back.
    ''' </summary>
    Private Shared Function Record(address As String, formula As Object, value As Object) As XElement
        Dim f As String = Convert.ToString(formula)
        Dim t As String = If(value Is Nothing, "blank", If(TypeOf value Is String, "text", If(TypeOf value Is Boolean, "bool", "number")))
        Dim v As String = If(value Is Nothing, "", Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
        ' CRLF and lone CR both become LF, so "a\r\nb" and "a\nb" compare as the same text and are
        ' not reported as an edit.
        If t = "text" Then v = v.Replace(ChrW(13) & ChrW(10), ChrW(10)).Replace(ChrW(13), ChrW(10))

        ' Formula keeps only text starting with "=", because Excel returns a constant's own value
        ' as its Formula; a constant therefore has f = "", which is what IsInput and Same rely on.
        Return New XElement(Ns + "c", New XAttribute("a", address), New XAttribute("t", t), New XAttribute("v", v), New XAttribute("f", If(f.StartsWith("="), f, "")))
    End Function

    ''' <summary>
    ''' Numbers are parsed with the invariant culture to match how Record wrote them, so "1.5"
    ''' round-trips on any locale; an unknown type falls through to the raw string.
    ''' </summary>
    Private Shared Function ValueOf(c As XElement) As Object
        Select Case CType(c.Attribute("t"), String)
            Case "blank" : Return Nothing
            Case "number" : Return Double.Parse(CType(c.Attribute("v"), String), Globalization.CultureInfo.InvariantCulture)
            Case "bool" : Return Boolean.Parse(CType(c.Attribute("v"), String))
            Case Else : Return CType(c.Attribute("v"), String)
        End Select
    End Function

    ''' <summary>
    ''' A missing cell equals a formula-less blank cell, and a missing b swaps the arguments. For
    ''' two present cells the formulas must match; when both share a non-empty formula their values
    ''' are ignored, so B3 "=B2" holding 3 and then 4 counts as unchanged; when both are constants
    ''' the type and value must match too.
    ''' </summary>
    Private Shared Function Same(a As XElement, b As XElement) As Boolean
        Return If(a Is Nothing, b Is Nothing OrElse (CType(b.Attribute("f"), String) = "" AndAlso CType(b.Attribute("t"), String) = "blank"), If(b Is Nothing, Same(b, a), (CType(a.Attribute("f"), String) = CType(b.Attribute("f"), String) AndAlso (CType(a.Attribute("f"), String) <> "" OrElse (CType(a.Attribute("t"), String) = CType(b.Attribute("t"), String) AndAlso CType(a.Attribute("v"), String) = CType(b.Attribute("v"), String))))))
    End Function

    ''' <summary>
    ''' Apply pairs baseline sheets with target sheets by this role, so each role should occur only
    ''' once per workbook. The digit count of the suffix picks the wall kind: "상류측12" gets 상류옹벽 and
    ''' "상류측1234" gets 상류전이옹벽; unmatched names keep their own name as role.
    ''' </summary>
    Private Shared Function Role(name As String, primary As String) As String
        If name = primary Then Return "본체"
        If name = "복합식가동보" Then Return "추가본체"
        If name.EndsWith("어도", StringComparison.Ordinal) Then Return "어도"
        If Regex.IsMatch(name, "^상류측\d{2}$") Then Return "상류옹벽"
        If Regex.IsMatch(name, "^상류측\d{4}$") Then Return "상류전이옹벽"
        If Regex.IsMatch(name, "^하류측\d{2}$") Then Return "하류옹벽"
        If Regex.IsMatch(name, "^하류측\d{4}$") Then Return "하류전이옹벽"
        Return name
    End Function

    Private Shared Function SnapshotSheet(sheet As excel.Worksheet, roleName As String, skipStart As Integer) As XElement
        ' Name, code name, role and skip start are stored so Apply can find the live sheet again
        ' and re-snapshot it with the same role and skip window.
        Dim root As New XElement(Ns + "sheet", New XAttribute("name", sheet.Name), New XAttribute("code", sheet.CodeName), New XAttribute("role", roleName), New XAttribute("skip", skipStart))
        Dim rng = sheet.UsedRange
        ' A single-cell range, an empty sheet's among them, returns a scalar instead of an array.
        If Convert.ToDouble(rng.CountLarge) = 1 Then
            ' The skip window covers skipStart through skipStart+15, which is 16 rows; a skipStart
            ' of 0 turns it off.
            If (rng.Value2 IsNot Nothing OrElse Convert.ToString(rng.Formula) <> "") AndAlso Not (skipStart > 0 AndAlso rng.Row >= skipStart AndAlso rng.Row <= skipStart + 15) Then root.Add(Record(CellAddress(rng.Row, rng.Column), rng.Formula, rng.Value2))
            Return root
        End If
        ' Value2 and Formula come back as 1-based arrays covering the UsedRange, which need not
        ' start at A1, so row and column offsets are added back when building addresses.
        Dim values = DirectCast(rng.Value2, Object(,))
        Dim formulas = DirectCast(rng.Formula, Object(,))
        For r = 1 To values.GetLength(0)
            Dim row = rng.Row + r - 1
            ' With skipStart 20, rows 20 to 35 are left out of the snapshot entirely, so edits
            ' there are never diffed.
            If skipStart > 0 AndAlso row >= skipStart AndAlso row <= skipStart + 15 Then Continue For
            For c = 1 To values.GetLength(1)
                ' A cell is kept when it has a value or a formula; formatting-only cells inside
                ' the UsedRange are dropped.
                If values(r, c) IsNot Nothing OrElse Convert.ToString(formulas(r, c)) <> "" Then
                    root.Add(Record(CellAddress(row, rng.Column + c - 1), formulas(r, c), values(r, c)))
                End If
            Next
        Next
        Return root
    End Function

    Friend Shared Function ReadXml(book As excel.Workbook) As XElement
        ' Goes through CallByName late binding to the workbook's CustomXMLParts collection and
        ' returns only the first part in the namespace (index 1), or Nothing when none exists.
        Dim parts As Object = CallByName(CallByName(book, "CustomXMLParts", CallType.Get), "SelectByNamespace", CallType.Method, NamespaceUri)
        If Convert.ToInt32(CallByName(parts, "Count", CallType.Get)) = 0 Then Return Nothing
        Return XElement.Parse(Convert.ToString(CallByName(CallByName(parts, "Item", CallType.Get, 1), "XML", CallType.Get)))
    End Function

    Private Shared Sub WriteXml(book As excel.Workbook, root As XElement)
        Dim parts As Object = CallByName(book, "CustomXMLParts", CallType.Get)
        Dim existing As Object = CallByName(parts, "SelectByNamespace", CallType.Method, NamespaceUri)
        ' Parts are deleted from the highest index down so each deletion leaves the lower indices
        ' unchanged; after the Add, the namespace holds exactly the one new part.
        For i = Convert.ToInt32(CallByName(existing, "Count", CallType.Get)) To 1 Step -1
            CallByName(CallByName(existing, "Item", CallType.Get, i), "Delete", CallType.Method)
        Next
        CallByName(parts, "Add", CallType.Method, root.ToString(SaveOptions.DisableFormatting))
    End Sub

    Friend Shared Sub CaptureBaseline(book As excel.Workbook)
        Dim root As New XElement(Ns + "baseline")
        Dim primary = WeirLinkWorkflow.TextValue(book, "Primary")
        ' The skip window on the primary sheet starts one row above the named "Height" cell, so
        ' that 16-row block is never tracked on the primary sheet; every other sheet uses skip 0.
        Dim heightRow = WeirLinkWorkflow.Cell(book, "Height").Row - 1
        For Each sheet As excel.Worksheet In book.Worksheets
            ' This baseline carries no facility attribute, which sends Apply down the weir path
            ' that excludes the named default cells.
            If sheet.Name <> ReviewName Then root.Add(SnapshotSheet(sheet, Role(sheet.Name, primary), If(sheet.Name = primary, heightRow, 0)))
        Next
        WriteXml(book, root)
    End Sub

    Friend Shared Sub CaptureCulvertBaseline(book As excel.Workbook, choice As CulvertAssemblyWorkflow.Selection)
        ' The selection is kept with the baseline, and each sheet gets a variant so Apply only
        ' reuses addresses or consumer keys between sheets of the same variant.
        Dim root As New XElement(Ns + "baseline", New XAttribute("facility", "culvert"), New XAttribute("selection", CulvertInputWorkflow.Encode(choice)))
        For Each sheet As excel.Worksheet In book.Worksheets
            If sheet.Name = ReviewName Then Continue For
            Dim skeleton = SnapshotSheet(sheet, sheet.Name, 0)
            skeleton.Add(New XAttribute("variant", CulvertInputWorkflow.PartVariant(sheet.Name, choice)))
            ' The first layout row is the smallest row whose column-A value starts with "1."; for
            ' example A7 "1. 터파기" gives 7, and a sheet with no such cell gives 0.
            Dim firstLayoutRow = skeleton.Elements(Ns + "c").Where(Function(c) Regex.IsMatch(CType(c.Attribute("a"), String), "^A[0-9]+$") AndAlso Regex.IsMatch(CType(c.Attribute("v"), String), "^1\.")).Select(Function(c) Integer.Parse(CType(c.Attribute("a"), String).Substring(1), Globalization.CultureInfo.InvariantCulture)).DefaultIfEmpty(0).Min()
            Dim diagramLayout = ""
            ' When the layout row is above 3, rows 3 up to the row before it form a header area;
            ' with layout row 7, rows 3–6 are hashed by Layout.
            If sheet.Name <> "토공" AndAlso firstLayoutRow > 3 Then
                ' Cells are copied into a separate element, so skeleton keeps its own cells while
                ' the header area is hashed.
                Dim sheetLayout = New XElement(Ns + "sheet", skeleton.Elements(Ns + "c").Where(Function(c) Integer.Parse(Regex.Match(CType(c.Attribute("a"), String), "[0-9]+").Value, Globalization.CultureInfo.InvariantCulture) > 2 AndAlso Integer.Parse(Regex.Match(CType(c.Attribute("a"), String), "[0-9]+").Value, Globalization.CultureInfo.InvariantCulture) < firstLayoutRow).Select(Function(c) New XElement(c)))
                diagramLayout = Layout(sheetLayout)
            End If
            For Each c In skeleton.Elements(Ns + "c")
                ' The diameter-linked cells on 본체 are tagged so Apply always sends their edits to
                ' review instead of writing them; which H cell is tagged depends on Body being
                ' 360.
                If sheet.Name = "본체" AndAlso {"G3", If(choice.Body = 360, "H11", "H8")}.Contains(CType(c.Attribute("a"), String)) Then c.Add(New XAttribute("selection", "diameter"))
                Dim key = CulvertInputWorkflow.InputKey(sheet.Name, CType(c.Attribute("a"), String), choice)
                ' A numeric constant in the header area with no workflow key gets a diagram key
                ' combining sheet, variant, header hash and address, so it only matches a target
                ' cell with the same header layout.
                If key = "" AndAlso diagramLayout <> "" AndAlso IsInput(c) AndAlso CType(c.Attribute("t"), String) = "number" AndAlso Integer.Parse(Regex.Match(CType(c.Attribute("a"), String), "[0-9]+").Value, Globalization.CultureInfo.InvariantCulture) < firstLayoutRow Then key = "diagram:" & sheet.Name & ":" & CulvertInputWorkflow.PartVariant(sheet.Name, choice) & ":" & diagramLayout & ":" & CType(c.Attribute("a"), String)
                ' The "explicit:" prefix sends Apply to match these keys by plain equality before
                ' trying layout or consumer matching.
                If key <> "" Then c.Add(New XAttribute("key", "explicit:" & key))
            Next
            root.Add(skeleton)
        Next
        WriteXml(book, root)
    End Sub

    Friend Shared Function Baseline(source As excel.Workbook, entry As QuantityTemplateWorkflow.Entry, fish As String) As XElement
        ' A baseline stored in the source wins; otherwise a template workbook is generated in a
        ' uniquely named temp file and its part is read, which may still return Nothing.
        Dim result = ReadXml(source)
        If result IsNot Nothing Then Return result

        Dim generated As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "WSWeirBaseline_" & Guid.NewGuid().ToString("N") & ".xlsx")
        Dim temporary As excel.Workbook = Nothing
        Try
            temporary = QuantityTemplateWorkflow.CreateWorkbook(source.Application, entry, generated, QuantityTemplateWorkflow.ResolveFishwaySheet(entry, fish))
            Return ReadXml(temporary)
        Finally
            If temporary IsNot Nothing Then temporary.Close(False)
            If System.IO.File.Exists(generated) Then System.IO.File.Delete(generated)
        End Try
    End Function

    Private Shared Function Cells(sheet As XElement) As Dictionary(Of String, XElement)
        ' ToDictionary throws on a repeated address, which one SnapshotSheet result never
        ' contains.
        Return sheet.Elements(Ns + "c").ToDictionary(Function(c) CType(c.Attribute("a"), String), StringComparer.Ordinal)
    End Function

    ''' <summary>
    ''' Fingerprints a sheet's structure: each cell becomes "address TAB formula", or its text with
    ''' numbers replaced by "#" (so "2.5 m" becomes "# m"), or just its type name. Numeric and
    ''' boolean values therefore never change the hash. Cells are sorted by ordinal address ("A10"
    ''' before "A2"), which only needs to be stable, and the text is hashed with SHA-256 into
    ''' Base64.
    ''' </summary>
    Private Shared Function Layout(sheet As XElement) As String
        Dim text As New StringBuilder()
        For Each c In sheet.Elements(Ns + "c").OrderBy(Function(x) CType(x.Attribute("a"), String), StringComparer.Ordinal)
            Dim formula As String = CType(c.Attribute("f"), String)
            Dim layoutText As String = If(formula <> "", formula, If(CType(c.Attribute("t"), String) = "text", Regex.Replace(CType(c.Attribute("v"), String), "[0-9]+(?:\.[0-9]+)?", "#"), CType(c.Attribute("t"), String)))
            text.Append(CType(c.Attribute("a"), String)).Append(ChrW(9)).Append(layoutText).Append(ChrW(10))
        Next
        Using sha = SHA256.Create() : Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(text.ToString()))) : End Using
    End Function

    Private Shared Function IsInput(c As XElement) As Boolean
        ' An input is a present, non-blank constant; a missing cell or a formula cell never
        ' counts.
        Return c IsNot Nothing AndAlso CType(c.Attribute("f"), String) = "" AndAlso CType(c.Attribute("t"), String) <> "blank"
    End Function

    Private Shared Function FindLive(book As excel.Workbook, snapshot As XElement) As excel.Worksheet
        For Each sheet As excel.Worksheet In book.Worksheets
            ' Name matching comes first; the code name is the fallback for a renamed sheet and is
            ' used only when exactly one sheet has it, otherwise Nothing makes Apply skip that
            ' snapshot.
            If sheet.Name = CType(snapshot.Attribute("name"), String) Then Return sheet
        Next

        Dim code As String = CType(snapshot.Attribute("code"), String)
        If Not String.IsNullOrEmpty(code) Then
            Dim matches = book.Worksheets.Cast(Of excel.Worksheet)().Where(Function(s) s.CodeName = code).ToList()
            If matches.Count = 1 Then Return matches(0)
        End If
        Return Nothing
    End Function

    Friend Shared Sub Apply(source As excel.Workbook, target As excel.Workbook, original As XElement)
        ' The target's own baseline supplies role, variant, layout and explicit keys for
        ' placement, and receives the new pending list at the end.
        Dim current = ReadXml(target)
        Dim changes As New List(Of XElement)()
        Dim defaultBefore As New HashSet(Of String)(StringComparer.Ordinal)

        If CType(original.Attribute("facility"), String) <> "culvert" Then
            ' For weir baselines, the named cells in source are excluded from diffing; a
            ' COMException for an absent name is swallowed, so that name simply adds no exclusion.
            For Each name In {"Length", "OtherLength", "Width", "Count", "Height", "DiagramHeight", "WallUp", "WallDown", "Side", "Coffer1", "Coffer2", "RoadUp", "RoadDown"}
                Try
                    Dim c = WeirLinkWorkflow.Cell(source, name)
                    ' A relative A1 address such as "B4" matches the addresses SnapshotSheet
                    ' writes, so the sheet!address strings line up.
                    defaultBefore.Add(c.Worksheet.Name & "!" & c.Address(False, False, excel.XlReferenceStyle.xlA1))
                Catch ex As COMException
                End Try
            Next
        End If

        For Each snapshot As XElement In original.Elements(Ns + "sheet")
            Dim live = FindLive(source, snapshot)
            If live Is Nothing Then Continue For
            ' Re-snapshotting with the stored role and skip makes the live snapshot directly
            ' comparable with the baseline one.
            Dim currentSnapshot = SnapshotSheet(live, CType(snapshot.Attribute("role"), String), CType(snapshot.Attribute("skip"), Integer))
            Dim before = Cells(snapshot)
            Dim after = Cells(currentSnapshot)
            ' Consumer keys come from the baseline's formulas, not the live ones, so a user's edit
            ' to a formula does not change the key of the inputs it reads.
            Dim oldInputs As New InputIndex(snapshot)
            Dim beforeLayout = Layout(snapshot)
            ' The union catches both cleared cells and newly filled cells; ordinal ordering keeps
            ' the change list deterministic.
            For Each address In before.Keys.Union(after.Keys).OrderBy(Function(a) a, StringComparer.Ordinal)
                If defaultBefore.Contains(live.Name & "!" & address) Then Continue For
                Dim b As XElement = Nothing : Dim a As XElement = Nothing
                before.TryGetValue(address, b) : after.TryGetValue(address, a)
                If Same(b, a) Then Continue For
                If b Is Nothing Then b = Record(address, Nothing, Nothing)
                If a Is Nothing Then a = Record(address, Nothing, Nothing)
                Dim key = If(IsInput(b), oldInputs.Key(address), "")
                ' A consumer key shared by more than one baseline input cannot identify a cell, so
                ' it is dropped; an explicit key from capture then overrides whatever remains.
                If key <> "" AndAlso before.Values.Where(Function(c) IsInput(c) AndAlso oldInputs.Key(CType(c.Attribute("a"), String)) = key).Count() <> 1 Then key = ""
                If IsInput(b) AndAlso b.Attribute("key") IsNot Nothing Then key = CType(b.Attribute("key"), String)
                ' The GUID id links this change to its review-sheet row on later runs; the
                ' baseline layout hash travels with it for the same-layout check.
                changes.Add(New XElement(Ns + "change", New XAttribute("variant", If(CType(snapshot.Attribute("variant"), String), "")), New XAttribute("id", Guid.NewGuid().ToString("N")), New XAttribute("role", CType(snapshot.Attribute("role"), String)), New XAttribute("sheet", live.Name), New XAttribute("address", address), New XAttribute("layout", beforeLayout), New XAttribute("key", key), New XElement(Ns + "before", b), New XElement(Ns + "after", a)))
            Next
        Next

        For Each carried In original.Elements(Ns + "pending").Elements(Ns + "change")
            Dim active = True
            For Each review As excel.Worksheet In source.Worksheets
                If review.Name <> ReviewName Then Continue For
                Dim values = DirectCast(review.UsedRange.Value2, Object(,))
                ' Data starts at row 4, after the two title rows and the header row; array rows
                ' equal sheet rows because the review sheet's UsedRange starts at A1.
                For row = 4 To values.GetLength(0)
                    If Convert.ToString(values(row, 9)) = CType(carried.Attribute("id"), String) Then
                        Dim st = Convert.ToString(values(row, 1))
                        If st = "수동 반영" OrElse st = "제외" Then active = False
                    End If
                Next
            Next
            If active Then changes.Add(New XElement(carried))
        Next

        ' With nothing to carry, neither the XML part nor a review sheet is written.
        If changes.Count = 0 Then Return
        Dim rows As New List(Of Object())()
        Dim nextPending As New XElement(Ns + "pending")
        Dim pendingRows As New List(Of Object())()
        For Each item In changes
            Dim before = item.Element(Ns + "before").Element(Ns + "c")
            Dim after = item.Element(Ns + "after").Element(Ns + "c")
            Dim roleName = CType(item.Attribute("role"), String)
            ' The target sheet is found by role; SingleOrDefault gives Nothing when no sheet has
            ' the role, and the change then goes to review.
            Dim liveSnapshot = current.Elements(Ns + "sheet").SingleOrDefault(Function(s) CType(s.Attribute("role"), String) = roleName)
            Dim targetAddress As String = Nothing
            Dim note As String = "동일 항목을 확정할 수 없어 확인 필요"
            ' Only a constant-to-constant edit of an input can be placed automatically; a
            ' diameter-linked cell always goes to review, and any edit involving a formula keeps
            ' the new template's formula.
            If before.Attribute("selection") IsNot Nothing Then
                note = "관경 선택과 연결된 입력: 새 선택 규격을 유지하고 확인 필요"
            ElseIf liveSnapshot IsNot Nothing AndAlso IsInput(before) AndAlso CType(after.Attribute("f"), String) = "" Then
                Dim targetInputs = Cells(liveSnapshot)
                Dim oldAddress = CType(item.Attribute("address"), String)
                Dim sameVariant = If(CType(item.Attribute("variant"), String), "") = If(CType(liveSnapshot.Attribute("variant"), String), "")
                ' An explicit key is matched only against target cells carrying the same key;
                ' without exactly one match there is no fallback to layout or consumer matching.
                If If(CType(item.Attribute("key"), String), "").StartsWith("explicit:", StringComparison.Ordinal) Then
                    Dim matches = targetInputs.Values.Where(Function(c) IsInput(c) AndAlso CType(c.Attribute("key"), String) = CType(item.Attribute("key"), String)).ToList()
                    If matches.Count = 1 Then
                        targetAddress = CType(matches(0).Attribute("a"), String) : note = "동일한 현장 입력 항목의 수정값 반영"
                    End If
                ElseIf sameVariant AndAlso CType(item.Attribute("layout"), String) = Layout(liveSnapshot) AndAlso targetInputs.ContainsKey(oldAddress) AndAlso IsInput(targetInputs(oldAddress)) Then
                    targetAddress = oldAddress : note = "동일한 입력·계산 배치의 수정값 반영"
                ElseIf sameVariant AndAlso CType(item.Attribute("key"), String) <> "" Then
                    Dim calcInputs As New InputIndex(liveSnapshot)
                    ' Otherwise the target gets its own InputIndex, and the single input with the
                    ' same type and consumer signature is chosen; zero or several candidates leave
                    ' the change for review.
                    Dim matches = targetInputs.Values.Where(Function(c) IsInput(c) AndAlso CType(c.Attribute("t"), String) = CType(before.Attribute("t"), String) AndAlso calcInputs.Key(CType(c.Attribute("a"), String)) = CType(item.Attribute("key"), String)).ToList()
                    If matches.Count = 1 Then targetAddress = CType(matches(0).Attribute("a"), String) : note = "공종별 계산에서 동일하게 사용되는 입력값 반영"
                End If
            ElseIf CType(before.Attribute("f"), String) <> "" OrElse CType(after.Attribute("f"), String) <> "" Then
                note = "계산식 직접 수정/덮어쓰기: 새 원본 계산식을 유지하고 확인 필요"
            End If
            Dim targetName = If(liveSnapshot Is Nothing, "", CType(liveSnapshot.Attribute("name"), String))
            pendingRows.Add(New Object() {item, targetAddress, targetName, note})
        Next

        ' When two or more changes resolve to the same sheet!address, every one of them is sent to
        ' review; for example, two edits both mapped to 본체!C5 are both left pending.
        Dim ambiguousTargets = pendingRows.Where(Function(r) r(1) IsNot Nothing).GroupBy(Function(r) CStr(r(2)) & "!" & CStr(r(1))).Where(Function(g) g.Count() > 1).Select(Function(g) g.Key).ToList()
        For Each row In pendingRows
            Dim item = DirectCast(row(0), XElement)
            Dim targetAddress = TryCast(row(1), String)
            Dim targetName = CStr(row(2))
            Dim note = CStr(row(3))
            Dim before = item.Element(Ns + "before").Element(Ns + "c")
            Dim after = item.Element(Ns + "after").Element(Ns + "c")
            Dim roleName = CType(item.Attribute("role"), String)
            If targetAddress IsNot Nothing AndAlso ambiguousTargets.Contains(targetName & "!" & targetAddress) Then targetAddress = Nothing : note = "여러 수정값이 같은 대상에 대응하여 확인 필요"
            If targetAddress IsNot Nothing Then
                Dim cell = CType(target.Worksheets(targetName), excel.Worksheet).Range(targetAddress)
                If CType(after.Attribute("t"), String) = "blank" Then
                    ' Clearing through MergeArea clears a merged cell as a whole.
                    cell.MergeArea.ClearContents()
                Else
                    Dim rawValue As Object = ValueOf(after)
                    ' Text that begins with "=" gets an apostrophe so Excel stores it as text
                    ' rather than a formula.
                    If TypeOf rawValue Is String AndAlso CStr(rawValue).StartsWith("=") Then rawValue = "'" & CStr(rawValue)
                    cell.Value2 = rawValue
                End If
            Else
                ' An unplaced change keeps its id in the new pending list, so the next run can
                ' match it to its review row.
                nextPending.Add(New XElement(item))
            End If
            rows.Add(New Object() {If(targetAddress Is Nothing, "확인 필요", "자동 반영"), CType(item.Attribute("sheet"), String), CType(item.Attribute("address"), String),
                Display(before), Display(after), If(targetAddress Is Nothing, "", targetName & "!" & targetAddress), note, roleName, CType(item.Attribute("id"), String)})
        Next

        ' The previous pending list is replaced instead of appended, because carried changes that
        ' are still open have already been re-added to changes.
        current.Elements(Ns + "pending").Remove()
        current.Add(nextPending)
        WriteXml(target, current)
        WriteReview(target, rows, CType(original.Attribute("facility"), String) = "culvert")
    End Sub

    ''' <summary>
    ''' Formulas and text that begins with "=" are prefixed with an apostrophe so the review sheet
    ''' shows them as text instead of evaluating them.
    ''' </summary>
    Private Shared Function Display(c As XElement) As Object
        If CType(c.Attribute("f"), String) <> "" Then Return "'" & CType(c.Attribute("f"), String)
        Dim v = ValueOf(c) : Return If(TypeOf v Is String AndAlso CStr(v).StartsWith("="), "'" & CStr(v), v)
    End Function

    Private Shared Sub WriteReview(book As excel.Workbook, rows As List(Of Object()), culvert As Boolean)
        ' The review sheet is added after the last sheet and named ReviewName, which is the name
        ' Apply and the capture methods look for.
        Dim sheet As excel.Worksheet = CType(book.Worksheets.Add(After:=book.Worksheets(book.Worksheets.Count)), excel.Worksheet)
        sheet.Name = ReviewName
        sheet.Range("A1:G1").Merge()
        sheet.Range("A1").Value2 = If(culvert, "관경·형식 변경 입력 승계 — 직접 수정한 값만 반영", "높이 변경 입력 승계 — 직접 수정한 값만 반영")
        sheet.Range("A2:G2").Merge()
        sheet.Range("A2").Value2 = "확인 필요 값은 아직 수량에 적용되지 않았습니다. 수동 반영 후 상태를 ‘수동 반영’ 또는 ‘제외’로 바꾸세요."
        ' VB bounds are inclusive, so the table has rows.Count + 1 rows by 9 columns: header plus
        ' one row per change. For two changes that is 3×9, written in one Value2 call to A3:I5.
        Dim table(rows.Count, 8) As Object
        Dim headers As Object() = {"상태", "원래 시트", "원래 위치", "원본 값", "수정 값", "반영 위치", "처리 내용", "부위", "기록 ID"}
        For c = 0 To 8 : table(0, c) = headers(c) : Next
        For r = 0 To rows.Count - 1
            For c = 0 To 8 : table(r + 1, c) = rows(r)(c) : Next
        Next
        sheet.Range("A3:I" & (rows.Count + 3).ToString()).Value2 = table
        sheet.Range("A1:I" & (rows.Count + 3).ToString()).Font.Name = "맑은 고딕" : sheet.Range("A1:I" & (rows.Count + 3).ToString()).Font.Size = 10
        sheet.Range("A1").Font.Bold = True : sheet.Range("A3:I3").Font.Bold = True : sheet.Range("A3:I3").Interior.Color = ColorTranslator.ToOle(Color.LightSteelBlue)
        sheet.Range("A:A").ColumnWidth = 14 : sheet.Range("B:B").ColumnWidth = 25 : sheet.Range("C:C").ColumnWidth = 12 : sheet.Range("D:E").ColumnWidth = 22 : sheet.Range("F:F").ColumnWidth = 32 : sheet.Range("G:G").ColumnWidth = 54 : sheet.Range("H:I").EntireColumn.Hidden = True
        sheet.Range("A3:G" & (rows.Count + 3).ToString()).WrapText = True : sheet.Range("A3:G" & (rows.Count + 3).ToString()).Rows.AutoFit() : sheet.Range("A2").RowHeight = 36 : sheet.Range("A2").WrapText = True
        For r = 0 To rows.Count - 1
            ' Data row r sits on sheet row r + 4, and rows still needing review are shaded.
            If CStr(rows(r)(0)) = "확인 필요" Then sheet.Range("A" & (r + 4) & ":G" & (r + 4)).Interior.Color = ColorTranslator.ToOle(Color.LightYellow)
        Next
        ' The print area covers A:G only, leaving out the hidden role and id columns.
        sheet.PageSetup.PrintArea = "$A$1:$G$" & (rows.Count + 3).ToString()
        sheet.PageSetup.Orientation = excel.XlPageOrientation.xlLandscape
        sheet.PageSetup.Zoom = False : sheet.PageSetup.FitToPagesWide = 1 : sheet.PageSetup.FitToPagesTall = False
        ' The sheet is brought forward only when at least one change still needs manual review.
        If rows.Any(Function(r) CStr(r(0)) = "확인 필요") Then
            sheet.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Reverse dependency index for one sheet snapshot: for each referenced address it lists the
    ''' formula cells that read it, and Key turns those readers into a signature that does not
    ''' depend on row positions.
    ''' </summary>
    Private NotInheritable Class InputIndex
        Public ReadOnly Data As Dictionary(Of String, XElement)
        Private ReadOnly Consumers As New Dictionary(Of String, List(Of String))(StringComparer.Ordinal)
        Private ReadOnly Cache As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Public Sub New(sheet As XElement)
            Data = Cells(sheet)
            For Each pair In Data
                Dim f As String = CType(pair.Value.Attribute("f"), String)
                ' Formulas containing "!" or ":" are skipped entirely, so cross-sheet references
                ' and ranges (SUM(B2:B9) included) never create consumer links.
                If f.Contains("!") OrElse f.Contains(":") Then Continue For
                For Each m As Match In RefPattern.Matches(f)
                    ' $ signs are removed so "$B$4" and "B4" count as the same reference.
                    Dim reference As String = m.Value.Replace("$", "")
                    If Not Consumers.ContainsKey(reference) Then Consumers(reference) = New List(Of String)()
                    If Not Consumers(reference).Contains(pair.Key) Then Consumers(reference).Add(pair.Key)
                Next
            Next
        End Sub
        ''' <summary>
        ''' Breadth-first search over consumers, stopping after 500 visited addresses. A pure
        ''' forwarding formula such as "=C5" is followed through; any other consumer in columns A–AF
        ''' adds one term: the nearest column-A label at or above its row (row 3 or lower) that
        ''' starts with "digits.", plus its formula with the traced reference as @ and other
        ''' references as #. Consumers with no such label add no term.
        ''' </summary>
        Public Function Key(address As String) As String
            If Cache.ContainsKey(address) Then Return Cache(address)
            Dim queue As New Queue(Of String)() : Dim visited As New HashSet(Of String)(StringComparer.Ordinal) : Dim terms As New SortedSet(Of String)(StringComparer.Ordinal)
            queue.Enqueue(address)
            Do While queue.Count > 0 AndAlso visited.Count < 500
                Dim current As String = queue.Dequeue()
                If Not visited.Add(current) OrElse Not Consumers.ContainsKey(current) Then Continue Do
                For Each consumer In Consumers(current)
                    Dim formula As String = CType(Data(consumer).Attribute("f"), String)
                    If Regex.IsMatch(formula, "^=\$?[A-Z]{1,3}\$?[0-9]+$") Then queue.Enqueue(consumer) : Continue For
                    ' Consumers past column AF, such as AG or any three-letter column, add no
                    ' term.
                    Dim column As String = Regex.Match(consumer, "^[A-Z]+").Value : If column.Length > 2 OrElse (column.Length = 2 AndAlso String.CompareOrdinal(column, "AF") > 0) Then Continue For
                    Dim row As Integer = Integer.Parse(Regex.Match(consumer, "[0-9]+").Value, Globalization.CultureInfo.InvariantCulture)
                    Dim label As String = ""
                    For r = row To 3 Step -1
                        Dim labelCell As XElement = Nothing
                        If Data.TryGetValue("A" & r, labelCell) AndAlso Regex.IsMatch(CType(labelCell.Attribute("v"), String), "^\d+\.") Then label = CType(labelCell.Attribute("v"), String) : Exit For
                    Next
                    If label = "" Then Continue For
                    ' 현재 입력칸은 @, 다른 참조는 #로 바꿔 같은 산식 배치에서 행 번호가 달라도 같은 key가 되게 한다.
                    Dim layoutFormula As String = RefPattern.Replace(formula, Function(m) If(m.Value.Replace("$", "") = current, "@", "#"))
                    terms.Add(label & "|" & layoutFormula)
                Next
            Loop
            ' Fewer than two distinct terms give "". For example, B5 read by D5 "=B5*C5" under "2.
            ' 콘크리트" and by F8 "=B5+2" under "3. 거푸집" gives both terms joined in sorted order, and
            ' the result is cached per address.
            Dim result As String = If(terms.Count >= 2, String.Join(ChrW(10), terms), "")
            Cache(address) = result : Return result
        End Function
    End Class
End Class
