' Shows a small progress window and mirrors its message into Excel's status bar while a CAD
' quantity table is imported, and collects positioned text from the selected CAD entities.
' CadQuantityProgress captures the status bar text when it is constructed and restores it on Hide
' or Dispose. CadQuantityEntityReader.Read scans each selected entity recursively. Through nested
' block references it carries an accumulated affine transform, so text, attributes and table cells
' come out in the outer drawing's coordinates with scaled heights. Unsupported orientations throw,
' and external references add a warning item instead.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Friend NotInheritable Class CadQuantityProgress
    Implements IDisposable

    Private ReadOnly app As Excel.Application
    ''' <summary>
    ''' Kept as Object and captured at construction so Hide and Dispose can put back whatever Excel
    ''' showed before, including its default False value.
    ''' </summary>
    Private ReadOnly previousStatus As Object
    Private ReadOnly window As Form
    Private ReadOnly message As Label
    Private disposed As Boolean

    Friend Sub New(excelApp As Excel.Application)
        app = excelApp
        previousStatus = app.StatusBar
        ' ControlBox is off, so the user cannot close the window; only Hide or Dispose removes it.
        window = New Form() With {
            .Text = "CAD 수량표 가져오기",
            .Width = 480,
            .Height = 155,
            .StartPosition = FormStartPosition.CenterScreen,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .ControlBox = False,
            .ShowInTaskbar = False,
            .AutoScaleMode = AutoScaleMode.Dpi,
            .Font = New Font("맑은 고딕", 10.0F)
        }

        message = New Label() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(18),
            .AutoEllipsis = True
        }

        Dim indicator As New ProgressBar() With {
            .Dock = DockStyle.Bottom,
            .Height = 12,
            .Style = ProgressBarStyle.Marquee,
            .MarqueeAnimationSpeed = 25
        }

        window.Controls.Add(message)
        window.Controls.Add(indicator)
    End Sub

    ''' <summary>
    ''' The window is shown lazily on the first report. Refresh repaints at once, so the text
    ''' appears even while the caller keeps the thread busy.
    ''' </summary>
    Friend Sub Report(text As String)
        message.Text = text
        app.StatusBar = "CAD 수량표 가져오기 · " & text
        If Not window.Visible Then window.Show()
        window.Refresh()
    End Sub

    ''' <summary>
    ''' The form is only hidden, not released, so a later Report shows it again.
    ''' </summary>
    Friend Sub Hide()
        window.Hide()
        app.StatusBar = previousStatus
    End Sub

    ''' <summary>
    ''' The method is idempotent. A COMException from restoring the status bar is swallowed so
    ''' teardown still completes if Excel refuses the call.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If disposed Then Return
        disposed = True
        window.Dispose()
        Try
            app.StatusBar = previousStatus
        Catch ex As COMException
        End Try
    End Sub
End Class

Friend NotInheritable Class CadQuantityEntityReader

    ''' <summary>
    ''' Progress receives (done, total) at the start, every 20 entities and at the end; for example,
    ''' 45 entities report 0, 20, 40 and 45. Each origin path starts with the drawing's full name.
    ''' </summary>
    Friend Shared Function Read(doc As Object, selection As Object, Optional progress As Action(Of Integer, Integer) = Nothing) As List(Of CadQuantityTable.TextItem)
        Dim result As New List(Of CadQuantityTable.TextItem)()
        Dim total = CInt(selection.Count)
        If progress IsNot Nothing Then progress(0, total)
        For index = 0 To total - 1
            Scan(doc, selection.Item(index), Transform.Identity(), result, 0, CStr(doc.FullName), False)
            If progress IsNot Nothing AndAlso ((index + 1) Mod 20 = 0 OrElse index + 1 = total) Then progress(index + 1, total)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Blank text is dropped. The point is mapped through t, and the height is scaled by the length
    ''' of the transformed Y axis (B, D). For example, a block with Y scale 2 and no rotation gives
    ''' B=0, D=2, so a height of 2.5 becomes 5.
    ''' </summary>
    Private Shared Sub Add(result As List(Of CadQuantityTable.TextItem), value As String, x As Double, y As Double, height As Double, t As Transform, source As String)
        If String.IsNullOrWhiteSpace(value) Then Return
        result.Add(New CadQuantityTable.TextItem(value, t.A * x + t.B * y + t.X, t.C * x + t.D * y + t.Y, height * Math.Sqrt(t.B * t.B + t.D * t.D)) With {.Origin = source})
    End Sub

    ''' <summary>
    ''' Affine map from (x, y) to (A*x + B*y + X, C*x + D*y + Y).
    ''' </summary>
    Friend Structure Transform
        Friend A, B, C, D, X, Y As Double
        Friend Shared Function Identity() As Transform
            Return New Transform() With {.A = 1, .D = 1}
        End Function

        ''' <summary>
        ''' The result applies t first and then this transform, so outer.Compose(placement) maps
        ''' block-local points to outer coordinates.
        ''' </summary>
        Friend Function Compose(t As Transform) As Transform
            Return New Transform() With {
                .A = A * t.A + B * t.C,
                .B = A * t.B + B * t.D,
                .C = C * t.A + D * t.C,
                .D = C * t.B + D * t.D,
                .X = A * t.X + B * t.Y + X,
                .Y = C * t.X + D * t.Y + Y
            }
        End Function
    End Structure

    Private Shared Sub Scan(doc As Object, e As Object, t As Transform, result As List(Of CadQuantityTable.TextItem), depth As Integer, path As String, inBlock As Boolean)
        ' Limits recursion through self-nested or very deep block definitions.
        If depth > 32 Then Throw New InvalidOperationException("중첩 블록이 너무 깊습니다: " & path)
        Dim objectName = CStr(e.ObjectName)
        ' The origin is the parent path plus the entity handle. Block instances later extend it
        ' with [row,column] and table cells with (row,column).
        Dim origin = path & "/" & CStr(e.Handle)

        Select Case objectName
            Case "AcDbBlockReference", "AcDbMInsertBlock"
                Dim definition = doc.Blocks.Item(CStr(e.Name))
                ' An external reference is not scanned; a warning item at (0,0) with height 1 is
                ' recorded instead.
                If definition.IsXRef Then
                    result.Add(New CadQuantityTable.TextItem("WSQ_WARNING:외부참조 제외: " & CStr(e.Name) & " (외부참조 내부 수량표는 해당 원본 도면에서 가져오세요.)", 0, 0, 1) With {.Origin = origin})
                    Return
                End If
                Dim n = CadRunningConnection.PointValues(e.Normal)
                ' The insert normal must be (0,0,1) within the tolerance.
                If Math.Abs(n(0)) + Math.Abs(n(1)) + Math.Abs(n(2) - 1) > 0.000001 Then Throw New InvalidOperationException("XY 평면 블록만 지원합니다: " & origin)
                Dim base = CadRunningConnection.PointValues(definition.Origin)
                Dim insert = CadRunningConnection.PointValues(e.InsertionPoint)
                Dim r = CDbl(e.Rotation)
                Dim sx = CDbl(e.XScaleFactor), sy = CDbl(e.YScaleFactor)
                ' Columns of the rotation matrix scaled per axis. At 90° with unit scales, ca=0,
                ' cb=-1, sa=1, sb=0, so local (1,0) maps to (0,1).
                Dim ca = Math.Cos(r) * sx, cb = -Math.Sin(r) * sy
                Dim sa = Math.Sin(r) * sx, sb = Math.Cos(r) * sy
                Dim rows = 1, columns = 1, rowSpacing = 0.0, columnSpacing = 0.0
                If objectName = "AcDbMInsertBlock" Then
                    rows = CInt(e.Rows)
                    columns = CInt(e.Columns)
                    rowSpacing = CDbl(e.RowSpacing)
                    columnSpacing = CDbl(e.ColumnSpacing)
                End If
                Dim rowIndex, columnIndex As Integer
                For rowIndex = 0 To rows - 1
                    For columnIndex = 0 To columns - 1
                        ' The translation moves the definition's base point onto the insertion
                        ' point. It then steps by column and row spacing along the rotated axes,
                        ' unscaled by sx or sy. For example, at r=0 with base (0,0), insert (10,5)
                        ' and column spacing 4, column 2 lands at X=18.
                        Dim placement As New Transform() With {
                            .A = ca, .B = cb, .C = sa, .D = sb,
                            .X = insert(0) - ca * base(0) - cb * base(1) + Math.Cos(r) * columnIndex * columnSpacing - Math.Sin(r) * rowIndex * rowSpacing,
                            .Y = insert(1) - sa * base(0) - sb * base(1) + Math.Sin(r) * columnIndex * columnSpacing + Math.Cos(r) * rowIndex * rowSpacing
                        }
                        Dim itemIndex As Integer
                        For itemIndex = 0 To CInt(definition.Count) - 1
                            ' Contents of the definition are flagged inBlock and read with the
                            ' parent transform composed with this instance's placement.
                            Scan(doc, definition.Item(itemIndex), t.Compose(placement), result, depth + 1, origin & "[" & rowIndex & "," & columnIndex & "]", True)
                        Next
                    Next
                Next
                If CBool(e.HasAttributes) Then
                    Dim attribute As Object
                    ' Attribute references are read with the outer transform t, not the placement,
                    ' and are not flagged inBlock.
                    For Each attribute In e.GetAttributes()
                        Scan(doc, attribute, t, result, depth + 1, origin, False)
                    Next
                End If

            Case "AcDbText", "AcDbMText", "AcDbAttribute", "AcDbAttributeDefinition"
                ' AndAlso binds tighter than OrElse. This skips non-constant attribute definitions
                ' inside blocks, and any invisible text wherever it is.
                If objectName = "AcDbAttributeDefinition" AndAlso inBlock AndAlso Not CBool(e.Constant) OrElse Not CBool(e.Visible) Then Return
                Dim rotation = CDbl(e.Rotation)
                Dim n = CadRunningConnection.PointValues(e.Normal)
                ' (xa, xc) is the text baseline after the transform. It must point right and be
                ' horizontal, the transform must not mirror, and the normal must be +Z. Text
                ' rotated 90° inside a block inserted at -90° gives xa=1, xc=0 and passes.
                Dim xa = t.A * Math.Cos(rotation) + t.B * Math.Sin(rotation)
                Dim xc = t.C * Math.Cos(rotation) + t.D * Math.Sin(rotation)
                If xa <= 0 OrElse Math.Abs(xc) > Math.Max(1, Math.Abs(xa)) * 0.000001 OrElse t.A * t.D - t.B * t.C <= 0 OrElse Math.Abs(n(0)) + Math.Abs(n(1)) + Math.Abs(n(2) - 1) > 0.000001 Then Throw New InvalidOperationException("회전·반전 표는 수평 방향으로 맞춰 주세요: " & origin)
                Dim lower As Object = Nothing, upper As Object = Nothing
                ' The bounding-box centre is the position and its extent across the text is the
                ' text height: the vertical one, or the horizontal one for a quarter-turned text.
                CadRunningConnection.GetBoundingBox(e, lower, upper)
                ' The box is in the entity's own coordinates, block-local inside a block; Add maps
                ' its centre through t.
                Dim min = CadRunningConnection.PointValues(lower)
                Dim max = CadRunningConnection.PointValues(upper)
                Add(result, CStr(e.TextString), (min(0) + max(0)) / 2, (min(1) + max(1)) / 2, If(Math.Abs(Math.Sin(rotation)) > Math.Abs(Math.Cos(rotation)), max(0) - min(0), max(1) - min(1)), t, origin)

            Case "AcDbTable"
                Dim direction = CadRunningConnection.PointValues(e.Direction)
                ' The table must face +X in the XY plane, and the accumulated transform must have
                ' no rotation or shear and positive scales.
                If Math.Abs(Math.Atan2(direction(1), direction(0))) > 0.000001 OrElse Math.Abs(t.B) + Math.Abs(t.C) > 0.000001 OrElse t.A <= 0 OrElse t.D <= 0 OrElse Math.Abs(direction(2)) > 0.000001 Then Throw New InvalidOperationException("CAD TABLE은 수평 XY 방향만 지원합니다: " & origin)
                For row As Integer = 0 To CInt(e.Rows) - 1
                    For column As Integer = 0 To CInt(e.Columns) - 1
                        Dim value = CStr(e.GetText(row, column))
                        If String.IsNullOrWhiteSpace(value) Then Continue For
                        ' Extents arrive as a flat array of x, y, z triples, and every z must
                        ' equal the first one.
                        Dim raw As Array = CType(e.GetCellExtents(row, column, True), Array)
                        Dim x As New List(Of Double), y As New List(Of Double), a As Integer
                        For a = raw.GetLowerBound(0) To raw.GetUpperBound(0) Step 3
                            If Math.Abs(CDbl(raw.GetValue(a + 2)) - CDbl(raw.GetValue(raw.GetLowerBound(0) + 2))) > 0.000001 Then Throw New InvalidOperationException("CAD TABLE은 XY 평면만 지원합니다.")
                            x.Add(CDbl(raw.GetValue(a))) : y.Add(CDbl(raw.GetValue(a + 1)))
                        Next
                        ' The table's own cell text height is used, which Add scales by the
                        ' transform.
                        Dim height = CDbl(e.GetCellTextHeight(row, column))
                        Add(result, value, (x.Min() + x.Max()) / 2, (y.Min() + y.Max()) / 2, height, t, origin & "(" & row & "," & column & ")")
                    Next
                Next
        End Select
    End Sub
End Class
