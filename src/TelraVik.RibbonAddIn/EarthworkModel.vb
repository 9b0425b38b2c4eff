' Computes earthwork quantities from CAD section rows: it validates the settings and rows, turns
' station-to-station quantities into segment volumes with the average-end-area rule, then balances
' surplus against shortage along each side. Rows are sorted by side and chainage, and the segment
' pass and the haul pass both depend on that order. Each side gets its own running balance and its
' own haul matching, so material never moves between sides. Segments record the volumes, and
' movements record the longitudinal hauls plus any unmatched surplus, shortage and excluded
' material.
Imports TelraVik.RibbonAddIn.CadQuantityTable

''' <summary>
''' CAD 수량표 → 평균단면 체적계산 → 구간 토량 산출 → 토량배분 (순수함수 모델).
''' 지점체적(평균단면) → 구간체적 → 구간별 유용/잔토/부족토 → 종방향 토량배분.
''' 좌/우안으로 구분 계산.
''' </summary>
Friend NotInheritable Class EarthworkModel

    ''' <summary>
    ''' Defaults used when the caller leaves a field unchanged; the reuse ratios are fractions of
    ''' excavated volume that may go back into fill.
    ''' </summary>
    Friend Class Settings
        Friend Interval As Double = 40
        Friend Thickness As Double = 0.2
        Friend CompactedPerNatural As Double = 0.9
        Friend SoilReuse As Double = 1
        Friend RippingReuse As Double = 0
        Friend BlastReuse As Double = 0
        Friend StrippingReuse As Double = 0.8
        Friend BenchReuse As Double = 0.9
        Friend DistanceFactor As Double = 1
        Friend MaxHaul As Double = 100000
        Friend BlankAsZero As Boolean = False

        ''' <summary>
        ''' Rejects NaN, infinite and negative values first. It then enforces the stricter rules:
        ''' positive interval, conversion factor and haul limit, a distance factor of at least 1,
        ''' and reuse ratios no greater than 1.
        ''' </summary>
        Friend Sub Validate()
            For Each v As Double In {Interval, Thickness, CompactedPerNatural, SoilReuse, RippingReuse, BlastReuse, StrippingReuse, BenchReuse, DistanceFactor, MaxHaul}
                If Double.IsNaN(v) OrElse Double.IsInfinity(v) OrElse v < 0 Then Throw New InvalidOperationException("산출설정에 음수 또는 잘못된 수가 있습니다.")
            Next
            If Interval <= 0 OrElse CompactedPerNatural <= 0 OrElse DistanceFactor < 1 OrElse MaxHaul <= 0 Then Throw New InvalidOperationException("측점 간격·환산계수·최대 운반거리는 양수, 거리 보정계수는 1 이상이어야 합니다.")
            For Each v As Double In {SoilReuse, RippingReuse, BlastReuse, StrippingReuse, BenchReuse}
                If v > 1 Then Throw New InvalidOperationException("재사용 비율은 0~1입니다.")
            Next
        End Sub
    End Class

    ''' <summary>
    ''' One span between two consecutive stations on the same side. Volumes is keyed by quantity
    ''' column, and the remaining fields hold the natural-soil balance for that span.
    ''' </summary>
    Friend Class Segment
        Friend Side As String
        Friend StartStation As String, EndStation As String
        Friend StartChain As Double, EndChain As Double, Distance As Double
        Friend Volumes As New Dictionary(Of Integer, Double)
        Friend Cut As Double, Fill As Double, LocalUse As Double, Supply As Double, Demand As Double, Cumulative As Double, Waste As Double
    End Class

    Friend Class Movement
        Friend Side As String, FromStation As String, ToStation As String, Kind As String
        Friend Quantity As Double, Distance As Double
    End Class

    Friend Class Result
        Friend Segments As New List(Of Segment)
        Friend Movements As New List(Of Movement)
    End Class

    ''' <summary>
    ''' Pure function: it reads the rows and settings, throws InvalidOperationException on the first
    ''' invalid input, and returns a new Result.
    ''' </summary>
    Friend Shared Function Calculate(rows As IEnumerable(Of Section), cfg As Settings) As Result
        cfg.Validate()
        Dim res As New Result()
        ' Ordinal side order followed by chainage makes each side's rows consecutive and
        ' ascending, which the segment loop relies on.
        Dim list = rows.OrderBy(Function(s) s.Side, StringComparer.Ordinal).ThenBy(Function(s) s.Chainage(cfg.Interval)).ToList()
        Dim seen As New HashSet(Of String)
        For Each s In list
            ' A station key is the side plus the station text, so the same station may appear once
            ' on each side.
            If s.Number < 0 OrElse s.Offset < 0 OrElse s.Offset >= cfg.Interval OrElse Not seen.Add(s.Side & "/" & s.Station) Then
                Throw New InvalidOperationException("측점 중복 또는 범위를 확인하세요: " & s.Station)
            End If
            For col = 5 To 25
                Dim v As Double? = Nothing
                s.Quantities.TryGetValue(col, v)
                ' Column 7 may be blank even when BlankAsZero is off, and it is read as zero
                ' later.
                If col = 7 AndAlso Not v.HasValue Then Continue For
                If Not v.HasValue AndAlso Not cfg.BlankAsZero Then Throw New InvalidOperationException(s.Station & " " & ColumnNames(col - 1) & ": 빈 수량을 확인하세요. 산출설정의 빈칸=0 승인이 필요합니다.")
                If v.HasValue AndAlso (Double.IsNaN(v.Value) OrElse Double.IsInfinity(v.Value) OrElse v.Value < 0) Then Throw New InvalidOperationException("잘못된 수량: " & s.Station)
            Next
        Next
        For Each group In list.GroupBy(Function(s) s.Side)
            Dim g = group.ToList()
            Dim cumulative As Double = 0
            ' A side with a single station cannot form a span, so the whole calculation fails.
            If g.Count < 2 Then Throw New InvalidOperationException(group.Key & ": 체적 계산에는 같은 안의 측점이 2개 이상 필요합니다.")
            For i = 1 To g.Count - 1
                Dim a = g(i - 1), b = g(i)
                Dim sg As New Segment() With {
                    .Side = group.Key, .StartStation = a.Station, .EndStation = b.Station,
                    .StartChain = a.Chainage(cfg.Interval), .EndChain = b.Chainage(cfg.Interval)
                }
                sg.Distance = sg.EndChain - sg.StartChain
                ' Equal chainages, for example two rows resolving to 40 m, produce zero distance
                ' and are rejected.
                If sg.Distance <= 0 Then Throw New InvalidOperationException("측점 순서 오류")
                For col = 5 To 25
                    Dim va As Double? = Nothing, vb As Double? = Nothing
                    a.Quantities.TryGetValue(col, va)
                    b.Quantities.TryGetValue(col, vb)
                    ' Column 23 gets no volume, so Volumes never has key 23.
                    If col <> 23 Then
                        ' Average end area: areas 10 and 20 over 40 m give (10+20)*40/2 = 600.
                        Dim volume = (va.GetValueOrDefault() + vb.GetValueOrDefault()) * sg.Distance / 2
                        ' These two columns hold lengths, so multiplying by Thickness turns them
                        ' into volumes; for example 200 * 0.2 = 40.
                        If col = 10 OrElse col = 11 Then volume *= cfg.Thickness
                        sg.Volumes(col) = volume
                    End If
                Next
                ' Cut is the reusable part of the excavation, with each material class weighted by
                ' its reuse ratio.
                sg.Cut = (sg.Volumes(6) + sg.Volumes(7)) * cfg.SoilReuse + sg.Volumes(8) * cfg.RippingReuse + sg.Volumes(9) * cfg.BlastReuse + sg.Volumes(11) * cfg.StrippingReuse + sg.Volumes(16) * cfg.BenchReuse
                ' Waste is the excavation that is not reused; column 10 has no reuse ratio, so all
                ' of it counts as waste.
                sg.Waste = sg.Volumes(6) + sg.Volumes(7) + sg.Volumes(8) + sg.Volumes(9) + sg.Volumes(10) + sg.Volumes(11) + sg.Volumes(16) - sg.Cut
                ' Converts compacted fill to natural volume, so 900 / 0.9 = 1000.
                sg.Fill = sg.Volumes(5) / cfg.CompactedPerNatural
                sg.LocalUse = Math.Min(sg.Cut, sg.Fill)
                sg.Supply = Math.Max(0, sg.Cut - sg.Fill)
                sg.Demand = Math.Max(0, sg.Fill - sg.Cut)
                ' Running cut-minus-fill total that restarts at zero for each side.
                cumulative += sg.Cut - sg.Fill
                sg.Cumulative = cumulative
                res.Segments.Add(sg)
            Next
        Next
        For Each g In res.Segments.GroupBy(Function(s) s.Side)
            Dim sg = g.ToList()
            Dim supply = sg.Select(Function(s) s.Supply).ToArray()
            Dim demand = sg.Select(Function(s) s.Demand).ToArray()
            ' Greedy matching: each pass picks the closest remaining supply and demand pair within
            ' MaxHaul and moves as much as both allow.
            Do
                Dim bi = -1, bj = -1, bd As Double = Double.MaxValue
                For i = 0 To sg.Count - 1
                    If supply(i) <= 0.00000001 Then Continue For
                    For j = 0 To sg.Count - 1
                        If demand(j) <= 0.00000001 Then Continue For
                        ' Distance between segment midpoints: spans 0–40 and 80–120 give
                        ' |(0+40-80-120)/2| = 80, which is then scaled by DistanceFactor.
                        Dim d = Math.Abs((sg(i).StartChain + sg(i).EndChain - sg(j).StartChain - sg(j).EndChain) / 2) * cfg.DistanceFactor
                        If d <= cfg.MaxHaul AndAlso d < bd Then bi = i : bj = j : bd = d
                    Next
                Next
                ' No pair is left within reach.
                If bi < 0 Then Exit Do
                ' Each move uses up either the supply or the demand, so the loop ends.
                Dim q = Math.Min(supply(bi), demand(bj))
                res.Movements.Add(New Movement() With {
                    .Side = g.Key, .FromStation = sg(bi).StartStation & "~" & sg(bi).EndStation,
                    .ToStation = sg(bj).StartStation & "~" & sg(bj).EndStation, .Quantity = q,
                    .Distance = bd, .Kind = "종방향 이동"})
                supply(bi) -= q
                demand(bj) -= q
            Loop
            ' Quantities still unmatched after the matching become surplus, shortage and
            ' excluded-material entries without a destination or source.
            For i = 0 To sg.Count - 1
                Dim seg = sg(i).StartStation & "~" & sg(i).EndStation
                If supply(i) > 0.00000001 Then res.Movements.Add(New Movement() With {.Side = g.Key, .FromStation = seg, .ToStation = "반출지 미지정", .Quantity = supply(i), .Kind = "잔토"})
                If demand(i) > 0.00000001 Then res.Movements.Add(New Movement() With {.Side = g.Key, .FromStation = "반입지 미지정", .ToStation = seg, .Quantity = demand(i), .Kind = "부족토"})
                If sg(i).Waste > 0.00000001 Then res.Movements.Add(New Movement() With {.Side = g.Key, .FromStation = seg, .ToStation = "처리장 미지정", .Quantity = sg(i).Waste, .Kind = "재사용 제외"})
            Next
        Next
        Return res
    End Function

End Class
