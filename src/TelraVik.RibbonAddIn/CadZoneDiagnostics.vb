' Writes a diagnostic bundle for a failed CAD zone split into a new timestamped folder under the
' local application data directory: an entities-only DXF, a UTF-8 text report and an HTML page
' that embeds an SVG of the same geometry. Write gathers the boundary ring, the center line and
' the cuts as Finding items, sizes the drawing from their combined envelope, and then passes each
' shape to Draw and each endpoint or issue point to Marker. Draw and Marker append to the same SVG
' and DXF builders, so every shape appears in both outputs in the same order.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Net
Imports System.Text
Imports NetTopologySuite.Geometries

''' <summary>CAD 구역 분할 실패의 공간 위치를 WCS 좌표 기반 SVG/DXF로 기록합니다.</summary>
Friend NotInheritable Class CadZoneDiagnostics
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The "R" format with the invariant culture keeps full precision and always uses a period as
    ''' the decimal separator, which the SVG and DXF number fields need on any system locale.
    ''' </summary>
    Private Shared Function N(ByVal value As Double) As String
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns the full path of diagnostic.html. Positions in items matter: 0 is the boundary ring,
    ''' 1 is the center line and 2 onward are the cuts.
    ''' </summary>
    Friend Shared Function Write(ByVal boundary As Polygon, ByVal center As LineString, ByVal cuts As List(Of LineString), ByVal findings As List(Of Finding), ByVal reason As String, ByVal labels As List(Of String)) As String
        ' The timestamp plus the first 8 hex characters of a new GUID give each run its own
        ' folder, even when two runs fall in the same second.
        Dim output = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TelraVik", "Diagnostics", Date.Now.ToString("yyyyMMdd_HHmmss") & "_" & Guid.NewGuid().ToString("N").Substring(0, 8))
        IO.Directory.CreateDirectory(output)
        Dim items As New List(Of Finding) From {
            New Finding("경계", boundary.Boundary),
            New Finding("중심선", center)
        }

        For index = 0 To cuts.Count - 1
            items.Add(New Finding("구분선 " & (index + 1).ToString(), cuts(index)))
        Next
        Dim bounds = New Envelope(boundary.EnvelopeInternal)

        For Each item In items
            bounds.ExpandToInclude(item.Shape.EnvelopeInternal)
        Next

        ' The span has a floor of 1 so that padding and marker sizes stay above zero for a
        ' degenerate extent. For example, a 100 by 50 extent at origin 0,0 gives a span of 100 and
        ' a pad of 4.
        Dim span = Math.Max(Math.Max(bounds.Width, bounds.Height), 1R)
        Dim pad = span * 0.04R
        ' SVG y grows downward, so every y is negated and the viewBox starts at -MaxY. With the
        ' extent above, the viewBox is "-4 -54 108 58".
        Dim svg As New StringBuilder("<svg xmlns='http://www.w3.org/2000/svg' style='width:100%;height:65vh;background:#f8fafc' viewBox='" & N(bounds.MinX - pad) & " " & N(-bounds.MaxY - pad) & " " & N(bounds.Width + pad * 2R) & " " & N(bounds.Height + pad * 2R) & "'>")
        Dim dxf As New StringBuilder("0" & vbCrLf & "SECTION" & vbCrLf & "2" & vbCrLf & "ENTITIES" & vbCrLf)
        Dim detail As New StringBuilder("CAD 구역 분할 진단" & vbCrLf & reason & vbCrLf & vbCrLf)
        detail.AppendLine("좌표는 WCS XY, 거리는 도면 단위입니다. 빨강은 실패 관련 선이며 수정 위치가 확정되었다는 뜻은 아닙니다.")
        detail.AppendLine("END 표시는 입력 선 끝점입니다. 경계 밖으로 연장된 끝점의 거리가 0이 아닌 것은 정상입니다.")

        If labels IsNot Nothing Then
            For Each row In labels
                detail.AppendLine(row)
            Next
        End If

        For index = 0 To items.Count - 1
            Dim color = If(index = 1, "#2563eb", If(index = 0, "#475569", "#059669"))
            ' The boundary uses a gray stroke and color index 8, the center line blue and 5, and
            ' the cuts green and 3. Items index 2 becomes layer CUT_1, which matches the cut label
            ' "구분선 1".
            Draw(items(index).Shape, color, If(index = 1, "CENTER", If(index = 0, "BOUNDARY", "CUT_" & (index - 1).ToString())), If(index = 1, 5, If(index = 0, 8, 3)), svg, dxf)

            If index > 0 Then
                ' The cast holds only because every item after index 0 is a LineString taken from
                ' the center or cuts arguments.
                With CType(items(index).Shape, LineString)
                    For endIndex = 0 To 1
                        Dim point = If(endIndex = 0, .StartPoint, .EndPoint)
                        Dim markerLabel = If(index = 1, "CENTER", "CUT_" & (index - 1).ToString()) & "_END" & (endIndex + 1).ToString()
                        Marker(point.Coordinate, markerLabel, "#64748b", span, svg, dxf)
                        ' The distance is measured to the boundary ring, not the polygon area, so
                        ' an endpoint inside the zone also reports a distance greater than zero.
                        detail.AppendLine(markerLabel & "  X=" & N(point.X) & " Y=" & N(point.Y) & "  경계까지 거리=" & N(point.Distance(boundary.Boundary)))
                    Next
                End With
            End If
        Next

        detail.AppendLine(vbCrLf & "실패 관련 형상:")

        For index = 0 To findings.Count - 1
            Dim item = findings(index)
            Dim markerLabel = "ISSUE_" & (index + 1).ToString()
            detail.AppendLine(markerLabel & " " & item.Label)

            ' A finding with no shape, or an empty shape, still gets a labeled line in the report
            ' but is not drawn or marked.
            If item.Shape IsNot Nothing AndAlso Not item.Shape.IsEmpty Then
                Draw(item.Shape, "#dc2626", markerLabel, 1, svg, dxf)
                ' Geometry.Coordinate is the shape's first vertex, so the marker and the reported
                ' X/Y show a single representative point, not a center.
                Marker(item.Shape.Coordinate, markerLabel, "#dc2626", span, svg, dxf)
                detail.AppendLine("  X=" & N(item.Shape.Coordinate.X) & " Y=" & N(item.Shape.Coordinate.Y))
            End If
        Next

        svg.Append("</svg>")
        dxf.AppendLine("0").AppendLine("ENDSEC").AppendLine("0").AppendLine("EOF")
        IO.File.WriteAllText(System.IO.Path.Combine(output, "diagnostic.dxf"), dxf.ToString(), Encoding.ASCII)
        IO.File.WriteAllText(System.IO.Path.Combine(output, "details.txt"), detail.ToString(), New UTF8Encoding(True))
        Dim html = "<!doctype html><html lang='ko'><meta charset='utf-8'><title>CAD 구역 분할 진단</title><style>body{font:16px 'Malgun Gothic',sans-serif;margin:24px;color:#172033}pre{white-space:pre-wrap;line-height:1.7}a{margin-right:24px}</style><h1>CAD 구역 분할 진단</h1><p>회색: 경계 · 파랑: 중심선 · 초록: 구분선 · 빨강: 실패 관련 형상</p><p>CAD에서 diagnostic.dxf를 별도 도면으로 열고 ISSUE 레이어와 END 표식을 확대해 확인하세요. 원본 도면은 변경하지 않았습니다.</p><p><a href='diagnostic.dxf'>진단 DXF</a><a href='details.txt'>좌표·객체 정보</a></p>" & svg.ToString() & "<pre>" & WebUtility.HtmlEncode(detail.ToString()) & "</pre></html>"
        Dim path = System.IO.Path.Combine(output, "diagnostic.html")
        IO.File.WriteAllText(path, html, New UTF8Encoding(False))
        Return path
    End Function

    ''' <summary>
    ''' Writes one DXF group pair, with the group code on one line and its value on the next.
    ''' </summary>
    Private Shared Sub Pair(ByVal b As StringBuilder, ByVal code As Integer, ByVal value As String)
        b.AppendLine(code.ToString(CultureInfo.InvariantCulture)).AppendLine(value)
    End Sub

    Private Shared Sub Draw(ByVal g As Geometry, ByVal color As String, ByVal layer As String, ByVal aci As Integer, ByVal svg As StringBuilder, ByVal dxf As StringBuilder)
        If g Is Nothing OrElse g.IsEmpty Then Return

        ' The boundary of a polygon with holes is a MultiLineString, which the GeometryCollection
        ' branch below breaks into its rings. Point geometries fall through every branch and are
        ' not drawn.
        If TypeOf g Is Polygon Then
            Draw(g.Boundary, color, layer, aci, svg, dxf)
        ElseIf TypeOf g Is LineString Then
            Dim items = g.Coordinates
            svg.Append("<polyline fill='none' stroke='").Append(color).Append("' stroke-width='2' vector-effect='non-scaling-stroke' points='")

            For Each item In items
                svg.Append(N(item.X)).Append(",").Append(N(-item.Y)).Append(" ")
            Next

            svg.Append("'/>")

            ' DXF gets one LINE entity per segment, while SVG gets a single polyline for the whole
            ' string. A string with n vertices therefore produces n-1 LINE entities.
            For index = 1 To items.Length - 1
                Pair(dxf, 0, "LINE")
                Pair(dxf, 8, layer)
                Pair(dxf, 62, aci.ToString())
                Pair(dxf, 10, N(items(index - 1).X))
                Pair(dxf, 20, N(items(index - 1).Y))
                Pair(dxf, 30, "0")
                Pair(dxf, 11, N(items(index).X))
                Pair(dxf, 21, N(items(index).Y))
                Pair(dxf, 31, "0")
            Next
        ElseIf TypeOf g Is GeometryCollection Then

            For index = 0 To g.NumGeometries - 1
                Draw(g.GetGeometryN(index), color, layer, aci, svg, dxf)
            Next
        End If
    End Sub

    Private Shared Sub Marker(ByVal c As Coordinate, ByVal label As String, ByVal color As String, ByVal span As Double, ByVal svg As StringBuilder, ByVal dxf As StringBuilder)
        ' Marker size scales with the span, so a span of 100 gives a radius of 0.4 and a text
        ' height of 0.9.
        Dim radius = span * 0.004R
        svg.Append("<circle fill='none' stroke='").Append(color).Append("' stroke-width='2' vector-effect='non-scaling-stroke' cx='").Append(N(c.X)).Append("' cy='").Append(N(-c.Y)).Append("' r='").Append(N(radius)).Append("'/><text x='").Append(N(c.X + radius)).Append("' y='").Append(N(-c.Y - radius)).Append("' font-size='").Append(N(span * 0.009R)).Append("' fill='").Append(color).Append("'>").Append(label).Append("</text>")
        ' Each marker gets its own layer named after its label. Labels that begin with ISSUE use
        ' color index 1, and all other labels use 8.
        Pair(dxf, 0, "CIRCLE"): Pair(dxf, 8, label): Pair(dxf, 62, If(label.StartsWith("ISSUE"), "1", "8")): Pair(dxf, 10, N(c.X)): Pair(dxf, 20, N(c.Y)): Pair(dxf, 30, "0"): Pair(dxf, 40, N(radius))
        ' The text is offset one radius up and to the right in both outputs. In SVG that offset is
        ' written as -c.Y - radius because of the flipped y axis.
        Pair(dxf, 0, "TEXT"): Pair(dxf, 8, label): Pair(dxf, 62, If(label.StartsWith("ISSUE"), "1", "8")): Pair(dxf, 10, N(c.X + radius)): Pair(dxf, 20, N(c.Y + radius)): Pair(dxf, 30, "0"): Pair(dxf, 40, N(span * 0.009R)): Pair(dxf, 1, label)
    End Sub

    ''' <summary>
    ''' Pairs a report label with the geometry it refers to. Shape may be Nothing for findings, and
    ''' Write checks for that before drawing.
    ''' </summary>
    Friend Class Finding
        Friend Label As String
        Friend Shape As Geometry

        Friend Sub New(ByVal label As String, ByVal shape As Geometry)
            Me.Label = label
            Me.Shape = shape
        End Sub
    End Class
End Class
