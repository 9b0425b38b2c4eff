' Turns positioned text items (text, X, Y and height, with Y growing upward) into one Section of
' quantities per station title and lays the sections out as a 25-column grid. Parse pairs each
' title with two "수량" header texts and crops a panel for it. It first tries the fixed two-panel,
' ten-row reading through ParseFixed and ReadPanel, and falls back to ReadVariable and
' VariableColumn when that reading throws or is rejected. Clean and Key normalize text before
' every comparison, and Quantity turns cells into nullable numbers. Ordered then sorts and
' validates the sections, and Matrix fills the grid from them.
Imports System.Text.RegularExpressions

Friend NotInheritable Class CadQuantityTable
    ''' <summary>
    ''' Entry i heads 1-based output column i+1, because Matrix writes quantity key k at index k-1;
    ''' key 5 lands under "흙쌓기" and key 6 under "토사DZ".
    ''' </summary>
    Friend Shared ReadOnly ColumnNames As String() = {"번호", "+", "추가거리", "거리", "흙쌓기", "토사DZ", "토사DT", "리핑암", "발파암", "표토제거 답", "표토제거 답외", "면고르기 성토", "면고르기 절토", "줄떼", "거적떼", "층따기", "법면다짐", "벌목", "벌개재근", "터파기", "되메우기", "둑쌓기", "호안길이", "사석부설", "필터매트"}
    ''' <summary>
    ''' LeftLabels and LeftColumns are parallel, as are the two Right arrays: row i of a panel must
    ''' carry that label and its value goes to that column. "성토" appears twice and maps to 5 and
    ''' then to 12.
    ''' </summary>
    Private Shared ReadOnly LeftLabels As String() = {"성토", "토사", "리핑암", "발파암", "답", "답외", "성토", "절토", "줄떼", "거적떼"}
    Private Shared ReadOnly RightLabels As String() = {"층따기", "법면다짐", "벌목", "벌개재근", "터파기", "되메우기", "둑쌓기", "호안길이", "사석부설", "필터매트"}
    ''' <summary>
    ''' Column 7 is never listed, so 토사 reaches only column 6, which Ordered requires.
    ''' </summary>
    Private Shared ReadOnly LeftColumns As Integer() = {5, 6, 8, 9, 10, 11, 12, 13, 14, 15}
    Private Shared ReadOnly RightColumns As Integer() = {16, 17, 18, 19, 20, 21, 22, 23, 24, 25}

    Friend Class TextItem
        ''' <summary>
        ''' The constructor never sets Origin, so it stays empty unless a caller assigns it.
        ''' </summary>
        Friend Origin As String = ""
        Friend Text As String
        Friend X As Double
        Friend Y As Double
        Friend Height As Double

        Friend Sub New(value As String, cx As Double, cy As Double, h As Double)
            Text = value
            X = cx
            Y = cy
            ' Height is floored at 0.001 so that tolerances scaled from it (size * 4, * 0.75 and
            ' so on) never collapse to zero or turn negative.
            Height = Math.Max(h, 0.001)
        End Sub
    End Class

    Friend Class Section
        Friend Number As Integer
        Friend Offset As Double
        Friend Side As String
        Friend Source As String
        ''' <summary>
        ''' Keys are 1-based output columns. A key holding Nothing means the cell was read but left
        ''' blank, which differs from a missing key; Ordered checks that key 6 is present.
        ''' </summary>
        Friend Quantities As New Dictionary(Of Integer, Double?)
        Friend Extras As New List(Of ExtraQuantity)
        Friend StructureGroup As String = ""

        ''' <summary>
        ''' For example, Number 3, Offset 10 and interval 20 give 3 * 20 + 10 = 70.
        ''' </summary>
        Friend Function Chainage(interval As Double) As Double
            Return Number * interval + Offset
        End Function

        Friend ReadOnly Property Station As String
            Get
                ' Number 3 with Offset 10.5 gives "3+10.5", and Offset 0 gives "3+0". This string
                ' identifies the station in messages and in Ordered's duplicate check.
                Return Number.ToString(System.Globalization.CultureInfo.InvariantCulture) & "+" & Offset.ToString("0.########", System.Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
    End Class

    Friend Class ExtraQuantity
        Friend Group As String
        Friend Name As String
        Friend Unit As String
        Friend Value As Double?
    End Class

    Friend Shared Function Clean(value As String) As String
        Dim result = Regex.Replace(If(value, "").Replace("\P", " ").Replace("\~", " "), "\\[AaCcFfHhQqTtWw][^;]*;", "")
        Return Regex.Replace(result, "\\[LlOoKk]", "").Replace("{", "").Replace("}", "").Trim()
    End Function

    Friend Shared Function Key(value As String) As String
        ' All whitespace is removed, so spaced labels compare equal. Two spelling variants are
        ' folded, and 흙쌓기 becomes 성토 while both spellings of 흙깎기 become 절토; label lists elsewhere
        ' must use these folded forms.
        Dim result = Regex.Replace(Clean(value), "\s+", "").Replace("벌개제근", "벌개재근").Replace("측구", "축구")
        Return If(result = "흙쌓기", "성토", If(result = "흙깍기" OrElse result = "흙깎기", "절토", result))
    End Function

    Friend Shared Function ParseStation(value As String) As Section
        ' Key has already removed spaces, so "NO. 3 + 10.00 (좌안)" matches and yields Number 3,
        ' Offset 10 and Side "좌안". Either the NO prefix (any case, optional dot) or 측점 with an
        ' ASCII or full-width colon is accepted. An absent side leaves Groups(3).Value empty.
        Dim match = Regex.Match(Key(value), "^(?:NO\.?|측점[:：]?)(\d+)(?:\+(\d+(?:\.\d+)?))?-?(?:\((좌안|우안)\))?$", RegexOptions.IgnoreCase)
        If Not match.Success Then Return Nothing
        Dim no As Integer, offset As Double
        ' A station number too large for Integer fails TryParse, so that text is not treated as a
        ' title at all.
        If Not Integer.TryParse(match.Groups(1).Value, no) OrElse Not Double.TryParse(If(match.Groups(2).Success, match.Groups(2).Value, "0"), System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, offset) Then Return Nothing
        Return New Section With {.Number = no, .Offset = offset, .Side = match.Groups(3).Value, .Source = Clean(value)}
    End Function

    Friend Shared Function Quantity(value As String) As Double?
        Dim text = Clean(value).Trim()
        ' Dash variants and empty cells mean "no quantity" and become Nothing rather than zero.
        If {"-", "–", "—", ""}.Contains(text) Then Return Nothing
        ' Only plain digits or correctly grouped thousands, each with optional decimals, pass this
        ' check: "1,234.5" is accepted, while "12,34", "-3" and "1e5" throw. Because the exception
        ' is an InvalidOperationException, Parse's fallback catch handles it during the fixed
        ' reading.
        If Not Regex.IsMatch(text, "^(?:\d+|\d{1,3}(?:,\d{3})+)(?:\.\d+)?$") Then Throw New InvalidOperationException("수량을 숫자로 읽을 수 없습니다: " & value)
        Dim result As Double
        ' A digit string too large for Double either fails to parse or yields infinity, and both
        ' outcomes throw.
        If Not Double.TryParse(text, System.Globalization.NumberStyles.AllowDecimalPoint Or System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture, result) OrElse Double.IsInfinity(result) Then Throw New InvalidOperationException("수량 범위를 확인하세요: " & value)
        Return result
    End Function

    Friend Shared Function Parse(items As List(Of TextItem)) As List(Of Section)
        ' Each table is expected to have exactly two "수량" headers, one for its left panel and one
        ' for its right.
        Dim numbers = items.Where(Function(t) ParseStation(t.Text) IsNot Nothing).ToList()
        Dim unitLabels = items.Where(Function(t) Key(t.Text) = "수량").ToList()
        If numbers.Count = 0 Then Throw New InvalidOperationException("측점 제목과 표 전체를 선택하세요.")
        Dim result As New List(Of Section)()
        Dim used As New HashSet(Of TextItem)()
        For Each number In numbers
            Dim pairs As New List(Of Tuple(Of TextItem, TextItem))()
            For Each unit In unitLabels
                For Each qty In unitLabels
                    Dim unitGap = qty.X - unit.X
                    Dim size = Math.Max(unit.Height, qty.Height)
                    ' A pair is kept only when qty lies more than four text heights to the right
                    ' of unit on the same row (within 0.75 heights). The title must sit at most
                    ' eight heights above the headers, with its X between unit.X + 8% and qty.X +
                    ' 20% of their gap. No third "수량" may lie between them on that row. With
                    ' heights 2.5, headers at (0, 100) and (100, 100), and the title at (40, 110),
                    ' every test passes. Pairing a header with itself fails because its gap is
                    ' zero.
                    If unitGap <= size * 4 OrElse Math.Abs(unit.Y - qty.Y) > size * 0.75 OrElse number.Y <= unit.Y OrElse number.Y - unit.Y > size * 8 OrElse number.X < unit.X + unitGap * 0.08 OrElse number.X > qty.X + unitGap * 0.2 OrElse unitLabels.Any(Function(t) t.X > unit.X AndAlso t.X < qty.X AndAlso Math.Abs(t.Y - unit.Y) < size) Then Continue For
                    pairs.Add(Tuple.Create(unit, qty))
                Next
            Next
            ' Exactly one header pair must fit each title; zero or several pairs throw.
            If pairs.Count <> 1 Then Throw New InvalidOperationException(Clean(number.Text) & ": 좌·우 수량 열을 구분하지 못했습니다.")
            Dim leftUnit = pairs(0).Item1
            Dim rightUnit = pairs(0).Item2
            Dim pitch = rightUnit.X - leftUnit.X
            ' A header pair may be claimed by only one title.
            If Not used.Add(leftUnit) OrElse Not used.Add(rightUnit) Then Throw New InvalidOperationException("같은 표에 측점이 중복되어 있습니다.")
            ' This holds a lower Y limit. It is the top edge of the highest
            ' station title that sits below this table's header row and within its columns, so a
            ' table stacked underneath is cut out of this panel.
            Dim minY = Double.NegativeInfinity
            For Each other In numbers
                If other.Y < leftUnit.Y AndAlso other.X > leftUnit.X - pitch AndAlso other.X < rightUnit.X + pitch * 0.2 Then minY = Math.Max(minY, other.Y + other.Height)
            Next
            ' The panel spans one pitch left of the left header to 20% of a pitch right of the
            ' right header, and runs from minY up to the title's top edge.
            Dim panel = items.Where(Function(t) t.X > leftUnit.X - pitch AndAlso t.X < rightUnit.X + pitch * 0.2 AndAlso t.Y > minY AndAlso t.Y <= number.Y + number.Height).ToList()
            Dim section As Section = Nothing
            Try
                ' Single throws an InvalidOperationException unless the fixed reading yields
                ' exactly one section, and the catch below turns that into a fallback.
                section = ParseFixed(panel).Single()
                ' "층따기" is the first right-panel row, and its distance below the right header
                ' serves as the row pitch; Single also requires exactly one such label.
                Dim extraName = panel.Single(Function(t) Key(t.Text) = "층따기" AndAlso t.X > leftUnit.X AndAlso t.X < rightUnit.X)
                ' Any non-blank text lower than 10.55 row pitches below the right header means the
                ' table goes past the fixed ten rows, so the fixed result is discarded.
                If panel.Any(Function(t) t.Y < rightUnit.Y - (rightUnit.Y - extraName.Y) * 10.55 AndAlso Not {"", "-", "–", "—"}.Contains(Clean(t.Text))) Then section = Nothing
                Dim knownLabels = (LeftLabels.Concat(RightLabels).Concat({"절토", "표토제거", "면고르기", "비탈면보호공", "비탈면", "보호공", "축구", "호안", "시드스프레이", "높이"})).ToArray()
                For Each header In {leftUnit, rightUnit}
                    Dim unitX As Double = If(header Is leftUnit, leftUnit.X - pitch, leftUnit.X + pitch * 0.08)
                    ' unitX bounds the left panel at one pitch left of the left header, and bounds
                    ' the right panel just right of the left header, so each "단위" search stays in
                    ' its own panel.
                    Dim unit = panel.Single(Function(t) Key(t.Text) = "단위" AndAlso t.X > unitX AndAlso t.X < header.X AndAlso Math.Abs(t.Y - header.Y) < header.Height)
                    Dim tolerance = (header.X - unit.X) / 2
                    Dim unitPitch = rightUnit.Y - extraName.Y
                    For Each item In panel.Where(Function(t) t.Y < header.Y - header.Height AndAlso t.X > unitX AndAlso t.X < header.X + tolerance)
                        ' Unit and quantity texts must sit a whole number of rows (1 to 10) below
                        ' the header. A ratio of 3.2 passes, but 3.5 fails because it is 0.5 off a
                        ' whole row, and 10.5 is out of range.
                        If item.X >= unit.X - tolerance Then
                            Dim r = (header.Y - item.Y) / unitPitch
                            If r < 0.65 OrElse r > 10.35 OrElse Math.Abs(r - Math.Round(r)) > 0.35 Then section = Nothing
                        ElseIf Not knownLabels.Contains(Key(item.Text)) AndAlso Clean(item.Text) <> "" Then
                            section = Nothing
                        End If
                    Next
                Next
            Catch ex As InvalidOperationException
                section = Nothing
            End Try
            If section Is Nothing Then section = ReadVariable(panel, number, leftUnit, rightUnit)
            result.Add(section)
        Next
        ' Every "수량" header must have been claimed by a title, so a table selected without its
        ' title throws.
        If used.Count <> unitLabels.Count Then Throw New InvalidOperationException("측점과 연결되지 않은 수량 표가 있습니다.")
        Return result
    End Function

    Private Shared Function UnitKey(value As String) As String
        ' After Key removes spaces, "M²", "m^2" and "㎡" all become "m2", and "㎥" becomes "m3",
        ' ready for VariableColumn's comparison.
        Return Key(value).ToLowerInvariant().Replace("²", "2").Replace("³", "3").Replace("^", "").Replace("㎡", "m2").Replace("㎥", "m3")
    End Function

    Private Shared Function ReadVariable(items As List(Of TextItem), title As TextItem, left As TextItem, right As TextItem) As Section
        Dim section = ParseStation(title.Text)
        Dim pitch = right.X - left.X
        ' Only texts above the header row are searched for 좌안/우안, the same area ParseFixed uses
        ' for its side check.
        Dim labels = items.Where(Function(t) t.Y > left.Y).Select(Function(t) Key(t.Text)).ToList()
        Dim leftLabel = labels.Any(Function(s) s.Contains("좌안"))
        Dim rightLabel = labels.Any(Function(s) s.Contains("우안"))
        If leftLabel AndAlso rightLabel Then Throw New InvalidOperationException(section.Station & ": 좌안·우안 제목이 중복되었습니다.")
        ' A side written in the title itself takes precedence over a side found in the panel
        ' labels.
        If section.Side = "" Then section.Side = If(leftLabel, "좌안", If(rightLabel, "우안", ""))
        section.Quantities(6) = Nothing
        For Each header In {left, right}
            Dim unitX As Double = If(header Is left, left.X - pitch, left.X + pitch * 0.08)
            Dim units = items.Where(Function(t) Key(t.Text) = "단위" AndAlso t.X > unitX AndAlso t.X < header.X AndAlso Math.Abs(t.Y - header.Y) <= header.Height * 0.75).ToList()
            If units.Count <> 1 Then Throw New InvalidOperationException(section.Station & ": 단위 열 제목을 확인하세요.")
            ' tolerance is half the distance from the "단위" header to the "수량" header, so the unit
            ' and quantity columns are told apart at their midpoint.
            Dim tolerance = (header.X - units(0).X) / 2
            Dim bodyTexts = items.Where(Function(t) t.Y < header.Y - header.Height AndAlso t.X > unitX AndAlso t.X < header.X + tolerance).ToList()
            ' Every row must repeat a unit text near the unit column (within 0.8 tolerance). These
            ' texts, ordered top to bottom, define the rows.
            Dim repeats = bodyTexts.Where(Function(t) Math.Abs(t.X - units(0).X) < tolerance * 0.8).OrderByDescending(Function(t) t.Y).ToList()
            If repeats.Count = 0 Then Throw New InvalidOperationException(section.Station & ": 변경된 표는 각 행의 단위가 필요합니다.")
            Dim used As New HashSet(Of TextItem)()
            Dim seen As New HashSet(Of String)()
            For index = 0 To repeats.Count - 1
                Dim unit = repeats(index)
                Dim rowGap = header.Y - unit.Y
                ' rowGap is the smallest vertical distance to the header or to a neighbouring unit
                ' row. With the header at 100 and units at 95, 90 and 84, the row at 90 gets
                ' min(10, 5, 6) = 5.
                If index > 0 Then rowGap = Math.Min(rowGap, repeats(index - 1).Y - unit.Y)
                If index + 1 < repeats.Count Then rowGap = Math.Min(rowGap, unit.Y - repeats(index + 1).Y)
                If rowGap <= unit.Height * 0.5 Then Throw New InvalidOperationException(section.Station & ": 단위 행이 중복되거나 겹칩니다.")
                ' A row captures texts within 35% of its gap, capped at 0.9 text heights. With
                ' rowGap 5 and height 2.5, that is min(1.75, 2.25) = 1.75.
                Dim rowTolerance = Math.Min(rowGap * 0.35, unit.Height * 0.9)
                ' Labels are sorted right to left, so labelsInRow(0) is the item name next to the
                ' unit, and a second text further left is taken as its group.
                Dim labelsInRow = bodyTexts.Where(Function(t) t.X < units(0).X - tolerance AndAlso Math.Abs(t.Y - unit.Y) <= rowTolerance).OrderByDescending(Function(t) t.X).ToList()
                Dim quantitiesInRow = bodyTexts.Where(Function(t) Math.Abs(t.X - header.X) < tolerance AndAlso Math.Abs(t.Y - unit.Y) <= rowTolerance).ToList()
                If labelsInRow.Count = 0 OrElse quantitiesInRow.Count > 1 Then Throw New InvalidOperationException(section.Station & ": 공종 또는 수량 행을 확인하세요.")
                Dim primaryName = labelsInRow(0)
                Dim name = Key(primaryName.Text), unitText = UnitKey(unit.Text), group = If(labelsInRow.Count = 2, Key(labelsInRow(1).Text), "")
                If labelsInRow.Count > 2 Then Throw New InvalidOperationException(section.Station & ": 한 행에 여러 공종 문자가 있습니다.")
                Dim value = If(quantitiesInRow.Count = 0, CType(Nothing, Double?), Quantity(quantitiesInRow(0).Text))
                If quantitiesInRow.Count = 1 Then used.Add(quantitiesInRow(0))
                used.Add(primaryName) : used.Add(unit) : If labelsInRow.Count = 2 Then used.Add(labelsInRow(1))
                Dim column = VariableColumn(name, group, unitText)
                ' Repeating a group and name only matters when the row maps to a column; repeated
                ' extras are allowed.
                If Not seen.Add(group & "/" & name) AndAlso column > 0 Then Throw New InvalidOperationException(section.Station & ": 공종이 중복됩니다: " & name)
                If column > 0 AndAlso section.Quantities.ContainsKey(column) AndAlso column <> 6 Then Throw New InvalidOperationException(section.Station & ": 같은 엑셀 항목이 중복됩니다: " & name)
                If column > 0 Then
                    section.Quantities(column) = value
                Else
                    ' Rows without a column are kept as extras, and a missing group is marked "연결
                    ' 확인 필요".
                    section.Extras.Add(New ExtraQuantity With {.Group = If(group = "", "연결 확인 필요", group), .Name = Clean(primaryName.Text), .Unit = Clean(unit.Text), .Value = value})
                End If
            Next
            ' After all rows are read, any non-blank text in the quantity column that no row
            ' claimed makes the table ambiguous and throws.
            If bodyTexts.Any(Function(t) Math.Abs(t.X - header.X) < tolerance AndAlso Not used.Contains(t) AndAlso Not {"", "-", "–", "—"}.Contains(Clean(t.Text))) Then Throw New InvalidOperationException(section.Station & ": 단위·공종과 연결되지 않은 수량이 있습니다.")
            Dim groupTitles = {"절토", "표토제거", "면고르기", "비탈면보호공", "축구", "호안"}
            ' Unclaimed texts left of the unit column are allowed only when they are group titles.
            If bodyTexts.Any(Function(t) t.X < units(0).X - tolerance AndAlso Not used.Contains(t) AndAlso Not groupTitles.Contains(Key(t.Text)) AndAlso Clean(t.Text) <> "") Then Throw New InvalidOperationException(section.Station & ": 단위와 연결되지 않은 공종이 있습니다.")
        Next
        Return section
    End Function

    Private Shared Function VariableColumn(name As String, group As String, unit As String) As Integer
        Dim column = 0
        ' When a group is present, only these group/name combinations map to a column; any other
        ' grouped row becomes an extra. 절토 maps only under 면고르기, and 성토 without a group is
        ' 흙쌓기, which Key folds to 성토.
        If group <> "" AndAlso Not (((group = "절토" AndAlso {"토사", "리핑암", "발파암"}.Contains(name))) OrElse ((group = "표토제거" AndAlso {"답", "답외"}.Contains(name))) OrElse ((group = "면고르기" AndAlso {"성토", "절토"}.Contains(name))) OrElse ((group = "비탈면보호공" AndAlso {"줄떼", "거적떼"}.Contains(name)))) Then Return 0
        Select Case name
            Case "흙쌓기" : column = 5
            Case "토사" : column = 6
            Case "리핑암" : column = 8
            Case "발파암" : column = 9
            Case "답" : column = 10
            Case "답외" : column = 11
            Case "성토" : column = If(group = "면고르기", 12, 5)
            Case "절토" : If group = "면고르기" Then column = 13
            Case "줄떼" : column = 14
            Case "거적떼" : column = 15
            Case "층따기" : column = 16
            Case "법면다짐" : column = 17
            Case "벌목" : column = 18
            Case "벌개재근" : column = 19
            Case "호안길이" : column = 23
            Case "사석부설" : column = 24
            Case "필터매트" : column = 25
        End Select
        ' Columns 10–15, 17 and 23 expect "m", and all others expect "m2". A mismatch returns 0,
        ' so the row becomes an extra: 줄떼 with "m" maps to 14, but with "m2" it maps to 0.
        Dim expected = If({10, 11, 12, 13, 14, 15, 17, 23}.Contains(column), "m", "m2")
        If unit <> expected Then Return 0
        Return column
    End Function

    Private Shared Function ParseFixed(items As List(Of TextItem)) As List(Of Section)
        Dim numbers = items.Where(Function(t) ParseStation(t.Text) IsNot Nothing).ToList()
        If numbers.Count = 0 Then Throw New InvalidOperationException("NO.3+10.00 형식의 측점을 찾지 못했습니다. 측점 제목과 표 전체를 선택하세요.")
        Dim units = items.Where(Function(t) Key(t.Text) = "수량").ToList()
        Dim used As New HashSet(Of TextItem)()
        Dim result As New List(Of Section)()
        For Each number In numbers
            Dim pairs As New List(Of Tuple(Of TextItem, TextItem))()
            For Each left As TextItem In units
                For Each right As TextItem In units
                    Dim gap = right.X - left.X, size = Math.Max(left.Height, right.Height)
                    If gap > size * 4 AndAlso Math.Abs(left.Y - right.Y) <= size * 0.75 Then
                        Dim nameY = (left.Y + right.Y) / 2, nameGap = number.Y - nameY
                        ' Unlike Parse, this measures the title's height above the midpoint of the
                        ' two header Ys, and it applies the same X window.
                        If nameGap > 0 AndAlso nameGap <= size * 8 AndAlso number.X >= left.X + gap * 0.08 AndAlso number.X <= right.X + gap * 0.2 AndAlso Not units.Any(Function(t) t.X > left.X AndAlso t.X < right.X AndAlso Math.Abs(t.Y - left.Y) < left.Height) Then pairs.Add(Tuple.Create(left, right))
                    End If
                Next
            Next
            If pairs.Count <> 1 Then Throw New InvalidOperationException(Clean(number.Text) & ": 좌·우 수량 열을 구분하지 못했습니다. 표를 하나씩 선택하거나 회전·배치를 확인하세요.")
            Dim leftUnit = pairs(0).Item1, rightUnit = pairs(0).Item2
            If Not used.Add(leftUnit) OrElse Not used.Add(rightUnit) Then Throw New InvalidOperationException("같은 표에 측점이 중복되어 있습니다.")
            Dim section = ParseStation(number.Text)
            Dim pitch = rightUnit.X - leftUnit.X
            ' The first right-panel row must be a single "층따기" less than five header heights below
            ' the right header.
            Dim firstUnit = items.Where(Function(t) Key(t.Text) = "층따기" AndAlso t.X > leftUnit.X + pitch * 0.08 AndAlso t.X < rightUnit.X AndAlso t.Y < rightUnit.Y AndAlso rightUnit.Y - t.Y < rightUnit.Height * 5).ToList()
            If firstUnit.Count <> 1 Then Throw New InvalidOperationException(section.Station & ": 첫 수량 행(층따기)을 구분하지 못했습니다.")
            Dim firstQuantityRowGap = rightUnit.Y - firstUnit(0).Y
            ' Ten rows plus about half a pitch fit above this limit. With the header at 100 and
            ' 층따기 at 96, the pitch is 4, the limit is 57.8, and the tenth row at 60 stays inside
            ' it.
            Dim firstLabelY = rightUnit.Y - firstQuantityRowGap * 10.55
            Dim dataItems = items.Where(Function(t) t.X > leftUnit.X - pitch AndAlso t.X < rightUnit.X + pitch * 0.2 AndAlso t.Y < leftUnit.Y AndAlso t.Y > firstLabelY).ToList()
            ' A "높이" label between the headers selects the embankment layout, which must also show
            ' its 축구 and 호안 group titles at their expected heights.
            If dataItems.Any(Function(t) Key(t.Text) = "높이" AndAlso t.X > leftUnit.X AndAlso t.X < rightUnit.X) Then
                section.StructureGroup = "호안"
                RequireGroup(dataItems, "축구", leftUnit.X, rightUnit.X, rightUnit.Y - firstQuantityRowGap * 3.5, firstQuantityRowGap)
                RequireGroup(dataItems, "호안", leftUnit.X, rightUnit.X, rightUnit.Y - firstQuantityRowGap * 6, firstQuantityRowGap)
                ' The shared label and column arrays are cloned before row 8 is swapped to 시드스프레이
                ' with column 0, so the default layout stays intact.
                Dim embankmentLabels = CType(LeftLabels.Clone(), String())
                Dim embankmentColumns = CType(LeftColumns.Clone(), Integer())
                embankmentLabels(8) = "시드스프레이"
                embankmentColumns(8) = 0
                ReadPanel(dataItems, items, section, leftUnit, leftUnit.X - pitch, embankmentLabels, embankmentColumns, firstQuantityRowGap)
                ' Rows with column 0 become extras, and rows with empty labels must be blank.
                ReadPanel(dataItems, items, section, rightUnit, leftUnit.X + pitch * 0.08, {"층따기", "법면다짐", "터파기", "되메우기", "터파기", "되메우기", "높이", "호안길이", "", ""}, {16, 17, 0, 0, 20, 21, 0, 23, 0, 0}, firstQuantityRowGap)
            Else
                section.StructureGroup = "측구"
                ReadPanel(dataItems, items, section, leftUnit, leftUnit.X - pitch, LeftLabels, LeftColumns, firstQuantityRowGap)
                ReadPanel(dataItems, items, section, rightUnit, leftUnit.X + pitch * 0.08, RightLabels, RightColumns, firstQuantityRowGap)
            End If
            ' Texts between the header row and the title's top edge are searched for 좌안/우안 when
            ' the title names no side.
            Dim headerLabels = items.Where(Function(t) t.Y > leftUnit.Y AndAlso t.Y <= number.Y + number.Height AndAlso t.X > leftUnit.X - pitch AndAlso t.X <= rightUnit.X + pitch * 0.2).Select(Function(t) Key(t.Text)).ToArray()
            Dim panelLeft = headerLabels.Any(Function(s) s.Contains("좌안")), panelRight = headerLabels.Any(Function(s) s.Contains("우안"))
            If panelLeft AndAlso panelRight Then Throw New InvalidOperationException(section.Station & ": 좌안·우안 제목이 중복되었습니다.")
            If String.IsNullOrEmpty(section.Side) Then section.Side = If(panelLeft, "좌안", If(panelRight, "우안", ""))
            result.Add(section)
        Next
        If used.Count <> units.Count Then Throw New InvalidOperationException("측점과 연결되지 않은 수량 표가 있습니다. 선택 범위를 확인하세요.")
        Return result
    End Function

    Private Shared Sub RequireGroup(panel As List(Of TextItem), name As String, minX As Double, maxX As Double, y As Double, pitch As Double)
        ' Exactly one matching title must lie within 0.4 row pitches of the expected height.
        If panel.Where(Function(t) Key(t.Text) = name AndAlso t.X > minX AndAlso t.X < maxX AndAlso Math.Abs(t.Y - y) < pitch * 0.4).Count() <> 1 Then Throw New InvalidOperationException(name & " 구분 제목을 확인할 수 없습니다. 표 전체를 선택하세요.")
    End Sub

    Private Shared Sub ReadPanel(panel As List(Of TextItem), all As List(Of TextItem), section As Section, header As TextItem, minX As Double, labels As String(), columns As Integer(), pitch As Double)
        ' The search uses all items rather than the panel, because the panel excludes the header
        ' row. The "단위" text nearest the header wins.
        Dim unitColumns = all.Where(Function(t) Key(t.Text) = "단위" AndAlso t.X > minX AndAlso t.X < header.X AndAlso Math.Abs(t.Y - header.Y) <= header.Height * 0.75).OrderByDescending(Function(t) t.X).ToList()
        If unitColumns.Count = 0 Then Throw New InvalidOperationException(section.Station & ": 단위 열 제목이 없습니다.")
        Dim tolerance = (header.X - unitColumns(0).X) / 2
        For row = 0 To labels.Length - 1
            ' Row i is expected at header.Y - (i + 1) * pitch, and texts within 0.35 pitch of that
            ' height count as part of it.
            Dim y = header.Y - (row + 1) * pitch, label = labels(row)
            If label = "" Then
                Dim extras = panel.Where(Function(t) t.X > minX AndAlso t.X < header.X + tolerance AndAlso Math.Abs(t.Y - y) < pitch * 0.35 AndAlso Not {"", "-", "–", "—"}.Contains(Clean(t.Text))).ToList()
                If extras.Count <> 0 Then Throw New InvalidOperationException(section.Station & ": 지원하지 않는 추가 행이 있습니다. 공종 연결을 확인하세요.")
            Else
                Dim labelItems = panel.Where(Function(t) t.X > minX AndAlso t.X < unitColumns(0).X - tolerance * 0.3 AndAlso Math.Abs(t.Y - y) < pitch * 0.35 AndAlso Key(t.Text) = label).ToList()
                If labelItems.Count <> 1 Then Throw New InvalidOperationException(section.Station & ": '" & label & "' 행이 없거나 중복입니다. 제공된 2단 10행 표 전체를 선택하세요.")
                ' The quantity is matched at the label's actual Y rather than the ideal row
                ' height.
                Dim quantities = panel.Where(Function(t) t.X > header.X - tolerance AndAlso t.X < header.X + tolerance AndAlso Math.Abs(t.Y - labelItems(0).Y) < pitch * 0.35).ToList()
                If quantities.Count > 1 Then Throw New InvalidOperationException(section.Station & ": '" & label & "' 수량이 중복입니다.")
                Dim value = If(quantities.Count = 0, CType(Nothing, Double?), Quantity(quantities(0).Text))
                If columns(row) = 0 Then
                    Dim unit = panel.Where(Function(t) Math.Abs(t.X - unitColumns(0).X) < tolerance AndAlso Math.Abs(t.Y - y) < pitch * 0.35).ToList()
                    If unit.Count <> 1 Then Throw New InvalidOperationException(section.Station & ": " & label & " 단위를 확인하세요.")
                    ' 시드스프레이 is grouped under 비탈면보호공 and 높이 under 호안, while other column-0 labels
                    ' go under 축구.
                    section.Extras.Add(New ExtraQuantity With {.Group = If(label = "시드스프레이", "비탈면보호공", If(label = "높이", "호안", "축구")), .Name = label, .Unit = Clean(unit(0).Text), .Value = value})
                Else
                    ' Within each layout the column numbers are distinct, so Add does not collide
                    ' across rows or panels.
                    section.Quantities.Add(columns(row), value)
                End If
            End If
        Next
    End Sub

    Friend Shared Function Ordered(sections As IEnumerable(Of Section), interval As Double) As List(Of Section)
        If Double.IsNaN(interval) OrElse Double.IsInfinity(interval) OrElse interval <= 0 Then Throw New InvalidOperationException("측점 간격은 0보다 커야 합니다.")
        ' Sections sort by chainage and then by side, using ordinal comparison.
        Dim list = sections.OrderBy(Function(s) s.Chainage(interval)).ThenBy(Function(s) s.Side, StringComparer.Ordinal).ToList()
        If list.Count = 0 Then Throw New InvalidOperationException("가져올 표가 없습니다.")
        Dim seen As New HashSet(Of String)()
        For Each s In list
            ' An offset at or above the interval would overlap the next station: with interval 20,
            ' 3+25 gives 85, which sorts after 4+0 at 80.
            If s.Offset >= interval Then Throw New InvalidOperationException(s.Station & ": 추가거리가 측점 간격 이상입니다. 측점 간격 설정을 확인하세요.")
            If Not seen.Add(s.Station & "/" & s.Side) Then Throw New InvalidOperationException(s.Station & " " & s.Side & ": 동일한 측점·안의 표가 중복입니다. 중복 표를 제외하세요.")
            ' Each section must have 토사 under column 6 (토사DZ) and nothing under column 7.
            If Not s.Quantities.ContainsKey(6) OrElse s.Quantities.ContainsKey(7) Then Throw New InvalidOperationException("토사 수량은 DZ에만 연결해야 합니다.")
        Next
        Return list
    End Function

    Friend Shared Function Matrix(rows As List(Of Section), interval As Double) As Object(,)
        ' The result is a zero-based array with one row per section and 25 columns, matching
        ' ColumnNames.
        Dim list = Ordered(rows, interval), result(list.Count - 1, 24) As Object, previousChainage As New Dictionary(Of String, Double)
        For row = 0 To list.Count - 1
            Dim s = list(row)
            result(row, 0) = s.Number : result(row, 1) = "+" : result(row, 2) = s.Offset
            ' The distance is measured from the previous section on the same side, rounded to 8
            ' decimals, and is 0 for the first section of each side. With interval 20, left 3+10
            ' (70) followed by left 4+0 (80) gives 10.
            result(row, 3) = If(previousChainage.ContainsKey(s.Side), Math.Round(s.Chainage(interval) - previousChainage(s.Side), 8), 0)
            previousChainage(s.Side) = s.Chainage(interval)
            For Each pair In s.Quantities
                ' Quantity key k goes to index k - 1, and blank quantities leave their cell as
                ' Nothing.
                If pair.Value.HasValue Then result(row, pair.Key - 1) = pair.Value.Value
            Next
        Next
        Return result
    End Function

End Class
