' Works out how much of each cadastral parcel polygon lies inside a selected boundary polygon,
' with areas in square metres, using NTS overlay. ParseLabel turns CAD text into a lot number and
' a one-character land use. Calculate indexes those labels in an STRtree and gives each
' overlapping parcel the label that falls inside it. MakePolygon checks point lists before they
' become polygons. CadPolylineArcs.Expand turns bulged polylines into vertex lists under a block
' transform, keeping the chord deviation and the total area error within fixed limits.
Imports System.Text.RegularExpressions
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Index.Strtree
Imports NetTopologySuite.Operation.Overlay
Imports NtsOverlay = NetTopologySuite.Operation.OverlayNG.OverlayNGRobust

''' <summary>CAD 폴리선 지적 경계와 NTS 교집합 계산용 지오메트리 백본.</summary>
Friend NotInheritable Class CadLandLotGeometry
    ''' <summary>
    ''' When Shape is Nothing, Calculate copies Problem into the result's Review and computes no
    ''' areas for it.
    ''' </summary>
    Friend Class Feature
        Public Id, Layer As String
        Public Shape As Polygon
        Public Problem As String
    End Class

    Friend Class Label
        Public Id, Layer As String
        Public Position As Coordinate
        Public Number, LandUse, Raw As String
    End Class

    ''' <summary>
    ''' Areas are in square metres after scaling by metresPerUnit. Number stays empty unless exactly
    ''' one label falls inside the parcel.
    ''' </summary>
    Friend Class Result
        Public Parcel As Feature
        Public Number As String = ""
        Public LandUse As String = ""
        Public FullArea, IncludedArea, RemainingArea As Double
        Public Inclusion As String = ""
        Public Review As String = ""
        Public ZoneName As String = ""
        Public ZoneAreas As New Dictionary(Of String, Double)
    End Class

    ''' <summary>2D 아핀 변환: x' = A*x + B*y + X, y' = C*x + D*y + Y.</summary>
    Friend Structure Transform
        Public A, B, C, D, X, Y As Double
        Public Shared Function Identity() As Transform
            Return New Transform() With {.A = 1, .D = 1}
        End Function
        Public Function Apply(p As Coordinate) As Coordinate
            Return New Coordinate(A * p.X + B * p.Y + X, C * p.X + D * p.Y + Y)
        End Function
        ''' <summary>
        ''' Returns this∘child, so child is applied first. Example: child X=5, parent A=D=2; the
        ''' composed X is 2*5=10, and (1,0) maps to 12, the same as parent(child(1,0)) =
        ''' parent(6,0).
        ''' </summary>
        Public Function Compose(child As Transform) As Transform
            Return New Transform With {
                .A = A * child.A + B * child.C, .B = A * child.B + B * child.D,
                .C = C * child.A + D * child.C, .D = C * child.B + D * child.D,
                .X = A * child.X + B * child.Y + X, .Y = C * child.X + D * child.Y + Y}
        End Function
    End Structure

    Friend Shared ReadOnly Factory As New GeometryFactory()

    Friend Shared Function ParseLabel(value As String, ByRef number As String, ByRef landUse As String) As Boolean
        ' Paragraph and non-breaking-space codes become spaces, backslash formatting codes are
        ' dropped up to their semicolon, and braces are removed.
        Dim clean = Regex.Replace(value.Replace("\P", " ").Replace("\~", " "), "\\[ACFHQTWfacfhqtw][^;]*;", "").Replace("{", "").Replace("}", "")
        ' With all whitespace removed, the whole text must match. For example, "산12-3 임" gives
        ' number "산12-3" and land use "임", while "12-3" fails because the land-use character is
        ' required.
        Dim match = Regex.Match(Regex.Replace(clean, "\s+", ""), "^(산?\d+(?:-\d+)?)([전답과목임광염대장학차주창도철제천구유양수공체원종사묘잡])$")
        If Not match.Success Then Return False
        number = match.Groups(1).Value : landUse = match.Groups(2).Value : Return True
    End Function

    ''' <summary>
    ''' The caller's list is changed: a copy of the first point is appended when the ring is not
    ''' already closed. An open polyline is accepted only if its last point already equals its
    ''' first.
    ''' </summary>
    Friend Shared Function MakePolygon(points As List(Of Coordinate), closed As Boolean) As Polygon
        If points.Count < 3 Then Throw New ArgumentException("꼭짓점이 3개 미만입니다.")
        Dim first = points(0), last = points(points.Count - 1)
        If Not closed AndAlso Not first.Equals2D(last) Then Throw New ArgumentException("미폐합 폴리선입니다. 원본에서 폐합 상태를 확인하세요.")
        If Not first.Equals2D(last) Then points.Add(New Coordinate(first))
        Dim outline = Factory.CreatePolygon(points.ToArray())
        ' IsValid rejects self-intersecting rings, and the area test rejects degenerate ones.
        If Not outline.IsValid OrElse outline.Area <= 0 Then Throw New ArgumentException("자기 교차 또는 면적 0인 경계입니다.")
        Return outline
    End Function

    Friend Shared Function Calculate(boundary As Polygon,
                                     parcels As IEnumerable(Of Feature),
                                     labels As IEnumerable(Of Label),
                                     metresPerUnit As Double) As List(Of Result)
        If Not boundary.IsValid Then Throw New ArgumentException("선택 경계가 유효하지 않습니다.")
        If metresPerUnit <= 0 OrElse Double.IsNaN(metresPerUnit) OrElse Double.IsInfinity(metresPerUnit) Then
            Throw New ArgumentException("도면 단위를 확인하세요.")
        End If
        ' Every label is inserted before Build, because an NTS STRtree takes no inserts once it
        ' has been built or queried.
        Dim index As New STRtree(Of Label)()
        For Each lotLabel In labels
            index.Insert(New Envelope(lotLabel.Position), lotLabel)
        Next
        index.Build()
        Dim results As New List(Of Result)()
        ' Area scales with the square of the linear unit. For example, a millimetre drawing
        ' (0.001) gives a factor of 1e-6.
        Dim squareToM = metresPerUnit * metresPerUnit
        For Each parcel In parcels
            ' Parcels that could not be built are always reported, whatever the boundary, so their
            ' problem reaches the user.
            If parcel.Shape Is Nothing Then
                results.Add(New Result With {.Parcel = parcel, .Review = parcel.Problem})
            ElseIf boundary.EnvelopeInternal.Intersects(parcel.Shape.EnvelopeInternal) Then
                Dim included = NtsOverlay.Overlay(parcel.Shape, boundary, SpatialFunction.Intersection).Area * squareToM
                If included <= 0 Then Continue For
                Dim full = parcel.Shape.Area * squareToM
                ' A relative tolerance with a 1e-6 m² floor absorbs overlay round-off. For full =
                ' 5000 m², the tolerance is max(1e-6, 5e-6) = 5e-6.
                Dim tolerance = Math.Max(0.000001, full * 0.000000001)
                If included > full + tolerance Then Throw New InvalidOperationException("교차면적이 필지면적보다 큽니다: " & parcel.Id)
                included = Math.Min(full, included)
                Dim entry As New Result With {.Parcel = parcel, .FullArea = full, .IncludedArea = included, .RemainingArea = Math.Max(0, full - included)}
                ' Covers counts boundary contact as inside, so a parcel sharing edges with the
                ' boundary is still whole.
                entry.Inclusion = If(boundary.Covers(parcel.Shape), "전부편입", "일부편입")
                ' The envelope query narrows the candidates, and an exact Covers test keeps labels
                ' lying inside or on the parcel.
                Dim labelsInside = index.Query(parcel.Shape.EnvelopeInternal).Where(Function(t) parcel.Shape.Covers(Factory.CreatePoint(t.Position))).ToList()
                If labelsInside.Count = 1 Then
                    entry.Number = labelsInside(0).Number : entry.LandUse = labelsInside(0).LandUse
                Else
                    entry.Review = If(labelsInside.Count = 0, "필지 안 지번 없음", "필지 안 지번 여러 개: " & String.Join(", ", labelsInside.Select(Function(t) t.Raw)))
                End If
                results.Add(entry)
            End If
        Next
        ' This runs after all parcels are processed. Every parcel in a group sharing a non-empty
        ' number has its earlier Review overwritten; unlabelled parcels are never grouped.
        For Each numberGroup In results.Where(Function(r) r.Number <> "").GroupBy(Function(r) r.Number)
            If numberGroup.Count() > 1 Then
                For Each duplicate In numberGroup
                    duplicate.Review = "중복 지번: 분할 필지 또는 행정구역 확인 필요"
                Next
            End If
        Next
        Return results
    End Function
End Class

''' <summary>원호 bulge 폴리선 세분화. 도면 허용오차와 NTS 면적 오차 범위를 검증 가능하게 강제한다.</summary>
Friend NotInheritable Class CadPolylineArcs
    ''' <summary>
    ''' MaxDeviation limits the chord-to-arc distance in output units. MaxAreaError is the total
    ''' area-error budget for the whole polyline, shared between its arcs.
    ''' </summary>
    Friend Const MaxDeviation As Double = 0.0001
    Friend Const MaxAreaError As Double = 0.01
    Private Const MaxPoints As Integer = 250000

    Private Shared Function Finite(n As Double) As Boolean
        Return Not Double.IsNaN(n) AndAlso Not Double.IsInfinity(n)
    End Function

    ''' <summary>
    ''' bulges(i) describes the segment from vertex i to vertex i+1, wrapping to vertex 0 when
    ''' closed. A zero bulge means a straight segment.
    ''' </summary>
    Friend Shared Function Expand(vertices As List(Of Coordinate),
                                  bulges As List(Of Double),
                                  closed As Boolean,
                                  blockTransform As CadLandLotGeometry.Transform) As List(Of Coordinate)
        If vertices.Count < 2 OrElse vertices.Count <> bulges.Count Then
            Throw New ArgumentException("폴리선 꼭짓점/호 정보가 올바르지 않습니다.")
        End If
        If vertices.Count > MaxPoints OrElse vertices.Any(Function(p) Not Finite(p.X) OrElse Not Finite(p.Y)) _
           OrElse bulges.Any(Function(b) Not Finite(b)) Then
            Throw New ArgumentException("폴리선 좌표가 유효하지 않거나 너무 많습니다.")
        End If
        Dim t = {blockTransform.A, blockTransform.B, blockTransform.C, blockTransform.D, blockTransform.X, blockTransform.Y}
        If t.Any(Function(v) Not Finite(v)) Then Throw New ArgumentException("블록 변환값이 유효하지 않습니다.")
        ' The Frobenius norm is an upper bound on how far the transform stretches lengths. The
        ' absolute determinant is its area scale factor.
        Dim scale = Math.Sqrt(blockTransform.A * blockTransform.A + blockTransform.B * blockTransform.B + blockTransform.C * blockTransform.C + blockTransform.D * blockTransform.D)
        Dim absoluteDeterminant = Math.Abs(blockTransform.A * blockTransform.D - blockTransform.B * blockTransform.C)
        If Not Finite(scale) OrElse scale <= 0 OrElse Not Finite(absoluteDeterminant) OrElse absoluteDeterminant <= 0 Then Throw New ArgumentException("블록 축척이 유효하지 않습니다.")
        Dim segmentCount = If(closed, vertices.Count, vertices.Count - 1)
        Dim arcCount = bulges.Take(segmentCount).Where(Function(b) b <> 0).Count()
        ' The area budget is split evenly. For example, 4 arcs get 0.0025 each.
        Dim areaTolerance = MaxAreaError / Math.Max(1, arcCount)
        Dim points As New List(Of Coordinate) From {blockTransform.Apply(vertices(0))}
        For i = 0 To segmentCount - 1
            Dim first = vertices(i), second = vertices((i + 1) Mod vertices.Count)
            Dim bulge = bulges(i)
            Dim dx = second.X - first.X, dy = second.Y - first.Y
            Dim span = Math.Sqrt(dx * dx + dy * dy)
            If Not Finite(span) Then Throw New ArgumentException("호의 현 길이가 유효하지 않습니다.")
            If bulge <> 0 AndAlso span = 0 Then Throw New ArgumentException("시작점과 끝점이 같은 호 구간은 계산할 수 없습니다.")
            If bulge <> 0 AndAlso span > 0 Then
                Dim absoluteBulge = Math.Abs(bulge)
                ' Nearly flat arcs become a straight chord when their sagitta (≈ span·|bulge|/2)
                ' and their segment area (below span²·|bulge|) both fit the limits. For example,
                ' span 1 with bulge 0.0001 gives a sagitta of 0.00005.
                If absoluteBulge <= 0.001 AndAlso span * absoluteBulge * scale / 2 <= MaxDeviation AndAlso span * span * absoluteBulge * absoluteDeterminant <= areaTolerance Then
                    points.Add(blockTransform.Apply(second))
                    If points.Count > MaxPoints Then Throw New ArgumentException("세분화한 폴리선 꼭짓점이 너무 많습니다.")
                    Continue For
                End If
                ' theta is the signed included angle. Bulge 1 gives theta = π, a semicircle with
                ' radius span/2.
                Dim theta = 4 * Math.Atan(bulge), radius = span * (absoluteBulge + 1 / absoluteBulge) / 4
                ' Step φ gives sagitta 2r·sin²(φ/4). Solving sagitta·scale = MaxDeviation gives
                ' this step, capped at 10°.
                Dim angularStep = Math.Min(Math.PI / 18, 4 * Math.Asin(Math.Sqrt(Math.Min(1, MaxDeviation / (2 * radius * scale)))))
                Dim chordCount = Math.Ceiling(Math.Abs(theta) / angularStep)
                ' n chords over angle θ lose about r²θ³/(12n²) of area. Solving for the arc's
                ' share of the budget gives the minimum n.
                Dim areaCount = Math.Ceiling(Math.Sqrt(radius * radius * Math.Pow(Math.Abs(theta), 3) * absoluteDeterminant / (12 * areaTolerance)))
                Dim requested = Math.Max(1, Math.Max(chordCount, areaCount))
                ' The point budget is checked before any points are generated.
                If Not Finite(requested) OrElse requested > MaxPoints - points.Count Then Throw New ArgumentException("호 정밀도를 유지하면 꼭짓점이 250,000개를 넘습니다. 도면 범위·단위 또는 비정상 호를 확인하세요.")
                Dim count = CInt(requested)
                ' The centre, relative to first, is offset perpendicular to the chord. Bulge 1
                ' gives offset 0, which puts the centre at the chord midpoint.
                Dim offset = (1 / bulge - bulge) / 4, cx = dx / 2 - dy * offset, cy = dy / 2 + dx * offset
                For k = 1 To count - 1
                    ' Each point is first rotated about the centre by current, counterclockwise
                    ' for a positive bulge. Writing 1−cos as 2·sin²(current/2) avoids cancellation
                    ' at small angles.
                    Dim current = theta * k / count, sinValue = Math.Sin(current), cosDelta = 2 * Math.Pow(Math.Sin(current / 2), 2)
                    points.Add(blockTransform.Apply(New Coordinate(first.X + cx * cosDelta + cy * sinValue, first.Y + cy * cosDelta - cx * sinValue)))
                Next
            End If
            ' The endpoint comes from the vertex itself rather than from the arc formula, so
            ' rounding never moves the shared vertices.
            points.Add(blockTransform.Apply(second))
            If points.Count > MaxPoints Then Throw New ArgumentException("세분화한 폴리선 꼭짓점이 너무 많습니다.")
        Next
        If points.Any(Function(p) Not Finite(p.X) OrElse Not Finite(p.Y)) Then Throw New ArgumentException("호 세분화 결과가 유효하지 않습니다.")
        Return points
    End Function
End Class
