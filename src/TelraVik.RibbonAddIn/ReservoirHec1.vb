' Turns a reservoir routing input into an HEC-1 input deck, runs an external HEC-1 executable in a
' new output folder, and reads its results back. Run first validates timing through CheckTime. It
' then builds a stage–storage–discharge table of at most 20 points, rounding every value to the
' precision its fixed-width field can hold using F and Rounded. After writing ROUTE.DAT and
' feeding the engine its file names on standard input, it parses PUNCH and ROUTE.OUT and
' cross-checks them against the generated table and inflow. Outputs and notes collect in a Result,
' and failures inside the Try are rethrown with the folder path appended.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>HEC-1 계산 엔진을 호출하여 DSS까지 산출합니다.</summary>
Public NotInheritable Class ReservoirHec1
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>
    ''' Tries G7 down to G1 and keeps the first text that fits the width. For example, 123.456789 in
    ''' width 6 is 8 characters at G7 and 7 at G6, so it becomes "123.46" at G5. It throws only when
    ''' even one significant digit is too wide.
    ''' </summary>
    Private Shared Function F(ByVal v As Double, ByVal width As Integer) As String
        For digits = 7 To 1 Step -1
            Dim t = v.ToString("G" & digits.ToString(Inv), Inv)
            If t.Length <= width Then Return t.PadLeft(width)
        Next
        Throw New ArgumentException("HEC-1 입력 숫자의 크기가 허용 범위를 초과합니다.")
    End Function

    ''' <summary>
    ''' Each record holds up to ten values: the first is 6 wide and the rest are 8 wide, so a full
    ''' line is 2+6+9*8 = 80 characters. A 23-value array gives records of 10, 10 and 3 values.
    ''' </summary>
    Private Shared Sub Records(ByVal lines As List(Of String), ByVal tag As String, ByVal a() As Double)
        For i = 0 To a.Length - 1 Step 10
            Dim s = tag
            For j = i To Math.Min(i + 9, a.Length - 1)
                s &= F(a(j), If(j = i, 6, 8))
            Next
            lines.Add(s)
        Next
    End Sub

    ''' <summary>실제 입력과 HEC-1 필드에 적용되는 값을 같은 정밀도로 맞춥니다.</summary>
    Private Shared Function Rounded(ByVal a() As Double) As Double()
        ' Field widths follow index mod 10 exactly as in Records, so each parsed value equals what
        ' HEC-1 reads from that field when the array is written by Records starting at index 0.
        Return a.Select(Function(v, i) Double.Parse(F(v, If(i Mod 10 = 0, 6, 8)), Inv)).ToArray()
    End Function

    ''' <summary>
    ''' Inflow times are compared in minutes. With StepSeconds 300, dt is 5, and a last time of 1495
    ''' gives 299 and passes, while 1500 gives 300 and fails.
    ''' </summary>
    Public Shared Sub CheckTime(ByVal input As ReservoirModel.Input)
        ReservoirModel.Validate(input)
        Dim dt = input.StepSeconds / 60.0
        ReservoirModel.Require(dt >= 1 AndAlso Math.Abs(dt - Math.Round(dt)) < 0.00000001, "HEC-1 계산간격은 60초 이상의 정수 분입니다. 60, 120, 300, 600초 등을 입력하세요.")
        ReservoirModel.Require(input.Times.All(Function(t) Math.Abs(t / dt - Math.Round(t / dt)) < 0.00000001), "유입자료의 모든 시간이 계산간격의 배수여야 합니다. 간격을 줄이거나 유입자료 시간을 확인하세요.")
        ReservoirModel.Require(input.Times.Last() / dt <= 299, "HEC-1은 한 번에 300개 시점까지 계산합니다. 종료시간을 줄이거나 계산간격을 늘리세요. 자료를 자동으로 잘라내지는 않습니다.")
    End Sub

    Public Shared Function Run(ByVal input As ReservoirModel.Input, ByVal engine As String, ByVal outputRoot As String) As Result
        CheckTime(input)
        ' Only these step lengths map to a DSS interval written later as "1HOUR" or "nMIN".
        ReservoirModel.Require({60.0, 300, 600, 900, 1800, 3600}.Contains(input.StepSeconds), "HEC-1 DSS 직접 출력은 1·5·10·15·30·60분 간격을 지원합니다.")
        ReservoirModel.Require(File.Exists(engine), "HEC1.EXE를 찾지 못했습니다. TelraVik 설치 폴더의 실행파일을 확인하세요. 자체 추적으로 대체하지 않습니다.")
        Dim r As New Result

        ' The table starts from capacity-curve levels up to the dam plus the dam itself. Outlet
        ' opening levels (invert for the horizontal-pipe kind, crest otherwise, raised to
        ' tailwater) are added only when strictly inside the curve range, so discharge-curve kinks
        ' fall on table points.
        Dim tableLevels As New SortedSet(Of Double)(input.Levels.Where(Function(z) z <= input.Dam))
        tableLevels.Add(input.Dam)
        For Each o In input.Outlets
            Dim elev = If(o.Kind = "수평관", Math.Max(o.Invert, input.Tailwater), Math.Max(o.Crest, input.Tailwater))
            If elev > input.Levels(0) AndAlso elev < input.Dam Then tableLevels.Add(elev)
        Next
        ReservoirModel.Require(tableLevels.Count <= 20, "HEC-1 수위–용량–방류표는 20점까지 지원합니다. 용량표 절점과 시설 개방수위를 합한 점이 20개를 초과합니다. 중요한 절점을 유지해 용량표를 정리하세요.")
        Dim full As New SortedSet(Of Double)(tableLevels)
        ' A 401-point uniform grid plus the table levels forms the reference curve; the SortedSet
        ' drops duplicates, so map.Add cannot meet an existing key.
        For i = 0 To 400 : full.Add(input.Levels(0) + (input.Dam - input.Levels(0)) * i / 400.0) : Next
        Dim elevs = full.ToArray()
        Dim flows = elevs.Select(Function(z) input.Outlets.Sum(Function(o) ReservoirModel.Flow(o, z, input.Tailwater))).ToArray()
        Dim map As New Dictionary(Of Double, Double)
        For i = 0 To elevs.Length - 1 : map.Add(elevs(i), flows(i)) : Next

        ' Greedy refinement: each pass interpolates the current table and adds the grid level
        ' whose flow deviates most. It stops at 20 points or when every grid level is already in
        ' the table, since best stays -1 then.
        While tableLevels.Count < 20
            Dim xs = tableLevels.ToArray(), ys = xs.Select(Function(v) map(v)).ToArray()
            Dim best = -1, diff = -1.0
            For i = 0 To elevs.Length - 1
                If Not tableLevels.Contains(elevs(i)) Then
                    Dim d = Math.Abs(flows(i) - ReservoirModel.Interp(xs, ys, elevs(i)))
                    If d > diff Then diff = d : best = i
                End If
            Next
            If best < 0 Then Exit While
            tableLevels.Add(elevs(best))
        End While

        ' Volumes are rounded in thousand m³, matching the SV field, then scaled back. Discharges
        ' are recomputed at the rounded levels.
        r.Levels = Rounded(tableLevels.ToArray())
        r.Volumes = Rounded(r.Levels.Select(Function(z) ReservoirModel.Interp(input.Levels, input.Volumes, z) / 1000.0).ToArray()).Select(Function(s) s * 1000.0).ToArray()
        r.Discharges = Rounded(r.Levels.Select(Function(z) input.Outlets.Sum(Function(o) ReservoirModel.Flow(o, z, input.Tailwater))).ToArray())
        ' Rounding can merge close points, so strict increase of level and volume and
        ' non-decreasing discharge are checked only after rounding.
        For i = 1 To r.Levels.Length - 1
            ReservoirModel.Require(r.Levels(i) > r.Levels(i - 1) AndAlso r.Volumes(i) > r.Volumes(i - 1), "HEC-1 필드 정밀도에서 수위 또는 용량이 중복됩니다. 절점 간격과 단위를 확인하세요.")
            ReservoirModel.Require(r.Discharges(i) >= r.Discharges(i - 1), "HEC-1 방류량표가 증가하지 않습니다. 시설 제원을 확인하세요.")
        Next
        ReservoirModel.Require(r.Discharges.Last() > 0 OrElse input.Pumps.Count > 0, "제방고까지 방류가 발생하지 않습니다. 시설 개방표고를 확인하세요.")
        ' Largest gap between the 401-point reference flows and the final rounded table; it only
        ' triggers a warning near the end.
        r.CurveError = elevs.Select(Function(z, j) Math.Abs(flows(j) - ReservoirModel.Interp(r.Levels, r.Discharges, z))).Max()

        Dim [step] As Integer = CInt(input.StepSeconds / 60.0)
        ' Ordinates start at time 0, so a last time of 120 minutes at a 5-minute step gives 25
        ' values.
        Dim n As Integer = CInt(input.Times.Last() / [step]) + 1
        Dim inflow = Enumerable.Range(0, n).Select(Function(j) ReservoirModel.Interp(input.Times, input.Inflows, j * [step])).ToArray()
        ' 계산 간격 길이의 빈 말단 구간을 피하기 위해 정밀 입력 자료에만 0 유입 장식수를 1E-10 m³/s로 표시합니다. 사용자에게 돌려주는 유입곡선은 0입니다.
        Dim inflowTerminalMarker = inflow.Last() = 0.0
        If inflowTerminalMarker Then inflow(n - 1) = 0.0000000001
        ' Rounding here lets the later comparison with the INFLOW hydrograph use the exact values
        ' written to the QI fields.
        inflow = Rounded(inflow)
        ' The timestamp plus 8 GUID hex characters keeps runs in the same second from sharing a
        ' folder.
        r.Folder = Path.Combine(outputRoot, "HEC1_" & Date.Now.ToString("yyyyMMdd_HHmmss", Inv) & "_" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(r.Folder)

        Try
            ' The IT record carries the step in minutes and the ordinate count n. Every station
            ' uses the same KO/KF pair, which the PUNCH parsing below relies on for one HYDROGRAPH
            ' block per station.
            Dim lines As New List(Of String) From {
                "ID TELRAVIK RESERVOIR ROUTING - HEC-1",
                "IT" & F([step], 6) & " 01JAN00" & F(0, 8) & F(n, 8),
                "IO     1       0",
                "IM",
                "KKINFLOW",
                "KO     1       1       0       1",
                "KF   YES(5E16.8)",
                "BA     1"}
            Records(lines, "QI", inflow)
            lines.AddRange({"KK  POND", "KO     1       1       0       1", "KF   YES(5E16.8)", "RS     1    ELEV" & F(input.Initial, 8)})
            Records(lines, "SV", r.Volumes.Select(Function(v) v / 1000.0).ToArray())
            Records(lines, "SE", r.Levels)
            Records(lines, "SQ", r.Discharges)
            Records(lines, "SE", r.Levels)
            lines.AddRange({
                "ZW A=WS B=POND C=STAGE F=RESULT",
                "ZW A=WS B=POND C=STORE F=RESULT"})
            ' One WP record per pump group uses capacity times count, and the PUMP station reads
            ' the PMPS flow back through WR.
            If input.Pumps.Count > 0 Then
                For Each p In input.Pumps
                    lines.Add("WP" & F(p.OnLevel, 6) & F(p.Capacity * p.Count, 8) & F(p.OffLevel, 8) & "    PMPS")
                Next
                lines.AddRange({"KK  PUMP", "KO     1       1       0       1", "KF   YES(5E16.8)", "WR  PMPS"})
            End If
            Dim stepText = If([step] = 60, "1HOUR", [step].ToString(Inv) & "MIN")
            ' The LEVEL and STORE stations pull the POND stage and storage from DSS via ZR, so
            ' they appear in PUNCH at full precision.
            For Each out In {"LEVEL", "STORE"}
                lines.AddRange({"KK" & out.PadLeft(6),
                                "KO     1       1       0       1",
                                "KF   YES(5E16.8)",
                                "BA     1",
                                "ZR =QI A=WS B=POND C=" & If(out = "LEVEL", "STAGE", "STORE") & " E=" & stepText & " F=RESULT"})
            Next
            lines.Add("ZZ")
            File.WriteAllLines(Path.Combine(r.Folder, "ROUTE.DAT"), lines, System.Text.Encoding.ASCII)

            ' The engine reads input, output and DSS file names from standard input; relative
            ' names resolve in the run folder.
            Using p = Process.Start(New ProcessStartInfo With {.FileName = Path.GetFullPath(engine), .Arguments = "",
                                    .RedirectStandardInput = True, .WorkingDirectory = r.Folder, .UseShellExecute = False, .CreateNoWindow = True,
                                    .RedirectStandardOutput = True, .RedirectStandardError = True})
                ' Both streams are drained asynchronously before waiting, so a full pipe buffer
                ' cannot stall the process.
                Dim outTask = p.StandardOutput.ReadToEndAsync()
                Dim errTask = p.StandardError.ReadToEndAsync()
                p.StandardInput.WriteLine("ROUTE.DAT")
                p.StandardInput.WriteLine("ROUTE.OUT")
                p.StandardInput.WriteLine("ROUTE.DSS")
                p.StandardInput.Close()
                If Not p.WaitForExit(60000) Then
                    p.Kill()
                    Throw New ArgumentException("HEC-1 실행이 60초 안에 끝나지 않아 중지했습니다.")
                End If
                ' The log is written before the exit code is checked, so it exists even when the
                ' run fails.
                File.WriteAllText(Path.Combine(r.Folder, "실행기록.txt"), outTask.Result & Environment.NewLine & errTask.Result, Encoding.UTF8)
                ReservoirModel.Require(p.ExitCode = 0, "HEC-1 실행이 실패했습니다.")
            End Using

            Dim outPath = Path.Combine(r.Folder, "ROUTE.OUT")
            ReservoirModel.Require(File.Exists(outPath), "HEC-1 OUT 파일이 생성되지 않았습니다.")
            Dim outText = File.ReadAllText(outPath)
            ' Success needs the normal-end banner and no error or abort text; WARNING text only
            ' adds a warning.
            ReservoirModel.Require(outText.Contains("NORMAL END OF HEC-1") AndAlso Not Regex.IsMatch(outText, "\*+\s*ERROR\s*\*+|PROGRAM ABORTED"), "HEC-1이 정상 종료하지 않았습니다. OUT 파일의 오류를 확인하세요.")
            If outText.Contains("WARNING") Then r.Warnings.Add("HEC-1 경고 발생: ROUTE.OUT의 WARNING 항목을 확인하세요. 불안정 경고이면 계산간격을 줄여 재검토하세요.")

            Dim punchText = File.ReadAllText(Path.Combine(r.Folder, "PUNCH"))
            Dim punched As New Dictionary(Of String, Double())
            ' Each block runs from its HYDROGRAPH header to the next header or end of text.
            ' Fortran D exponents are turned into E before parsing, and a repeated station name
            ' makes Add throw.
            For Each hydrograph As Match In Regex.Matches(punchText, "HYDROGRAPH\s+(INFLOW|POND|PUMP|LEVEL|STORE),[^\r\n]*[\r\n]+([\s\S]*?)(?=HYDROGRAPH|\z)")
                Dim values = New List(Of Double)
                For Each token In Regex.Split(hydrograph.Groups(2).Value.Trim(), "\s+")
                    Dim v As Double
                    ReservoirModel.Require(Double.TryParse(token.Replace("D"c, "E"c), Globalization.NumberStyles.Float, Inv, v) AndAlso Not Double.IsNaN(v) AndAlso Not Double.IsInfinity(v), "HEC-1 정밀 유량 출력을 읽을 수 없습니다.")
                    values.Add(v)
                Next
                punched.Add(hydrograph.Groups(1).Value, values.ToArray())
            Next
            ReservoirModel.Require(punched.ContainsKey("INFLOW") AndAlso punched.ContainsKey("POND") AndAlso punched("INFLOW").Length = n AndAlso punched("POND").Length = n, "HEC-1 출력 시점 수가 입력과 일치하지 않습니다.")
            Dim inHec = punched("INFLOW"), outHec = punched("POND")
            r.DirectStage = True
            ' Zeros stand in when there are no pumps, so Outflow equals the natural outflow.
            Dim pumpHec(n - 1) As Double
            For Each station In {"LEVEL", "STORE"}
                ReservoirModel.Require(punched.ContainsKey(station) AndAlso punched(station).Length = n, "HEC-1 펌프·수위·저류량 정밀 출력이 누락되었습니다.")
            Next
            If input.Pumps.Count > 0 Then
                ReservoirModel.Require(punched.ContainsKey("PUMP") AndAlso punched("PUMP").Length = n, "HEC-1 펌프 정밀 출력이 누락되었습니다.")
                pumpHec = punched("PUMP")
                ReservoirModel.Require(pumpHec.All(Function(v) v >= 0 AndAlso v <= input.Pumps.Sum(Function(o) o.Capacity * o.Count) + 0.00001), "HEC-1 펌프 배수량이 입력 용량 범위를 벗어납니다.")
            End If
            ' Each inflow value must match within 1E-9 absolute or one part in a million of the
            ' generated value, whichever is larger.
            ReservoirModel.Require(inHec.Select(Function(v, j) Math.Abs(v - inflow(j)) <= Math.Max(0.000000001, Math.Abs(inflow(j)) * 0.000001)).All(Function(v) v), "HEC-1이 읽은 유입곡선이 생성한 입력과 다릅니다.")
            ReservoirModel.Require(outHec.All(Function(v) v >= 0), "HEC-1에서 음수 방류량이 발생했습니다. 시간간격을 줄이세요.")
            Dim storage = ReservoirModel.Interp(r.Levels, r.Volumes, Double.Parse(F(input.Initial, 8), Inv))
            Dim stageRating As New List(Of Double)
            ' Per-outlet discharge curves at the table levels are used to split the HEC-1 total
            ' among outlets.
            Dim outPart = input.Outlets.Select(Function(o) r.Levels.Select(Function(z) ReservoirModel.Flow(o, z, input.Tailwater)).ToArray()).ToArray()
            For j = 0 To n - 1
                storage = punched("STORE")(j) * 1000.0
                Dim storageTol = Math.Max(0.001, r.Volumes.Last() * 0.000001)
                ReservoirModel.Require(storage >= r.Volumes(0) - storageTol AndAlso storage <= r.Volumes.Last() + storageTol, "HEC-1 추적 저류량이 용량표/제방고 범위를 벗어났습니다. 시간간격·저류용량·월류 조건을 확인하세요.")
                Dim lev = punched("LEVEL")(j)
                ReservoirModel.Require(lev >= r.Levels(0) - 0.00001 AndAlso lev <= input.Dam + 0.00001, "HEC-1 수위가 용량표/제방고 범위를 벗어났습니다. 펌프 용량·간격을 확인하세요.")
                ' Level and storage from DSS must agree through the table within 0.05 m³ or 1E-5
                ' of the top volume.
                ReservoirModel.Require(Math.Abs(ReservoirModel.Interp(r.Levels, r.Volumes, lev) - storage) <= Math.Max(0.05, r.Volumes.Last() * 0.00001), "HEC-1 DSS 수위와 저류량 단위/값이 일치하지 않습니다.")
                ' For example, parts 2 and 6 with an HEC-1 outflow of 10 scale to 2.5 and 7.5.
                ' When every part is zero, the near-zero outflow goes to the first outlet.
                Dim part = outPart.Select(Function(a) ReservoirModel.Interp(r.Levels, a, lev)).ToArray()
                Dim s = part.Sum()
                If s > 0 Then
                    For k = 0 To part.Length - 1
                        part(k) *= outHec(j) / s
                    Next
                Else
                    ReservoirModel.Require(outHec(j) <= 0.0000001, "시설별 배분유량을 구할 수 없습니다.")
                    If part.Length > 0 Then part(0) = outHec(j)
                End If
                ' The table discharge at the reported level minus the HEC-1 outflow must stay
                ' within 1E-4 absolute or 1E-4 of the top discharge.
                stageRating.Add(ReservoirModel.Interp(r.Levels, r.Discharges, lev) - outHec(j))
                r.Rows.Add(New ReservoirModel.Row With {.Time = j * [step], .Inflow = inHec(j), .Outflow = outHec(j) + pumpHec(j),
                    .NaturalOutflow = outHec(j), .PumpOutflow = pumpHec(j), .Storage = storage, .Level = lev, .Parts = part})
            Next
            r.RatingErrors = stageRating.ToArray()
            ReservoirModel.Require(stageRating.Max(Function(v) Math.Abs(v)) <= Math.Max(0.0001, r.Discharges.Last() * 0.0001), "HEC-1 유량과 직접 출력 수위–방류량표가 일치하지 않습니다. OUT을 확인하세요.")

            ' The first number on the line after the "(METERS)" heading that follows "PEAK STAGE"
            ' must match the highest DSS level within 0.011.
            Dim stageMatch = Regex.Match(outText, "PEAK STAGE[\s\S]*?\(METERS\)[^\r\n]*[\r\n]+\s*([0-9.E+\-]+)")
            ReservoirModel.Require(stageMatch.Success, "HEC-1 최고수위 출력값을 확인할 수 없습니다.")
            r.PeakStagePrinted = Double.Parse(stageMatch.Groups(1).Value, Inv)
            ReservoirModel.Require(Math.Abs(r.Rows.Max(Function(t) t.Level) - r.PeakStagePrinted) <= 0.011, "DSS 직접 출력 최고수위가 HEC-1 OUT 값과 다릅니다.")
            If r.CurveError > Math.Max(0.001, r.Discharges.Last() * 0.01) Then
                r.Warnings.Add("20점 방류표와 원식의 차이가 큽니다. HEC-1 실행정보에서 곡선 오차를 확인하세요.")
            End If
            Dim directText = If(input.Pumps.Count > 0, "펌프 WP/WR 분석: 수위·저류량은 HEC-1 DSS 직접 출력. 총방류=자연방류+펌프배수. 펌프 배수는 전체 그룹 합계. " & Environment.NewLine, "")
            Dim calculationNote = "계산엔진: HEC-1 / 초기조건 ELEV / 용량 SV 단위: 천m³ / 방류 SQ: m³/s" & Environment.NewLine & "시간별 수위·저류량: HEC-1 DSS 직접 출력. OUT 최고수위와 대조." & Environment.NewLine & "시설별 유량: 합계 HEC-1 방류량을 수위별 시설곡선 비율로 배분한 참고값." & Environment.NewLine & "끝 유입 0 유지용 1E-10 m³/s 표식: " & inflowTerminalMarker.ToString() & Environment.NewLine &
                String.Join(Environment.NewLine, r.Warnings)
            File.WriteAllText(Path.Combine(r.Folder, "계산설명.txt"), directText & calculationNote, Encoding.UTF8)
        Catch ex As Exception
            ' Only failures after the folder exists are wrapped; validation before the Try throws
            ' without the path.
            Throw New ArgumentException(ex.Message & Environment.NewLine & "HEC-1 자료 폴더: " & r.Folder, ex)
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Levels, Volumes and Discharges are the rounded table as written to the deck. Rows holds one
    ''' entry per ordinate, with Time in minutes.
    ''' </summary>
    Public Class Result
        Public Rows As New List(Of ReservoirModel.Row)
        Public Levels(), Volumes(), Discharges(), RatingErrors() As Double
        Public Folder As String
        Public Warnings As New List(Of String)
        Public DirectStage As Boolean
        Public PeakStagePrinted As Double
        Public CurveError As Double
    End Class
End Class
