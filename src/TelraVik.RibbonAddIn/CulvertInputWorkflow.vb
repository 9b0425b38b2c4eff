' Converts a culvert selection (diameter, body, inlet and outlet with their slopes, wall, soil) to
' and from a pipe-separated string, recovers it from a generated workbook, and rebuilds that
' workbook for a new selection while keeping the user's entered values. ReadSelection prefers the
' carry map stored in the book and falls back to parsing sheet titles and an earthwork source
' note. PartVariant and InputKey label each sheet's variant and map cell addresses to carry keys.
' ChangeSelection ties these together: it recovers the old selection, builds the new book with
' CulvertAssemblyWorkflow.CreateWorkbook and hands the carry map to WeirInputCarry.Apply.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports TelraVik.Common
Imports Excel = Microsoft.Office.Interop.Excel

Friend NotInheritable Class CulvertInputWorkflow
    ''' <summary>
    ''' The eight fields are written in a fixed order with invariant culture so Decode can split
    ''' them back by position, which requires the text fields to contain no "|".
    ''' </summary>
    Friend Shared Function Encode(c As CulvertAssemblyWorkflow.Selection) As String
        Return String.Join("|", c.Diameter.ToString(CultureInfo.InvariantCulture),
                                c.Body.ToString(CultureInfo.InvariantCulture),
                                c.Inlet,
                                c.InletSlope.ToString(CultureInfo.InvariantCulture),
                                c.Outlet,
                                c.OutletSlope.ToString(CultureInfo.InvariantCulture),
                                c.Wall,
                                c.Soil)
    End Function

    Friend Shared Function Decode(value As String) As CulvertAssemblyWorkflow.Selection
        Dim fields = value.Split("|"c)
        ' Anything that does not split into exactly eight parts is rejected; malformed numbers
        ' still throw from Integer.Parse or Double.Parse.
        If fields.Length <> 8 Then Throw New ArgumentException("배수통관 생성 조건을 확인할 수 없습니다.")
        Return New CulvertAssemblyWorkflow.Selection With {.Diameter = Integer.Parse(fields(0), CultureInfo.InvariantCulture),
                                      .Body = Integer.Parse(fields(1), CultureInfo.InvariantCulture),
                                      .Inlet = fields(2),
                                      .InletSlope = Double.Parse(fields(3), CultureInfo.InvariantCulture),
                                      .Outlet = fields(4),
                                      .OutletSlope = Double.Parse(fields(5), CultureInfo.InvariantCulture),
                                      .Wall = fields(6),
                                      .Soil = fields(7)}
    End Function

    Friend Shared Function ReadSelection(book As Excel.Workbook) As CulvertAssemblyWorkflow.Selection
        If book Is Nothing Then Return Nothing
        Dim carry = WeirInputCarry.ReadXml(book)
        ' A carry map tagged "culvert" holds the encoded selection and wins over sheet parsing,
        ' while a map for another facility falls through to the recovery below.
        If carry IsNot Nothing AndAlso CStr(carry.Attribute("facility")) = "culvert" Then Return Decode(CStr(carry.Attribute("selection")))

        Try
            ' Older standalone output has no carry map. Its selection remains recoverable only from owned generated formulas.
            Dim body = CType(book.Worksheets("본체"), Excel.Worksheet)
            Dim inlet = CType(book.Worksheets("유입구"), Excel.Worksheet)
            Dim outlet = CType(book.Worksheets("유출구"), Excel.Worksheet)
            Dim wall = CType(book.Worksheets("차수벽"), Excel.Worksheet)
            ' The earthwork note yields four values: for example "D800 토공B / 유입 1:1.5 · 유출 1:2"
            ' gives diameter 800, soil B, inlet slope 1.5 and outlet slope 2.
            Dim earth = Regex.Match(Convert.ToString(CType(book.Worksheets("토공"), Excel.Worksheet).Range("B218").Value2), "^기본면적 출처: D(600|800|1000|1200) 토공([AB]) / 유입 1:([0-9.]+) · 유출 1:([0-9.]+)")
            Dim inletMatch = Regex.Match(Convert.ToString(inlet.Range("A1").Value2), "^유입구([A-E]) 수량산출근거")
            Dim outletMatch = Regex.Match(Convert.ToString(outlet.Range("A1").Value2), "^유출구([A-F]) 수량산출근거")
            Dim wallMatch = Regex.Match(Convert.ToString(wall.Range("A1").Value2), "^차수벽([AB]) 수량산출근거")
            Dim bodyTitle = Convert.ToString(body.Range("A1").Value2)
            ' One unmatched title means the book is not recognised, so Nothing is returned rather
            ' than a partial selection.
            If Not earth.Success OrElse Not inletMatch.Success OrElse Not outletMatch.Success OrElse Not wallMatch.Success OrElse
               Not {"본체 수량산출근거", "본체(무근) 수량산출근거"}.Contains(bodyTitle) Then Return Nothing
            ' The body value comes from the title alone: a title containing "무근" maps to 180, any
            ' other accepted title to 360.
            Return New CulvertAssemblyWorkflow.Selection With {.Diameter = Integer.Parse(earth.Groups(1).Value),
                                           .Soil = earth.Groups(2).Value,
                                           .InletSlope = Double.Parse(earth.Groups(3).Value, CultureInfo.InvariantCulture),
                                           .OutletSlope = Double.Parse(earth.Groups(4).Value, CultureInfo.InvariantCulture),
                                           .Body = If(bodyTitle.Contains("무근"), 180, 360),
                                           .Inlet = inletMatch.Groups(1).Value,
                                           .Outlet = outletMatch.Groups(1).Value,
                                           .Wall = wallMatch.Groups(1).Value}
        Catch ex As Runtime.InteropServices.COMException
            ' A COMException raised while reading the sheets is treated as an unrecognised book.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Single parts return their own choice, the earthwork sheet combines body, inlet, outlet, wall
    ''' and soil (for example "360/A/C/B/A"), and an unknown part name comes back unchanged;
    ''' diameter and slopes never enter the label.
    ''' </summary>
    Friend Shared Function PartVariant(part As String, c As CulvertAssemblyWorkflow.Selection) As String
        Select Case part
            Case "본체" : Return c.Body.ToString(CultureInfo.InvariantCulture)
            Case "유입구" : Return c.Inlet
            Case "유출구" : Return c.Outlet
            Case "차수벽" : Return c.Wall
            Case "토공" : Return String.Join("/", c.Body.ToString(CultureInfo.InvariantCulture), c.Inlet, c.Outlet, c.Wall, c.Soil)
            Case Else : Return part
        End Select
    End Function

    ''' <summary>
    ''' Cells whose meaning depends on a variant embed that variant in the key, so values move only
    ''' between matching variants; an empty string means the cell is not carried.
    ''' </summary>
    Friend Shared Function InputKey(part As String, address As String, c As CulvertAssemblyWorkflow.Selection) As String
        ' The body length sits at V11 when Body is 360 and at V9 for any other body value.
        If part = "본체" AndAlso address = If(c.Body = 360, "V11", "V9") Then Return "body:length"
        ' The standalone culvert earthwork master always exposes the complete formula addresses:
        ' the carried uniform value is written here once and then propagated by formula.
        If part = "토공" Then
            ' These addresses are keyed by address alone, so they carry across every selection.
            If New String() {"R23", "X23", "J35", "X83", "X85", "X206", "X209", "X212", "X215"}.Contains(address) Then
                Return "site:" & address
            ElseIf New String() {"J36", "X36", "X35"}.Contains(address) Then
                Return "body:" & c.Body & ":" & address
            ElseIf New String() {"J51", "X51", "X50", "J179"}.Contains(address) Then
                Return "inlet:" & c.Inlet & ":" & address
            ElseIf New String() {"J66", "X66", "X65", "J188"}.Contains(address) Then
                Return "outlet:" & c.Outlet & ":" & address
            ElseIf address = "R79" Then
                Return "wall:" & c.Wall & ":" & address
            Else
                ' Chute rows repeat every 8 rows from row 133: outlet C or D gives 3, F gives 4, E
                ' gives 5, others none. For outlet E the matched rows are 133, 141, 149, 157 and
                ' 165 in columns J and X.
                Dim count = If(c.Outlet = "C" OrElse c.Outlet = "D", 3, If(c.Outlet = "E", 5, If(c.Outlet = "F", 4, 0)))
                For i = 0 To count - 1
                    If address = "J" & (133 + 8 * i) OrElse address = "X" & (133 + 8 * i) Then Return "chute:" & c.Outlet & ":" & address
                Next
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns the new workbook open and saved; the source must be recognised by ReadSelection, and
    ''' the output must be an .xlsx path not held by any open workbook.
    ''' </summary>
    Friend Shared Function ChangeSelection(source As Excel.Workbook, choice As CulvertAssemblyWorkflow.Selection, outputPath As String) As Excel.Workbook
        Dim carriedSelection = ReadSelection(source)
        If carriedSelection Is Nothing Then Throw New InvalidOperationException("수정값을 승계할 배수통관 산출서를 확인할 수 없습니다.")
        ' Made absolute before the comparison with FullName, so a relative name still matches an
        ' open file.
        outputPath = Path.GetFullPath(outputPath)
        For Each open As Excel.Workbook In source.Application.Workbooks
            If String.Equals(open.FullName, outputPath, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("열려 있는 파일은 덮어쓸 수 없습니다. 새 파일 이름을 지정해 주세요.")
        Next
        If Not String.Equals(Path.GetExtension(outputPath), ".xlsx", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException(".xlsx 파일로 저장해 주세요.")

        Dim carry = WeirInputCarry.ReadXml(source)
        ' A book without a carry map borrows one from a throwaway workbook built in the temp
        ' folder for its recovered selection; Finally closes it unsaved and deletes its file even
        ' if building fails.
        If carry Is Nothing Then
            Dim baseline As Excel.Workbook = Nothing
            Dim baselinePath = Path.Combine(Path.GetTempPath(), "WSCBaseline_" & Guid.NewGuid().ToString("N") & ".xlsx")
            Try
                baseline = CulvertAssemblyWorkflow.CreateWorkbook(source.Application, carriedSelection, baselinePath)
                carry = WeirInputCarry.ReadXml(baseline)
            Finally
                If baseline IsNot Nothing Then baseline.Close(False)
                If File.Exists(baselinePath) Then File.Delete(baselinePath)
            End Try
        End If

        ' Saved beside the output before generation, e.g. "Report.xlsx" gets a backup like
        ' "Report_변경전입력보관_1a2b3c4d.xlsx" from the first 8 hex digits of a new GUID.
        Dim preservedPath = Path.Combine(Path.GetDirectoryName(outputPath), Path.GetFileNameWithoutExtension(outputPath) & "_변경전입력보관_" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".xlsx")
        source.SaveCopyAs(preservedPath)

        Dim target = CulvertAssemblyWorkflow.CreateWorkbook(source.Application, choice, outputPath)
        Dim old = source.Application.EnableEvents
        Try
            ' Events stay off during the copy and recalculation, and Finally restores the earlier
            ' setting whether or not the carry succeeds.
            source.Application.EnableEvents = False
            WeirInputCarry.Apply(source, target, carry)
            ' Recalculating before saving keeps formulas that depend on the carried values current
            ' in the saved file.
            source.Application.CalculateFull()
            target.Save()
            ChangeSelection = target
        Catch
            ' A failed carry leaves no half-made book open; the entered values stay in the backup.
            target.Close(False)
            Throw
        Finally
            source.Application.EnableEvents = old
        End Try
    End Function

End Class
