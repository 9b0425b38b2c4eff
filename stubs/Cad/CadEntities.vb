' Stand-in for the CAD program's drawing entities (no CAD system here): what the add-in reads of
' texts, polylines, lines, block references and tables, and the drawing file they are read from.
' Points are X, Y, Z arrays; angles are radians (degrees in the file).
Imports System.IO
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq

Namespace CadStandIn

    ''' <summary>Any entity: its type name, handle, layer and plane.</summary>
    Public Class CadEntity
        Implements Autodesk.AutoCAD.Interop.Common.IAcadEntity

        Public Property ObjectName As String
        Public Property Handle As String
        Public Property Layer As String = "0"
        Public Property Visible As Boolean = True
        Public Property Normal As Double() = {0, 0, 1}

        ''' <summary>The points whose extent is the bounding box.</summary>
        Friend Overridable Function Outline() As List(Of Double())
            ' An entity type that the file reader maps to no subclass keeps this body, so its
            ' GetBoundingBox throws E_NOTIMPL in this stub. AutoCAD computes a box for ordinary
            ' entities such as circles and arcs.
            Throw New COMException(ObjectName & "의 범위를 구할 수 없습니다.", &H80004001)
        End Function

        Public Sub GetBoundingBox(ByRef MinPoint As Object, ByRef MaxPoint As Object) Implements Autodesk.AutoCAD.Interop.Common.IAcadEntity.GetBoundingBox
            Dim points = Outline()
            ' In this stub the Z of both corners is always 0, whatever the entity's elevation,
            ' while AutoCAD reports the real Z extent.
            MinPoint = New Double() {points.Min(Function(p) p(0)), points.Min(Function(p) p(1)), 0}
            MaxPoint = New Double() {points.Max(Function(p) p(0)), points.Max(Function(p) p(1)), 0}
        End Sub

        Friend Overridable Function Summary() As String
            Return ""
        End Function

        Public Overrides Function ToString() As String
            Return Handle & "  " & ObjectName & "  [" & Layer & "]  " & Summary()
        End Function
    End Class

    ''' <summary>
    ''' TEXT, MTEXT and attributes. Alignment 0 left, 1 center, 2 right, 3 aligned, 4 middle, 5 fit
    ''' on the baseline; 6-8 top, 9-11 middle, 12-14 bottom, each left, center, right. A TEXT is
    ''' placed at its insertion point for 0, 3 and 5, else at its alignment point; an MTEXT hangs
    ''' from its insertion point (top left).
    ''' </summary>
    Public Class CadText
        Inherits CadEntity

        Public Property TextString As String = ""
        Public Property Height As Double = 2.5
        Public Property Rotation As Double
        Public Property Alignment As Integer
        Public Property Constant As Boolean
        Public Property TextAlignmentPoint As Double() = {0, 0, 0}
        Private Shared ReadOnly BaselineAcross As Double() = {0, 0.5, 1, 0, 0.5, 0}

        ''' <summary>Across, per text height: 1 for Hangul and other wide letters, 0.6 otherwise.</summary>
        Private Function Width() As Double
            ' Width is estimated per character here rather than measured from the text style's
            ' font as in AutoCAD. Bounding boxes and derived insertion points of centred or
            ' right-aligned text are therefore approximate.
            Return TextString.Split({"\P"}, StringSplitOptions.None).Max(Function(line) line.Sum(Function(c) If(AscW(c) > &H2E7F, 1.0, 0.6))) * Height
        End Function

        ''' <summary>Where the text's left baseline (MTEXT: top left) starts, in the text's own axes from the alignment point.</summary>
        Private Function Corner() As Double()
            If ObjectName = "AcDbMText" OrElse {0, 3, 5}.Contains(Alignment) Then Return {0, 0}
            Dim across = If(Alignment < 6, BaselineAcross(Alignment), ((Alignment - 6) Mod 3) / 2)
            Dim up = If(Alignment = 4 OrElse (Alignment >= 9 AndAlso Alignment <= 11), -0.5, If(Alignment >= 6 AndAlso Alignment <= 8, -1, 0))
            Return {-across * Width(), up * Height}
        End Function

        Private Function Place(x As Double, y As Double) As Double()
            Dim at = TextAlignmentPoint
            Return {at(0) + x * Math.Cos(Rotation) - y * Math.Sin(Rotation), at(1) + x * Math.Sin(Rotation) + y * Math.Cos(Rotation), at(2)}
        End Function

        Public ReadOnly Property InsertionPoint As Double()
            Get
                Dim c = Corner()
                Return Place(c(0), c(1))
            End Get
        End Property

        Friend Overrides Function Outline() As List(Of Double())
            Dim c = Corner(), w = Width()
            ' In this stub, MTEXT height is the count of \P lines times the text height, with no
            ' line spacing and no word wrapping, unlike AutoCAD. The value is negative because the
            ' text hangs down from its corner.
            Dim lines = If(ObjectName = "AcDbMText", -TextString.Split({"\P"}, StringSplitOptions.None).Length, 1)
            Return New List(Of Double()) From {Place(c(0), c(1)), Place(c(0) + w, c(1)), Place(c(0), c(1) + lines * Height), Place(c(0) + w, c(1) + lines * Height)}
        End Function

        Friend Overrides Function Summary() As String
            Return TextString
        End Function
    End Class

    ''' <summary>LWPOLYLINE (X, Y pairs), 2D POLYLINE and 3D POLYLINE (X, Y, Z triples) with bulges.</summary>
    Public Class CadPolyline
        Inherits CadEntity

        Friend Points As New List(Of Double())
        Friend Bulges As New List(Of Double)
        Public Property Closed As Boolean
        Public Property Elevation As Double
        ''' <summary>A 2D polyline's fit: 0 simple, else curve- or spline-fit.</summary>
        Public Property Type As Integer

        Public ReadOnly Property Coordinates As Double()
            Get
                If ObjectName = "AcDbPolyline" Then Return Points.SelectMany(Function(p) {p(0), p(1)}).ToArray()
                Return Points.SelectMany(Function(p) {p(0), p(1), If(ObjectName = "AcDb2dPolyline", Elevation, p(2))}).ToArray()
            End Get
        End Property

        Public Function GetBulge(Index As Integer) As Double
            Return If(Index < Bulges.Count, Bulges(Index), 0)
        End Function

        ''' <summary>The vertices and, for each arc, its ends and the quadrant points that it passes.</summary>
        Friend Overrides Function Outline() As List(Of Double())
            Dim result As New List(Of Double())(Points)
            Dim segments = If(Closed, Points.Count, Points.Count - 1)
            For i = 0 To segments - 1
                Dim b = GetBulge(i)
                If b = 0 Then Continue For
                Dim p0 = Points(i), p1 = Points((i + 1) Mod Points.Count)
                Dim dx = p1(0) - p0(0), dy = p1(1) - p0(1)
                ' The centre lies off the chord's midpoint, to the left for a positive (counterclockwise) bulge.
                Dim k = (1 - b * b) / (4 * b)
                Dim cx = (p0(0) + p1(0)) / 2 - dy * k, cy = (p0(1) + p1(1)) / 2 + dx * k
                Dim radius = Math.Sqrt((p0(0) - cx) ^ 2 + (p0(1) - cy) ^ 2)
                Dim start = Math.Atan2(p0(1) - cy, p0(0) - cx), sweep = 4 * Math.Atan(b)
                For quadrant = 0 To 3
                    Dim angle = quadrant * Math.PI / 2
                    Dim turned = (Math.Sign(sweep) * (angle - start) Mod (2 * Math.PI) + 2 * Math.PI) Mod (2 * Math.PI)
                    If turned <= Math.Abs(sweep) Then result.Add({cx + radius * Math.Cos(angle), cy + radius * Math.Sin(angle)})
                Next
            Next
            Return result
        End Function

        Friend Overrides Function Summary() As String
            Return Points.Count & "점" & If(Closed, " 닫힘", "")
        End Function
    End Class

    Public Class CadLine
        Inherits CadEntity

        Public Property StartPoint As Double()
        Public Property EndPoint As Double()

        Friend Overrides Function Outline() As List(Of Double())
            Return New List(Of Double()) From {StartPoint, EndPoint}
        End Function

        Friend Overrides Function Summary() As String
            Return String.Join(",", StartPoint) & " → " & String.Join(",", EndPoint)
        End Function
    End Class

    ''' <summary>INSERT (and MINSERT, a grid of inserts) of a block definition.</summary>
    Public Class CadBlockReference
        Inherits CadEntity

        Friend Attributes As New List(Of CadText)
        Public Property Name As String
        Public Property InsertionPoint As Double() = {0, 0, 0}
        Public Property Rotation As Double
        Public Property XScaleFactor As Double = 1
        Public Property YScaleFactor As Double = 1
        Public Property Rows As Integer = 1
        Public Property Columns As Integer = 1
        Public Property RowSpacing As Double
        Public Property ColumnSpacing As Double

        Public ReadOnly Property HasAttributes As Boolean
            Get
                Return Attributes.Count > 0
            End Get
        End Property

        Public Function GetAttributes() As Object
            ' This stub returns every attribute, including those marked Constant. AutoCAD's
            ' GetAttributes leaves constant attributes out and returns them through
            ' GetConstantAttributes instead.
            Return Attributes.ToArray()
        End Function

        Friend Overrides Function Summary() As String
            Return Name
        End Function
    End Class

    ''' <summary>A TABLE hanging from its insertion point (top left) along its direction.</summary>
    Public Class CadTable
        Inherits CadEntity

        Friend Cells As New List(Of String())
        Friend ColumnWidths As New List(Of Double)
        Friend RowHeights As New List(Of Double)
        Friend TextHeight As Double = 2.5
        Public Property InsertionPoint As Double() = {0, 0, 0}
        Public Property Direction As Double() = {1, 0, 0}

        Public ReadOnly Property Rows As Integer
            Get
                Return RowHeights.Count
            End Get
        End Property

        Public ReadOnly Property Columns As Integer
            Get
                Return ColumnWidths.Count
            End Get
        End Property

        Public Function GetText(Row As Integer, Column As Integer) As String
            Return If(Row < Cells.Count AndAlso Column < Cells(Row).Length, If(Cells(Row)(Column), ""), "")
        End Function

        Public Function GetCellTextHeight(Row As Integer, Column As Integer) As Double
            ' Every cell reports the table's single text height in this stub, with Row and Column
            ' ignored, whereas AutoCAD returns each cell's own height.
            Return TextHeight
        End Function

        ''' <summary>The cell's four corners as X, Y, Z triples.</summary>
        Public Function GetCellExtents(Row As Integer, Column As Integer, OuterCell As Boolean) As Object
            Dim left = ColumnWidths.Take(Column).Sum(), top = -RowHeights.Take(Row).Sum()
            Dim length = Math.Sqrt(Direction(0) ^ 2 + Direction(1) ^ 2)
            Dim ux = Direction(0) / length, uy = Direction(1) / length
            Dim corners As New List(Of Double)
            For Each corner In {({left, top}), ({left + ColumnWidths(Column), top}), ({left, top - RowHeights(Row)}), ({left + ColumnWidths(Column), top - RowHeights(Row)})}
                corners.AddRange({InsertionPoint(0) + corner(0) * ux - corner(1) * uy, InsertionPoint(1) + corner(0) * uy + corner(1) * ux, InsertionPoint(2)})
            Next
            Return corners.ToArray()
        End Function

        Friend Overrides Function Summary() As String
            Return "표 " & Rows & "×" & Columns & " " & String.Join(" ", Cells.SelectMany(Function(r) r).Where(Function(t) Not String.IsNullOrEmpty(t)).Take(3))
        End Function
    End Class

    ''' <summary>
    ''' The drawing file: JSON with "entities" (model space), "blocks" (each with "name", "origin",
    ''' "xref", "entities") and "variables" (system variables such as CMDACTIVE). See the README.
    ''' </summary>
    Friend NotInheritable Class CadDrawingFile
        Private nextHandle As Integer = &H100

        Friend Shared Function Read(path As String, blocks As CadBlocks, variables As Dictionary(Of String, Object)) As CadBlock
            Dim root = JObject.Parse(File.ReadAllText(path))
            Dim reader As New CadDrawingFile()
            For Each variable As JProperty In If(root("variables"), New JObject())
                variables(variable.Name) = CType(variable.Value, JValue).Value
            Next
            For Each definition In If(root("blocks"), New JArray())
                Dim block = reader.Block(definition("entities"))
                block.Name = CStr(definition("name"))
                block.IsXRef = If(CType(definition("xref"), Boolean?), False)
                block.Origin = Point(definition("origin"))
                blocks.Definitions(block.Name) = block
            Next
            Dim model = reader.Block(root("entities"))
            model.Name = "*Model_Space"
            Return model
        End Function

        Private Function Block(entities As JToken) As CadBlock
            Dim result As New CadBlock()
            For Each item In If(entities, New JArray())
                result.Entities.Add(Entity(item))
            Next
            Return result
        End Function

        Private Shared Function Point(value As JToken) As Double()
            If value Is Nothing Then Return {0, 0, 0}
            Dim numbers = value.Select(Function(v) CDbl(v)).ToList()
            Return {numbers(0), numbers(1), If(numbers.Count > 2, numbers(2), 0)}
        End Function

        Private Shared Function Number(value As JToken, fallback As Double) As Double
            Return If(value Is Nothing, fallback, CDbl(value))
        End Function

        Private Shared Function Radians(value As JToken) As Double
            Return Number(value, 0) * Math.PI / 180
        End Function

        Private Function Entity(item As JToken) As CadEntity
            Dim type = CStr(item("type"))
            Dim result As CadEntity
            Select Case type
                Case "AcDbText", "AcDbMText", "AcDbAttribute", "AcDbAttributeDefinition"
                    result = New CadText With {.TextString = CStr(item("text")), .TextAlignmentPoint = Point(item("at")), .Height = Number(item("height"), 2.5),
                        .Rotation = Radians(item("rotation")), .Alignment = CInt(Number(item("alignment"), 0)), .Constant = If(CType(item("constant"), Boolean?), False)}
                Case "AcDbPolyline", "AcDb2dPolyline", "AcDb3dPolyline"
                    Dim polyline As New CadPolyline With {.Closed = If(CType(item("closed"), Boolean?), False), .Elevation = Number(item("elevation"), 0), .Type = CInt(Number(item("polytype"), 0))}
                    polyline.Points.AddRange(item("points").Select(Function(p) Point(p)))
                    polyline.Bulges.AddRange(If(item("bulges"), New JArray()).Select(Function(b) CDbl(b)))
                    result = polyline
                Case "AcDbLine"
                    result = New CadLine With {.StartPoint = Point(item("from")), .EndPoint = Point(item("to"))}
                Case "AcDbBlockReference", "AcDbMInsertBlock"
                    Dim reference As New CadBlockReference With {.Name = CStr(item("name")), .InsertionPoint = Point(item("at")), .Rotation = Radians(item("rotation")),
                        .XScaleFactor = Number(item("xscale"), 1), .YScaleFactor = Number(item("yscale"), 1), .Rows = CInt(Number(item("rows"), 1)),
                        .Columns = CInt(Number(item("columns"), 1)), .RowSpacing = Number(item("rowSpacing"), 0), .ColumnSpacing = Number(item("columnSpacing"), 0)}
                    For Each attribute In If(item("attributes"), New JArray())
                        reference.Attributes.Add(CType(Entity(attribute), CadText))
                    Next
                    result = reference
                Case "AcDbTable"
                    Dim table As New CadTable With {.InsertionPoint = Point(item("at")), .TextHeight = Number(item("height"), 2.5)}
                    If item("direction") IsNot Nothing Then table.Direction = Point(item("direction"))
                    table.ColumnWidths.AddRange(item("columnWidths").Select(Function(w) CDbl(w)))
                    table.RowHeights.AddRange(item("rowHeights").Select(Function(h) CDbl(h)))
                    table.Cells.AddRange(item("cells").Select(Function(r) r.Select(Function(c) CStr(c)).ToArray()))
                    result = table
                Case Else
                    result = New CadEntity()
            End Select
            result.ObjectName = type
            ' An entry without a handle gets a hexadecimal one counted from 100 on each read of
            ' the file. Such handles can change when the file is edited, unlike AutoCAD handles,
            ' which are saved with the drawing.
            result.Handle = If(CStr(item("handle")), Hex(nextHandle))
            nextHandle += 1
            result.Layer = If(CStr(item("layer")), "0")
            result.Visible = If(CType(item("visible"), Boolean?), True)
            If item("normal") IsNot Nothing Then result.Normal = Point(item("normal"))
            Return result
        End Function
    End Class

End Namespace
