' Routes an inflow hydrograph through a reservoir by the storage-indication method, using a
' level–storage table and outlet discharge formulas. Route first calls Validate, which also
' rewrites combined riser kinds to "연직관", and rejects any pump rows. It then builds a stage grid
' and precomputes horizontal-pipe ratings on it. At each time step it bisects on level to solve
' the storage equation. Flow picks a formula per outlet kind: a weir law, RiserFlow's minimum of
' weir, orifice and pipe flows, or a bisection on discharge against RequiredHead, which combines
' PipeHead backwater and InletHead inlet control.
Imports System.Math

' 지침서 3.9 저수지 홍수추적 수치모형의 계산 절차·수식·유량산정식을 구현한다.
Public NotInheritable Class ReservoirModel
    ''' <summary>
    ''' Gravity used in the critical-depth test and velocity heads; RiserFlow uses 19.6 directly for
    ''' 2g instead.
    ''' </summary>
    Public Const G As Double = 9.80665
    ''' <summary>
    ''' Lets a riser crest equal to the pipe crown pass the check despite floating-point rounding.
    ''' </summary>
    Private Const ElevationTolerance As Double = 0.000000001

    ' ==================== 모델 입력 ====================

    ' 방류시설 제원. Cw/Cd/Ke/ExitLoss와 관 재질별 조도·만곡 손실계수는
    ' ApplyPhotoCoefficients가 기존 값을 덮어쓴다.
    Public Class Outlet
        ' 시설명.
        Public Name As String

        ' 시설 형식: "수평관", "연직관", "웨어". 입력의 "연직관+수평관"과
        ' "연직관+수직관"은 검증 시 "연직관"으로 정규화된다.
        Public Kind As String

        ' 관 재질: "콘크리트관" 또는 "주름관".
        Public Material As String

        ' 같은 제원의 개수.
        Public Count As Integer = 1

        ' 관 입구 관저고. Unit: m.
        Public Invert As Double

        ' 관 출구 관저고. Unit: m.
        Public OutletInvert As Double

        ' 관경. Unit: m.
        Public Diameter As Double

        ' 관 길이. Unit: m.
        Public Length As Double

        ' Manning 조도계수.
        Public Roughness As Double

        ' 입구 손실계수.
        Public Ke As Double

        ' 웨어 마루고 또는 연직관 상단고. Unit: m.
        Public Crest As Double

        ' 웨어 폭. Unit: m.
        Public Width As Double

        ' 웨어 유량계수.
        Public Cw As Double

        ' 연직관 내경. Unit: m.
        Public RiserDiameter As Double

        ' 오리피스 유량계수.
        Public Cd As Double

        ' 만곡 손실계수.
        Public BendLoss As Double = 0.15

        ' 출구 손실계수.
        Public ExitLoss As Double = 1.0

        ' 수평관 입구 형식: "직각입구+두부벽" 또는 "입구지배 미적용".
        Public InletType As String = "직각입구+두부벽"
    End Class

    ' 강제펌프 운전그룹. Count는 같은 가동·정지조건으로 동시에 켜지는 대수이다.
    Public Class Pump
        Public Name As String
        Public Count As Integer = 1
        ''' <summary>
        ''' Per-unit capacity; Validate requires it positive with Count 1–100, and OffLevel &lt;
        ''' OnLevel ≤ Dam.
        ''' </summary>
        Public Capacity As Double
        ' 가동수위.
        Public OnLevel As Double
        ' 정지수위.
        Public OffLevel As Double
    End Class

    ''' <summary>
    ''' Times must start at 0 and strictly increase, with one non-negative inflow each; Levels and
    ''' Volumes are paired, strictly increasing table rows that bound all level searches.
    ''' </summary>
    Public Class Input
        Public Times As Double()       ' Unit: min.
        Public Inflows As Double()     ' Unit: m³/s.
        Public Levels As Double()      ' Unit: m.
        ''' <summary>
        ''' Route adds m³/s × s to these, so they must be in m³ for the balance to hold.
        ''' </summary>
        Public Volumes As Double()
        Public Initial As Double       ' Unit: m.
        Public Tailwater As Double     ' Unit: m.
        ''' <summary>
        ''' Validated to 0.1–3600 s; Route shortens a step so it ends exactly on each hydrograph
        ''' time.
        ''' </summary>
        Public StepSeconds As Double   ' Unit: s.
        Public Limit As Double         ' Unit: m.
        Public Dam As Double           ' Unit: m.
        Public Pumps As New List(Of Pump)
        Public Outlets As New List(Of Outlet)
    End Class

    ''' <summary>
    ''' One row per routing step; Time is in minutes, and Parts holds each outlet's flow in Outlets
    ''' order.
    ''' </summary>
    Public Class Row
        Public Time As Double, Inflow As Double, Level As Double
        Public Storage As Double
        Public Outflow As Double
        ''' <summary>
        ''' Running sum of storage change minus trapezoidal net inflow volume, so it measures
        ''' accumulated solver error.
        ''' </summary>
        Public Balance As Double
        Public NaturalOutflow As Double
        Public PumpOutflow As Double
        Public Parts As Double()
    End Class

    ''' <summary>
    ''' All candidate flows are filled even when no discharge occurs; Adopted then stays 0.
    ''' </summary>
    Public Class RiserResult
        Public Weir As Double
        Public Orifice As Double
        Public FreePipe As Double
        Public TailPipe As Double
        Public Adopted As Double
        Public Regime As String
    End Class

    ''' <summary>
    ''' Resets weir, orifice and loss coefficients; for pipes, concrete gives n 0.014 and bend loss
    ''' 0.15, corrugated gives 0.025 and 0.5, and any other material throws ArgumentException.
    ''' </summary>
    Public Shared Sub ApplyPhotoCoefficients(o As Outlet)
        o.Cw = 1.7 : o.Cd = 0.6 : o.Ke = 0.5 : o.ExitLoss = 1.0
        If o.Kind <> "웨어" Then
            ' 관 재질(콘크리트관/주름관)에 따라 조도와 만곡 손실계수를 정한다.
            Require(o.Material = "콘크리트관" OrElse o.Material = "주름관", o.Name & ": 관 재질(콘크리트관/주름관)을 선택하세요.")
            o.Roughness = If(o.Material = "콘크리트관", 0.014, 0.025)
            o.BendLoss = If(o.Material = "콘크리트관", 0.15, 0.5)
        End If
    End Sub
    ''' <summary>
    ''' Same phi as in RiserFlow; e.g. n=0.014, L=10, D=0.6 gives 124.5×0.000196×10/0.506 ≈ 0.482.
    ''' Other kinds return 0.
    ''' </summary>
    Public Shared Function PhotoFriction(o As Outlet) As Double
        ' 연직관 마찰손실계수: 124.5 × n² × L / D^(4/3).
        Return If(o.Kind = "연직관", 124.5 * o.Roughness ^ 2 * o.Length / o.Diameter ^ (4.0 / 3.0), 0.0)
    End Function
    ' 연직관 유량은 웨어·오리피스·관수로 유량 중 가장 작은 값을 채택한다.
    Public Shared Function RiserFlow(o As Outlet, level As Double, tail As Double) As RiserResult
        ' Head over the riser top is clamped at zero; area is the connecting pipe's section, while
        ' the weir and orifice terms use RiserDiameter.
        Dim head = Max(0.0, level - o.Crest), area = PI * o.Diameter ^ 2 / 4.0
        ' The losses are summed in denom for the pipe energy equation; entry (outlet invert plus
        ' 0.6 D) is the free-outfall reference level, and tailwater above it switches to
        ' tail-controlled head.
        Dim phi = 124.5 * o.Roughness ^ 2 * o.Length / o.Diameter ^ (4.0 / 3.0), denom = o.Ke + o.BendLoss + phi + o.ExitLoss, entry = o.OutletInvert + 0.6 * o.Diameter
        ' Each candidate is multiplied by Count; the weir length is the riser circumference, and
        ' the pipe terms are A√(2g·head/ΣK).
        Dim r As New RiserResult With {.Weir = o.Count * o.Cw * PI * o.RiserDiameter * head ^ 1.5,
            .Orifice = o.Count * o.Cd * PI * o.RiserDiameter ^ 2 / 4.0 * Sqrt(19.6 * head), .FreePipe = o.Count * area * Sqrt(19.6 * Max(0.0, level - entry) / denom), .TailPipe = o.Count * area * Sqrt(19.6 * Max(0.0, level - tail) / denom)}
        ' Candidates are computed before these early exits so callers can still report them.
        If level <= o.Crest Then r.Regime = "방류 없음(상단 이하)" : Return r
        ' Tailwater at or above the reservoir level gives zero, so no reverse flow is modelled.
        If level <= tail Then r.Regime = "방류 없음(역류방지)" : Return r
        Dim pipe = If(tail > entry, r.TailPipe, r.FreePipe)
        ' The smallest candidate controls; e.g. weir 2.0, orifice 1.5 and pipe 1.8 adopt 1.5 as
        ' orifice flow.
        r.Adopted = Min(r.Weir, Min(r.Orifice, pipe))
        ' Exact equality picks the label, so on a tie the weir label wins over orifice.
        r.Regime = If(r.Adopted = r.Weir, "웨어", If(r.Adopted = r.Orifice, "오리피스", If(tail > entry, "관수로(하류통제)", "관수로(자유낙하)")))
        Return r
    End Function

    ''' <summary>
    ''' Every validation and runtime failure in this class surfaces as ArgumentException with this
    ''' message.
    ''' </summary>
    Public Shared Sub Require(ok As Boolean, message As String)
        If Not ok Then Throw New ArgumentException(message)
    End Sub

    ''' <summary>
    ''' Validate mutates outlets: combined riser kinds are rewritten before their kind is checked.
    ''' </summary>
    Public Shared Sub Validate(input As Input)
        Require(input.Times.Length >= 2 AndAlso input.Times.Length = input.Inflows.Length, "유입 수문곡선은 2행 이상 필요합니다.")
        Require(input.Levels.Length >= 2 AndAlso input.Levels.Length = input.Volumes.Length, "수위–누가용량 표는 2행 이상 필요합니다.")
        Require(input.Times(0) = 0, "유입곡선은 경과시간 0분부터 입력하세요.")
        For Each q In {input.Times, input.Inflows, input.Levels, input.Volumes, New Double() {input.Initial, input.Tailwater, input.StepSeconds, input.Limit, input.Dam}}
            Require(q.All(Function(v) Not Double.IsNaN(v) AndAlso Not Double.IsInfinity(v)), "유한한 숫자만 입력하세요.")
        Next
        For i = 0 To input.Times.Length - 1
            Require(input.Inflows(i) >= 0, "유입량은 0 이상이어야 합니다.")
            If i > 0 Then Require(input.Times(i) > input.Times(i - 1), "유입 시간은 중복 없이 증가해야 합니다.")
        Next
        For i = 0 To input.Levels.Length - 1
            Require(input.Volumes(i) >= 0, "누가용량은 0 이상이어야 합니다.")
            ' Strict increase is required because Interp uses binary search and Route's bisections
            ' need storage to rise with level.
            If i > 0 Then Require(input.Levels(i) > input.Levels(i - 1) AndAlso input.Volumes(i) > input.Volumes(i - 1), "수위와 누가용량은 모두 엄격히 증가해야 합니다.")
        Next
        Require(input.Initial >= input.Levels(0) AndAlso input.Initial <= input.Levels.Last(), "초기수위가 용량표 범위를 벗어납니다.")
        Require(input.StepSeconds >= 0.1 AndAlso input.StepSeconds <= 3600, "계산간격은 0.1~3600초입니다.")
        ' For example, a 1440-minute hydrograph at 0.5 s gives 172,800 rows and is rejected.
        Require(input.Times.Last * 60.0 / input.StepSeconds <= 100000, "계산 행 수가 100,000개를 초과합니다.")
        ' Dam at or below the table top keeps every level search inside the storage table.
        Require(input.Dam > input.Initial AndAlso input.Limit <= input.Dam AndAlso input.Dam <= input.Levels.Last, "초기수위 < 제방고 ≤ 용량표 상단, 허용수위 ≤ 제방고 조건을 확인하세요.")
        Require(input.Outlets.Count + input.Pumps.Count > 0 AndAlso input.Outlets.Count + input.Pumps.Count <= 20, "방류시설은 1~20개 행을 입력하세요.")
        Require(input.Pumps.Count <= 5, "HEC-1 펌프는 최대 5개 운전그룹(행)입니다. 같은 행의 대수는 동시에 가동합니다.")
        ' Names must be unique across outlets and pumps together.
        Require(input.Outlets.Select(Function(o) o.Name).Concat(input.Pumps.Select(Function(o) o.Name)).Distinct.Count = input.Outlets.Count + input.Pumps.Count, "시설명은 중복될 수 없습니다.")
        For Each p In input.Pumps
            Dim vals = New Double() {p.Capacity, p.OnLevel, p.OffLevel}
            Require(vals.All(Function(v) Not Double.IsNaN(v) AndAlso Not Double.IsInfinity(v)), "펌프 제원은 유한한 숫자여야 합니다.")
            Require(p.Count >= 1 AndAlso p.Count <= 100 AndAlso p.Capacity > 0,
                p.Name & ": 대수는 1~100, 대당 용량은 양수여야 합니다.")
            Require(p.OffLevel >= input.Levels(0) AndAlso p.OnLevel > p.OffLevel AndAlso p.OnLevel <= input.Dam,
                p.Name & ": 용량표 최저수위 ≤ 정지수위 < 가동수위 ≤ 제방고 조건을 확인하세요.")
        Next
        Require(input.Outlets.Select(Function(o) o.Name).Distinct.Count = input.Outlets.Count, "시설명은 중복될 수 없습니다.")
        For Each o In input.Outlets
            ' "연직관+수평관"과 "연직관+수직관"은 "연직관"으로 정규화한다.
            If o.Kind = "연직관+수평관" OrElse o.Kind = "연직관+수직관" Then o.Kind = "연직관"
            Dim vals = New Double() {o.Invert, o.OutletInvert, o.Diameter, o.Length, o.Roughness, o.Ke, o.Crest, o.Width, o.Cw, o.RiserDiameter, o.Cd}
            Require(vals.All(Function(v) Not Double.IsNaN(v) AndAlso Not Double.IsInfinity(v)), "시설 제원은 유한한 숫자여야 합니다.")
            Require(New String() {"수평관", "연직관", "웨어"}.Contains(o.Kind), "시설 형식을 확인하세요: " & o.Name)
            Require(o.Count > 0 AndAlso o.Count <= 100, "시설 개수는 1~100입니다.")
            If o.Kind = "웨어" Then
                Require(o.Width > 0 AndAlso o.Cw > 0 AndAlso o.Crest >= input.Levels(0), "웨어 폭·계수·마루고를 확인하세요.")
                ' Only free overflow is supported, so tailwater may not exceed the crest.
                Require(input.Tailwater <= o.Crest, "첫 버전의 웨어는 자유월류만 지원합니다. 하류수위가 마루고보다 높습니다.")
            Else
                If o.Kind = "수평관" Then Require(New String() {"직각입구+두부벽", "입구지배 미적용"}.Contains(o.InletType), "수평관 입구형식을 선택하세요: " & o.Name)
                Require(o.Diameter > 0 AndAlso o.Length > 0 AndAlso o.Roughness > 0 AndAlso o.Ke >= 0, "관경·길이·조도·입구손실계수를 확인하세요.")
                ' This keeps the slope used by PipeHead and InletHead non-negative.
                Require(o.OutletInvert <= o.Invert, o.Name & ": 출구 관저고는 입구 관저고 이하여야 합니다.")
                If o.Kind = "수평관" Then Require(o.Invert >= input.Levels(0), o.Name & ": 독립 수평관 입구 관저고는 용량표 최저수위 이상이어야 합니다.")
                If o.Kind = "연직관" Then
                    Require(o.Crest >= input.Levels(0), o.Name & ": 연직관 상단고는 용량표 최저수위 이상이어야 합니다. 연결관은 바닥 아래에 둘 수 있습니다.")
                    ' The riser top must be at or above the connecting pipe's crown, Invert +
                    ' Diameter.
                    Require(o.Crest + ElevationTolerance >= o.Invert + o.Diameter AndAlso o.RiserDiameter > 0 AndAlso o.Cw > 0 AndAlso o.Cd > 0,
                        o.Name & ": 연직관 상단고 " & o.Crest.ToString("0.###") & "m는 연결관 천단 " & (o.Invert + o.Diameter).ToString("0.###") & "m 이상이어야 합니다. 관저고(관 바닥)와 상단고를 확인하세요. 관경·계수도 양수여야 합니다.")
                    Require(
                        Not Double.IsNaN(o.BendLoss) AndAlso Not Double.IsInfinity(o.BendLoss) AndAlso o.BendLoss >= 0 AndAlso
                        Not Double.IsNaN(o.ExitLoss) AndAlso Not Double.IsInfinity(o.ExitLoss) AndAlso o.ExitLoss >= 0,
                        "연직관의 만곡·출구 손실계수는 0 이상 유한한 숫자여야 합니다.")
                End If
            End If
        Next
    End Sub

    ' ==================== 수위–단면 관계 ====================
    ' 표 사이는 선형 보간하고, 범위 밖은 양 끝 값을 쓴다.
    Public Shared Function Interp(a As Double(), b As Double(), v As Double) As Double
        If v <= a(0) Then Return b(0)
        If v >= a.Last Then Return b.Last
        Dim i = Array.BinarySearch(a, v)
        If i >= 0 Then Return b(i)
        ' Since v lies strictly inside, i is between 1 and the last index; e.g. a={100,101,102},
        ' b={0,50,150}, v=101.4 gives i=2 and 50+100×0.4=90.
        i = Not i
        Return b(i - 1) + (b(i) - b(i - 1)) * (v - a(i - 1)) / (a(i) - a(i - 1))
    End Function
    ''' <summary>
    ''' Circular-segment geometry from the central angle t; at y=d/2, t=π, giving a half-circle area
    ''' d²π/8 and top width d.
    ''' </summary>
    Private Shared Sub Section(d As Double, y As Double, ByRef area As Double, ByRef radius As Double, ByRef top As Double)
        ' 수심을 관경 범위 안으로 제한한다.
        y = Max(d * 0.0000001, Min(d, y))
        Dim t = 2 * Acos(1 - 2 * y / d)
        area = d * d * (t - Sin(t)) / 8.0
        radius = area / (d * t / 2.0)
        top = d * Sin(t / 2.0)
    End Sub
    ''' <summary>
    ''' Bisection for critical depth, where gA³/T equals Q²; 45 halvings, and flows a nearly full
    ''' pipe cannot pass converge to the upper bound.
    ''' </summary>
    Private Shared Function Critical(d As Double, q As Double) As Double
        Dim lo = d * 0.000001, hi = d * 0.999999
        Dim area As Double, r As Double, top As Double
        For i = 1 To 45
            Dim mid = (lo + hi) / 2.0
            Section(d, mid, area, r, top)
            ' Excess capacity at mid means critical depth lies below it.
            If G * area ^ 3 / top > q * q Then hi = mid Else lo = mid
        Next
        Return (lo + hi) / 2.0
    End Function
    Private Shared Function Energy(d As Double, y As Double, q As Double) As Double
        Dim area As Double, r As Double, top As Double : Section(d, y, area, r, top)
        Return y + q * q / (2.0 * G * area * area)
    End Function
    ''' <summary>
    ''' Manning friction slope (nQ / (A R^(2/3)))².
    ''' </summary>
    Private Shared Function Friction(o As Outlet, y As Double, q As Double) As Double
        Dim area As Double, r As Double, top As Double : Section(o.Diameter, y, area, r, top)
        Return (o.Roughness * q / (area * r ^ (2.0 / 3.0))) ^ 2
    End Function
    ''' <summary>
    ''' Standard-step backwater from the outlet up the pipe in 24 segments. It starts from the
    ''' greater of critical depth and tail depth over the outlet invert. Each step solves the energy
    ''' balance with the bed rise and the average of both friction slopes. It returns the upstream
    ''' level plus the entrance-loss velocity head.
    ''' </summary>
    Public Shared Function PipeHead(o As Outlet, q As Double, tail As Double) As Double
        ' With no flow, the head is the higher of invert and tailwater.
        If q <= 0 Then Return Max(o.Invert, tail)
        Dim yc = Critical(o.Diameter, q), ds = Max(yc, tail - o.OutletInvert), seg = o.Length / 24.0, drop = (o.Invert - o.OutletInvert) / o.Length
        For Iter = 1 To 24
            Dim m = Energy(o.Diameter, ds, q) - drop * seg + Friction(o, ds, q) * seg / 2.0 : Dim lo = yc, hi = Max(o.Diameter * 2.0, ds + 1.0)
            ' Doubles the upper bound until it brackets the solution; it throws beyond 10⁶ m.
            While Energy(o.Diameter, hi, q) - Friction(o, hi, q) * seg / 2.0 < m
                hi *= 2.0 : If hi > 1000000 Then Throw New ArgumentException("관로 수두 계산 범위를 초과했습니다.")
            End While
            ' The lower bound yc keeps the search on the subcritical branch.
            For i = 1 To 40
                Dim mid = (lo + hi) / 2.0
                If Energy(o.Diameter, mid, q) - Friction(o, mid, q) * seg / 2.0 > m Then hi = mid Else lo = mid
            Next
            ds = (lo + hi) / 2.0
        Next
        Dim area As Double, r As Double, top As Double : Section(o.Diameter, ds, area, r, top)
        Return o.Invert + ds + (1 + o.Ke) * q * q / (2.0 * G * area * area)
    End Function

    ' 입구지배 수두: V/Q 값이 3.5 이하이면 비잠수식, 4.0 이상이면 잠수식을 쓰고,
    ' 그 사이는 두 식을 선형 보간한다. 계수는 관 재질에 따라 다르다.
    Public Shared Function InletHead(o As Outlet, q As Double) As Double
        Dim inletZ As Double = If(o.Material = "주름관", 0.0078, 0.0098)
        Dim boxZ As Double = If(o.Material = "주름관", 0.0379, 0.0398)
        Dim boxO As Double = If(o.Material = "주름관", 0.69, 0.67)
        ' Zero flow needs no head above the invert.
        If q <= 0 Then Return o.Invert
        Dim d = o.Diameter, area = PI * d * d / 4.0
        Dim vq = q / (area * Sqrt(d) * Sqrt(0.3048))
        Dim drop = (o.Invert - o.OutletInvert) / o.Length
        Dim pipeBound As Double
        If vq <= 3.5 Then
            pipeBound = Energy(d, Critical(d, q), q) + d * (inletZ * vq ^ 2 - 0.5 * drop)
        ElseIf vq >= 4.0 Then
            pipeBound = d * (boxZ * vq ^ 2 + boxO - 0.5 * drop)
        Else
            ' q35 is the flow at vq=3.5; 12.25 and 16 are 3.5² and 4², so the blend meets each
            ' form at its limit.
            Dim q35 = 3.5 * area * Sqrt(d) * Sqrt(0.3048)
            Dim lo = Energy(d, Critical(d, q35), q35) + d * (inletZ * 12.25 - 0.5 * drop)
            Dim hi = d * (boxZ * 16.0 + boxO - 0.5 * drop)
            pipeBound = lo + (hi - lo) * (vq - 3.5) / 0.5
        End If
        ' Headwater is never taken below the invert.
        Return o.Invert + Max(0.0, pipeBound)
    End Function
    ''' <summary>
    ''' The larger of outlet-control and inlet-control head governs, unless the inlet type disables
    ''' inlet control.
    ''' </summary>
    Private Shared Function RequiredHead(o As Outlet, q As Double, tail As Double) As Double
        Dim pipeBound = PipeHead(o, q, tail)
        Return If(o.InletType = "입구지배 미적용", pipeBound, Max(pipeBound, InletHead(o, q)))
    End Function
    Public Shared Function Flow(o As Outlet, level As Double, tail As Double) As Double
        If o.Kind = "연직관" OrElse o.Kind = "연직관+수평관" OrElse o.Kind = "연직관+수직관" Then Return RiserFlow(o, level, tail).Adopted
        If o.Kind = "웨어" Then
            Return o.Count * o.Cw * o.Width * Max(0.0, level - o.Crest) ^ 1.5
        End If
        ' No flow at or below the higher of tailwater and invert; this also keeps the search below
        ' from starting at zero head.
        If level <= Max(tail, If(o.Kind = "수평관", o.Invert, o.Crest)) Then Return 0.0
        Dim lo As Double = 0.0, hi As Double = 1.0
        ' Relies on RequiredHead rising with discharge; it doubles the bracket and throws above
        ' 100,000 m³/s per unit.
        While RequiredHead(o, hi, tail) < level
            hi *= 2.0 : If hi > 100000 Then Throw New ArgumentException("관로 유량 계산 범위를 초과했습니다.")
        End While
        For i = 1 To 35
            Dim mid = (lo + hi) / 2
            If RequiredHead(o, mid, tail) > level Then hi = mid Else lo = mid
        Next
        ' 35 halvings give the per-unit flow, which is then scaled by Count.
        Return o.Count * (lo + hi) / 2
    End Function

    ''' <summary>
    ''' Solves S₂ + h·Q₂/2 = S₁ + h·(I₁ + I₂ − Q₁)/2 for the new level at each step.
    ''' </summary>
    Public Shared Function Route(input As Input) As List(Of Row)
        Validate(input) : Require(input.Pumps.Count = 0, "강제펌프는 HEC-1 실행으로 계산해야 합니다.")
        Dim levels As New SortedSet(Of Double)(input.Levels)
        ' 501 evenly spaced levels from the table bottom to the dam are merged with table levels
        ' and outlet control elevations; SortedSet drops duplicates and keeps them ascending for
        ' Interp.
        For i = 0 To 500 : levels.Add(input.Levels(0) + (input.Dam - input.Levels(0)) * i / 500) : Next
        For Each o In input.Outlets
            Dim z = If(o.Kind = "수평관", o.Invert, o.Crest)
            If z >= input.Levels(0) AndAlso z <= input.Dam Then levels.Add(z)
        Next
        Dim stage = levels.Where(Function(v) v <= input.Dam).ToArray
        ' A rating is precomputed for every outlet, but only horizontal pipes read it, because
        ' their flow needs nested bisections; other kinds are evaluated directly.
        Dim curves = input.Outlets.Select(Function(o) stage.Select(Function(z) Flow(o, z, input.Tailwater)).ToArray).ToArray
        Dim totalFlow = Function(z As Double) curves.Select(Function(a, i) If(input.Outlets(i).Kind = "수평관", Interp(stage, a, z), Flow(input.Outlets(i), z, input.Tailwater))).ToArray
        Dim storage = Interp(input.Levels, input.Volumes, input.Initial), level = input.Initial, time = 0.0, qs = totalFlow(level)
        Dim rows As New List(Of Row) From {New Row With {.Time = 0, .Inflow = input.Inflows(0), .Level = level, .Storage = storage, .Parts = qs, .Outflow = qs.Sum}}
        Dim total As Double = 0, index = 1, guard = 0
        While time < input.Times.Last * 60 - 0.000001
            ' The step is cut to land on the next hydrograph time; e.g. a 600 s step at time 0
            ' with the next ordinate at 5 min gives h=300.
            Dim h = Min(input.StepSeconds, input.Times(index) * 60 - time), ok = False
            Dim nh As Double = level, ns As Double = storage, qn As Double = 0, inflowStart As Double = Interp(input.Times, input.Inflows, time / 60), inflowEnd As Double = 0
            While Not ok
                inflowEnd = Interp(input.Times, input.Inflows, (time + h) / 60)
                Dim trial = storage + h * (inflowStart + inflowEnd - qs.Sum) / 2.0
                Dim lo = stage(0), hi = input.Dam
                ' A trial below the bottom volume means the reservoir would empty, so h is halved
                ' and retried; it fails once h drops below 10⁻⁵ s.
                If trial < input.Volumes(0) - 0.0000001 Then
                    h /= 2 : Require(h >= 0.00001, "저수위 계산이 수렴하지 않습니다. 초기수위와 방류시설을 확인하세요.")
                Else
                    ' If even the dam level cannot hold the trial, routing stops instead of
                    ' modelling overtopping.
                    Require(Interp(input.Levels, input.Volumes, hi) + h * totalFlow(hi).Sum / 2.0 >= trial, "제방고를 초과합니다. 월류 추적은 지원하지 않습니다. 저류용량 또는 방류시설을 변경하세요.")
                    ' The left side rises with level, so 55 halvings locate the new level.
                    For z = 1 To 55
                        Dim mid = (lo + hi) / 2
                        If Interp(input.Levels, input.Volumes, mid) + h * totalFlow(mid).Sum / 2.0 > trial Then hi = mid Else lo = mid
                    Next
                    nh = (lo + hi) / 2 : ns = Interp(input.Levels, input.Volumes, nh) : qn = totalFlow(nh).Sum : ok = True
                End If
            End While
            ' The outflows at the new level become Q₁ for the next step.
            total += ns - storage - h * (inflowStart + inflowEnd - qs.Sum - qn) / 2.0 : time += h : storage = ns : level = nh : qs = totalFlow(nh)
            rows.Add(New Row With {.Time = time / 60, .Inflow = inflowEnd, .Level = nh, .Storage = storage, .Outflow = qn, .Parts = qs, .Balance = total})
            ' Advances to the next hydrograph interval once its time is reached.
            If time >= input.Times(index) * 60 - 0.000001 AndAlso index < input.Times.Length - 1 Then index += 1
            ' Caps the run at 200,000 steps, including those shortened by halving.
            guard += 1 : Require(guard <= 200000, "내부 계산 횟수가 너무 많습니다. 시간간격과 저수위 조건을 확인하세요.")
        End While
        Return rows
    End Function

End Class
