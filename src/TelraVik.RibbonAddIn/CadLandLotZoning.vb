''' <summary>
''' Splits a river-area polygon into left and right zones, numbered in sections along a center line
''' and its cross separators, and then divides parcel areas among those zones. Build hands the input
''' to BuildCore, which checks the center line and each separator, polygonizes their union with the
''' boundary ring, and labels each face by side and section. BuildCore clears and refills the
''' findings list that Build passes in at each stage. If a check fails, Build writes a diagnostic
''' from whatever that stage recorded, tries to open it, and rethrows as InvalidOperationException.
''' Assign intersects parcel shapes with the zones that Build returns, recording square-metre shares
''' and the dominant zone.
''' </summary>
Friend NotInheritable Class CadLandLotZoning
    ''' <summary>
    ''' One labelled face. Name is Side joined to Section, so a left face in section 2 is named
    ''' "좌2".
    ''' </summary>
    Friend Class Zone
        Public Name As String
        Public Side As String
        Public Section As Integer
        Public Shape As NetTopologySuite.Geometries.Polygon
    End Class

    ''' <summary>
    ''' Robust overlay intersection. It clips lines to the boundary, finds crossing points and
    ''' measures parcel-by-zone overlap.
    ''' </summary>
    Private Shared Function Cut(a As NetTopologySuite.Geometries.Geometry,
                                b As NetTopologySuite.Geometries.Geometry) As NetTopologySuite.Geometries.Geometry
        Return NetTopologySuite.Operation.OverlayNG.OverlayNGRobust.Overlay(
            a, b, NetTopologySuite.Operation.Overlay.SpatialFunction.Intersection)
    End Function

    Friend Shared Function Build(boundary As NetTopologySuite.Geometries.Polygon,
                                 center As NetTopologySuite.Geometries.LineString,
                                 separators As List(Of NetTopologySuite.Geometries.LineString),
                                 reverseNumbers As Boolean,
                                 Optional sourceLabels As List(Of String) = Nothing) As List(Of Zone)
        ' BuildCore fills this list as it goes. After an exception it holds only the findings from
        ' the stage that threw, which is what the diagnostic shows.
        Dim findings As New List(Of CadZoneDiagnostics.Finding)
        Try
            Return BuildCore(boundary, center, separators, reverseNumbers, findings)
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse
                                   TypeOf ex Is NetTopologySuite.Geometries.TopologyException
            Dim path As String
            Try
                ' If the diagnostic cannot be written, the original geometry message is kept and
                ' the write error is appended to it.
                path = CadZoneDiagnostics.Write(boundary, center, separators, findings, ex.Message, sourceLabels)
            Catch diagnosticEx As Exception
                Throw New InvalidOperationException(ex.Message & vbCrLf &
                    "진단 파일 저장 실패: " & diagnosticEx.Message, ex)
            End Try

            ' Opening the diagnostic is best effort. Failure only changes the wording of the
            ' message that is thrown.
            Dim opened As Boolean = False
            Try
                Process.Start(New ProcessStartInfo(path) With {.UseShellExecute = True})
                opened = True
            Catch
            End Try
            Throw New InvalidOperationException(
                ex.Message & vbCrLf & vbCrLf &
                If(opened,
                   "진단 화면을 열었습니다.",
                   "진단 HTML 파일을 열어 확인하세요.") & vbCrLf &
                path & vbCrLf &
                "같은 폴더의 diagnostic.dxf에서 빨간 ISSUE 선과 좌표를 확인하세요.", ex)
        End Try
    End Function

    Private Shared Function BuildCore(boundary As NetTopologySuite.Geometries.Polygon,
                                      center As NetTopologySuite.Geometries.LineString,
                                      separators As List(Of NetTopologySuite.Geometries.LineString),
                                      reverseNumbers As Boolean,
                                      findings As List(Of CadZoneDiagnostics.Finding)) As List(Of Zone)
        findings.Add(New CadZoneDiagnostics.Finding("중심선 접속/형상 확인", center))
        If Not center.IsSimple OrElse center.IsClosed Then
            Throw New ArgumentException("중심선은 자기 교차 없는 열린 폴리선이어야 합니다.")
        End If
        ' The clipped center must be a single LineString. A center that leaves and re-enters the
        ' area yields a multi-part result and is rejected.
        Dim centerInside As NetTopologySuite.Geometries.Geometry = Cut(center, boundary)
        If Not TypeOf centerInside Is NetTopologySuite.Geometries.LineString OrElse centerInside.Length <= 0 Then
            Throw New ArgumentException("중심선은 하천구역을 연속해서 한 번만 통과해야 합니다.")
        End If

        ' The center must meet the boundary ring at exactly two points. A center that ends inside
        ' touches it only once and fails here.
        Dim centerBoundary As NetTopologySuite.Geometries.Geometry = Cut(center, boundary.Boundary)
        If centerBoundary.Dimension <> NetTopologySuite.Geometries.Dimension.Point OrElse centerBoundary.NumPoints <> 2 Then
            Throw New ArgumentException("중심선의 양 끝을 전체 경계까지 연결하거나 경계 밖으로 연장하세요.")
        End If

        ' Distances are measured along the whole, unclipped center line. Separator crossings and
        ' segment midpoints are compared on this single scale.
        Dim locator As New NetTopologySuite.LinearReferencing.LengthIndexedLine(center)
        Dim separatorDistances As New List(Of Double)
        ' The first two entries are the boundary ring and the clipped center. Skip(2) below
        ' therefore compares only with separators accepted earlier.
        Dim allPieces As New List(Of NetTopologySuite.Geometries.Geometry) From
                {boundary.Boundary, centerInside}
        Dim separatorIndex = 0
        For Each separator In separators
            separatorIndex += 1
            findings.Clear()
            findings.Add(New CadZoneDiagnostics.Finding(
                "구분선 " & separatorIndex.ToString & " 접속/교차 확인", separator))
            If Not separator.IsSimple OrElse separator.IsClosed Then
                Throw New ArgumentException("구분선은 자기 교차 없는 열린 선이어야 합니다.")
            End If
            Dim inside As NetTopologySuite.Geometries.Geometry = Cut(separator, boundary)
            ' The clipped separator must cross the center exactly once. Two crossings give a
            ' MultiPoint and fail the type check.
            Dim centerCrossing As NetTopologySuite.Geometries.Geometry = Cut(inside, centerInside)
            Dim boundaryTouch As NetTopologySuite.Geometries.Geometry = Cut(separator, boundary.Boundary)
            If Not TypeOf inside Is NetTopologySuite.Geometries.LineString OrElse
                   Not TypeOf centerCrossing Is NetTopologySuite.Geometries.Point OrElse
                   boundaryTouch.Dimension <> NetTopologySuite.Geometries.Dimension.Point OrElse boundaryTouch.NumPoints <> 2 Then
                Throw New ArgumentException("각 구분선은 중심선을 한 번 가로지르고 양쪽 외곽 경계까지 연결해야 합니다.")
            End If
            ' A crossing that lies on the boundary would leave a section with no width, so it must
            ' be strictly inside.
            If boundary.Boundary.Distance(centerCrossing) < 0.00000001 Then
                Throw New ArgumentException("구분선은 구역 내부에서 중심선과 교차해야 합니다.")
            End If
            ' Pairwise check against earlier separators. The first overlap records both lines and
            ' stops the build.
            For Each other In allPieces.Skip(2)
                If inside.Intersects(other) Then
                    findings.Add(New CadZoneDiagnostics.Finding("교차 상대 구분선", other))
                    findings.Add(New CadZoneDiagnostics.Finding(
                        "구분선끼리 교차/접촉", Cut(inside, other)))
                    Throw New ArgumentException(
                        "구역 안에서 구분선끼리 교차하거나 접합니다. 구분선을 정리하세요.")
                End If
            Next
            ' Crossing distances are sorted after the loop, so section numbers follow the center's
            ' direction, not the input order.
            separatorDistances.Add(locator.Project(centerCrossing.Coordinate))
            allPieces.Add(inside)
        Next
        separatorDistances.Sort()

        Dim polygonizer As New NetTopologySuite.Operation.Polygonize.Polygonizer
        ' The unclipped center and separators are used here. The union nodes them at every
        ' intersection, and faces outside the boundary are dropped just below.
        Dim lines As New List(Of NetTopologySuite.Geometries.Geometry) From
                {boundary.Boundary, center}
        lines.AddRange(separators.Cast(Of NetTopologySuite.Geometries.Geometry))
        polygonizer.Add(NetTopologySuite.Operation.OverlayNG.OverlayNGRobust.Union(lines))
        Dim zonePolygons = polygonizer.GetPolygons().Cast(Of NetTopologySuite.Geometries.Polygon) _
            .Where(Function(p) boundary.Covers(p.InteriorPoint)) _
            .ToList()
        findings.Clear()
        Dim danglingCount = 0
        ' Parts of the center and separators outside the boundary always dangle. Only a remaining
        ' length inside the boundary above 1e-7 counts as a fault.
        For Each dangle In polygonizer.GetDangles()
            Dim piece As NetTopologySuite.Geometries.Geometry = Cut(dangle, boundary)
            If piece.Length > 0.0000001 Then
                danglingCount += 1
                findings.Add(New CadZoneDiagnostics.Finding(
                    "구역 내부에 연결되지 않고 남은 선 (dangle)", piece))
            End If
        Next
        Dim cutEdgeCount = 0
        For Each edge In polygonizer.GetCutEdges()
            Dim piece As NetTopologySuite.Geometries.Geometry = Cut(edge, boundary)
            If piece.Length > 0.0000001 Then
                cutEdgeCount += 1
                findings.Add(New CadZoneDiagnostics.Finding(
                    "구역 내부의 미사용 선 (cut edge)", piece))
            End If
        Next
        For Each ring In polygonizer.GetInvalidRingLines()
            findings.Add(New CadZoneDiagnostics.Finding("유효하지 않은 폐합 링", ring))
        Next
        ' Each of n separators cuts both sides, giving n+1 sections per side. For example, 3
        ' separators must yield exactly 8 faces.
        If findings.Count > 0 OrElse zonePolygons.Count <> 2 * (separatorDistances.Count + 1) Then
            Throw New ArgumentException(
                "폐합 구역 생성 실패: 예상 " & (2 * (separatorDistances.Count + 1)).ToString &
                "개 / 생성 " & zonePolygons.Count.ToString & "개" & vbCrLf &
                "미접속 선 " & danglingCount.ToString &
                " / 미사용 선 " & cutEdgeCount.ToString &
                " / 잘못된 링 " & polygonizer.GetInvalidRingLines().Count.ToString &
                If(findings.Count = 0,
                   vbCrLf & "불일치 위치는 확정하지 못했습니다. 전체 입력 선을 진단 도면에서 확인하세요.",
                   ""))
        End If
        ' The tolerance is the larger of 1e-6 and a relative 1e-8. For an area of 1,000,000 it is
        ' 0.01.
        If Math.Abs(zonePolygons.Sum(Function(p) p.Area) - boundary.Area) >
               Math.Max(0.000001, boundary.Area * 0.00000001) Then
            Throw New ArgumentException("구역 면적 합계가 하천구역 전체면적과 일치하지 않습니다.")
        End If

        Dim zones As New List(Of Zone)
        For Each zonePolygon In zonePolygons
            findings.Clear()
            findings.Add(New CadZoneDiagnostics.Finding(
                "좌우/구간 판정 대상 구역", zonePolygon))
            ' These are the face's edges that run along the center. A face that meets the center
            ' only at a point yields no LineString and is skipped below.
            Dim zoneCenter As NetTopologySuite.Geometries.Geometry = Cut(zonePolygon.Boundary, center)
            Dim side As String = Nothing
            Dim section = 0
            For index = 0 To zoneCenter.NumGeometries - 1
                Dim centerPiece As NetTopologySuite.Geometries.LineString =
                    TryCast(zoneCenter.GetGeometryN(index), NetTopologySuite.Geometries.LineString)
                If centerPiece Is Nothing Then
                    Continue For
                End If
                Dim coordinates = centerPiece.Coordinates
                For coordinateIndex = 1 To coordinates.Length - 1
                    Dim a = coordinates(coordinateIndex - 1)
                    Dim b = coordinates(coordinateIndex)
                    Dim segmentLength As Double = a.Distance(b)
                    If segmentLength <= 0 Then
                        Continue For
                    End If
                    ' Each segment is oriented in the center's direction, so left and right are
                    ' judged relative to the way the center runs.
                    If locator.Project(a) > locator.Project(b) Then
                        Dim temp = a
                        a = b
                        b = temp
                    End If

                    Dim mid = New NetTopologySuite.Geometries.Coordinate((a.X + b.X) / 2, (a.Y + b.Y) / 2)
                    Dim projectedMid As Double = locator.Project(mid)
                    ' The section is the number of crossings before the midpoint, plus one. With
                    ' distances [10, 25], a midpoint at 18 gives 2 and one at 30 gives 3; reversed
                    ' numbering turns 3 into 2+2-3=1.
                    Dim crossingIndex = separatorDistances.Where(Function(s) s < projectedMid).Count + 1
                    If reverseNumbers Then
                        crossingIndex = separatorDistances.Count + 2 - crossingIndex
                    End If

                    Dim localSide As String = Nothing
                    ' Points are probed perpendicular to the segment at 0.1% of its length,
                    ' shrinking tenfold up to ten times, until only one point lies in the face. p1
                    ' is the direction a→b rotated counterclockwise, so containing p1 means left.
                    For powerIndex = 0 To 9
                        Dim offset As Double = segmentLength * 0.001 * (0.1 ^ powerIndex)
                        Dim p1 = CadLandLotGeometry.Factory.CreatePoint(New NetTopologySuite.Geometries.Coordinate(
                            mid.X - (b.Y - a.Y) / segmentLength * offset,
                            mid.Y + (b.X - a.X) / segmentLength * offset))
                        Dim p2 = CadLandLotGeometry.Factory.CreatePoint(New NetTopologySuite.Geometries.Coordinate(
                            mid.X + (b.Y - a.Y) / segmentLength * offset,
                            mid.Y - (b.X - a.X) / segmentLength * offset))
                        If zonePolygon.Contains(p1) Xor zonePolygon.Contains(p2) Then
                            localSide = If(zonePolygon.Contains(p1), "좌", "우")
                            Exit For
                        End If
                    Next
                    If localSide Is Nothing Then
                        Throw New ArgumentException("좁거나 복잡한 구역의 좌우를 확정할 수 없습니다. 선을 정리하세요.")
                    End If
                    ' Every center segment on the face must agree on both side and section.
                    ' Disagreement means the face spans a separator or both banks.
                    If side IsNot Nothing Then
                        If side <> localSide OrElse section <> crossingIndex Then
                            Throw New ArgumentException(
                                "한 구역에 여러 좌우/구간이 연결됩니다. 중심선과 구분선을 확인하세요.")
                        End If
                    End If
                    side = localSide
                    section = crossingIndex
                Next
            Next
            ' A face with no edge along the center has no side it can be given.
            If side Is Nothing Then
                Throw New ArgumentException("중심선과 접하지 않는 구역이 있습니다.")
            End If
            zones.Add(New Zone() With {
                .Side = side,
                .Section = section,
                .Name = side & section.ToString,
                .Shape = zonePolygon})
        Next
        ' Two faces with the same side and section would collide as dictionary keys in Assign.
        If zones.Select(Function(z) z.Name).Distinct().Count() <> zones.Count Then
            Throw New ArgumentException("동일 번호의 구역이 여러 개입니다. 경계를 확인하세요.")
        End If
        ' Left zones come first, then right, each in section order.
        Return zones.OrderBy(Function(z) If(z.Side = "좌", 0, 1)).ThenBy(Function(z) z.Section).ToList()
    End Function

    ''' <summary>
    ''' Unit areas are scaled by metresPerUnit squared. With millimetre drawing units (0.001),
    ''' 1,000,000 unit² becomes 1 m².
    ''' </summary>
    Friend Shared Sub Assign(results As List(Of CadLandLotGeometry.Result),
                             zones As List(Of Zone),
                             metresPerUnit As Double)
        For Each result In results
            If result.Parcel.Shape Is Nothing Then
                Continue For
            End If
            For Each zone In zones
                Dim metres2 As Double = Cut(result.Parcel.Shape, zone.Shape).Area * metresPerUnit * metresPerUnit
                ' Zones with no overlap get no entry, so ZoneAreas lists only zones the parcel
                ' actually touches.
                If metres2 > 0 Then
                    result.ZoneAreas.Add(zone.Name, metres2)
                End If
            Next
            ' A parcel that lies outside every zone keeps no ZoneName and skips the area check.
            If result.ZoneAreas.Count = 0 Then
                Continue For
            End If
            ' The split must add back up to the parcel's included area, using the same tolerance
            ' formula as the total-area check in BuildCore.
            If Math.Abs(result.ZoneAreas.Values.Sum() - result.IncludedArea) >
                   Math.Max(0.000001, result.IncludedArea * 0.00000001) Then
                Throw New InvalidOperationException(
                    "구역 면적 합계가 전체 편입면적과 일치하지 않습니다: " & result.Number)
            End If
            ' The dominant zone is the one with the largest area. Because OrderByDescending is
            ' stable, ties go to whichever zone comes earlier in the zones list.
            result.ZoneName = zones.OrderByDescending(
                Function(z) If(result.ZoneAreas.ContainsKey(z.Name), result.ZoneAreas(z.Name), 0.0)) _
                .First().Name
        Next
    End Sub

End Class
