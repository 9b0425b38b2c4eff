' Builds a land-lot survey workbook in Excel from CAD geometry, either by attaching over COM to a
' running CAD program or by loading an exported exchange file. In the live path, Run has the user
' pick a closed boundary, an optional centre line and divider lines. It then walks model space and
' nested blocks, filling the shared parcels, labels and warnings lists, and hands off to
' FinishReport. The exchange path fills the same lists from the file and also ends in
' FinishReport. FinishReport collects layer and region settings, computes included areas and zone
' assignment, and WriteWorkbook saves a new workbook with list, review, info and optional zone
' sheets, optionally matched against an existing register. Per-run state lives in instance fields,
' so Run clears it first, and a shared flag stops a second run from overlapping a running one.
Imports System.Drawing
Imports System.IO
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Text.RegularExpressions

''' <summary>
''' One instance is bound to one Excel application; Run can be called again on the same instance
''' because it resets every per-run list and flag before starting.
''' </summary>
Friend NotInheritable Class CadLandLotWorkflow
    ''' <summary>
    ''' Shared across all instances and held for the whole of Run. The many DoEvents calls pump
    ''' Excel's messages, so without this flag a second ribbon click could start a nested run that
    ''' clears the lists the first run is still using.
    ''' </summary>
    Private Shared running As Boolean

    ''' <summary>
    ''' Used both to hand focus to the CAD window for interactive picks and to bring Excel back in
    ''' front before its dialogs are shown.
    ''' </summary>
    <DllImport("user32.dll")> Private Shared Function SetForegroundWindow(window As IntPtr) As Boolean : End Function
    <DllImport("user32.dll")> Private Shared Function GetForegroundWindow() As IntPtr : End Function
    <DllImport("user32.dll")> Private Shared Function ShowWindowAsync(window As IntPtr, command As Integer) As Boolean : End Function

    ''' <summary>
    ''' Filled either by Scan or by RunExchange; FinishReport later filters these by the chosen
    ''' parcel layer.
    ''' </summary>
    Private ReadOnly parcels As New List(Of CadLandLotGeometry.Feature)()
    Private ReadOnly labels As New List(Of CadLandLotGeometry.Label)()
    ''' <summary>
    ''' Every warning collected here ends up as its own row on the info sheet of the saved workbook.
    ''' </summary>
    Private ReadOnly warnings As New List(Of String)()
    Private ReadOnly excelApp As Excel.Application
    Private cadApp As Object
    Private document As Object
    ''' <summary>
    ''' Envelope of the picked boundary; Scan uses it to skip polylines whose bounding box cannot
    ''' touch the boundary. Only the live CAD path sets it, and only that path calls Scan.
    ''' </summary>
    Private searchEnvelope As NetTopologySuite.Geometries.Envelope
    ''' <summary>
    ''' Text of the step in progress, shown in the generic error message in Run, so it is updated
    ''' before each step that can throw.
    ''' </summary>
    Private workflowStage As String = "CAD 연결"
    ''' <summary>
    ''' Once set, the bounding-box prefilter in Scan is skipped for the rest of the scan and every
    ''' polyline is read in full.
    ''' </summary>
    Private boundsUnavailable As Boolean
    ''' <summary>
    ''' Counts objects across all recursion levels of Scan, so nested block contents add to the same
    ''' total used for progress and stage text.
    ''' </summary>
    Private scannedCount As Integer
    ''' <summary>
    ''' Nothing means single-boundary mode: no zone assignment, the group-name field stays editable
    ''' and no zone sheet is written.
    ''' </summary>
    Private zones As List(Of CadLandLotZoning.Zone)
    ''' <summary>
    ''' Written verbatim to the info sheet; SelectZones or RunExchange replace the default with the
    ''' actual centre line, divider or file details.
    ''' </summary>
    Private zoningDescription As String = "단일 경계"

    Friend Sub New(app As Excel.Application)
        excelApp = app
    End Sub

    ''' <summary>
    ''' Runs the whole interactive workflow: choose input mode, attach to CAD, pick boundary, build
    ''' zones, scan the drawing, then produce the report. Cancelling any dialog or pick returns
    ''' quietly; failures are caught here and shown with the current stage.
    ''' </summary>
    Friend Sub Run()
        If running Then Return
        running = True
        Try
            ' Clearing must happen before anything else because both the live and exchange paths
            ' append to these lists.
            parcels.Clear()
            labels.Clear()
            warnings.Clear()
            boundsUnavailable = False
            workflowStage = "CAD 연결"
            zones = Nothing
            zoningDescription = "단일 경계"
            scannedCount = 0
            ' The mode form maps its buttons to Yes for live CAD, No for the exchange file and
            ' Cancel for abort; closing the window also yields Cancel.
            Dim inputMode As DialogResult = SelectInputMode()
            If inputMode = DialogResult.Cancel Then Return
            If inputMode = DialogResult.No Then RunExchange() : Return
            TraceStep("attach-running-cad")
            ' Returns Nothing when the user cancels the chooser, and throws when no running CAD is
            ' found.
            Dim selectedCad As CadRunningConnection = ChooseRunningCad()
            If selectedCad Is Nothing Then Return
            cadApp = selectedCad.Application
            document = selectedCad.Document
            Dim drawing As String = selectedCad.Drawing
            TraceStep("active-document " & selectedCad.Product & " " & drawing)
            ' Gives the user a last chance to abort before focus jumps to the CAD window.
            If MessageBox.Show(New WindowOwner(New IntPtr(excelApp.Hwnd)), "현재 활성 도면으로 작성합니다." & vbCrLf _
                & selectedCad.Product & vbCrLf & drawing & vbCrLf & vbCrLf _
                & "확인을 누르면 CAD로 전환합니다. 구역선(폐합 폴리선) 하나를 클릭한 뒤 Enter를 누르세요." & vbCrLf _
                & "취소는 CAD의 Esc 키입니다.", "CAD 지번조서",
                MessageBoxButtons.OKCancel, MessageBoxIcon.Information) <> DialogResult.OK Then Return

            TraceStep("activate-document")
            ' The document is activated and its window brought to the front before GetEntity,
            ' because the pick prompt runs inside CAD and needs that window active.
            document.Activate()
            TraceStep("foreground-cad")
            ForegroundCad()
            Dim selectedBoundary As Object = Nothing
            Dim selectedBoundaryPoint As Object = Nothing
            Dim selectWatch As Stopwatch = Stopwatch.StartNew()
            ' A COM failure here is rethrown with its hex code so the user can tell an Esc cancel
            ' apart from a call that failed before the prompt appeared.
            Try
                TraceStep("getentity-start")
                CadRunningConnection.GetEntity(
                    document, selectedBoundary, selectedBoundaryPoint, vbLf & "[TelraVik] 구역선(폐합 폴리선) 선택: ")
                TraceStep("getentity-done")
            Catch cadError As COMException
                TraceStep("getentity-failed " & cadError.HResult.ToString("X8") & " elapsed-ms=" & selectWatch.ElapsedMilliseconds.ToString() & " " & cadError.Message)
                Throw New InvalidOperationException(
                    "CAD 경계 선택 요청이 실패했습니다. (오류 0x" & cadError.HResult.ToString("X8") & ")" & vbCrLf _
                    & cadError.Message & vbCrLf _
                    & "선택 대기 중 Esc를 눌렀다면 취소한 것입니다. 선택 화면이 나오기 전에 이 메시지가 뜨면 표시된 오류 코드를 알려주세요.", cadError)
            End Try
            ' No entity picked ends the run without a message.
            If selectedBoundary Is Nothing Then Return
            workflowStage = "하천구역 경계 형상 읽기"
            ' An identity transform is used because the picked entity is read in the drawing's own
            ' coordinates; only Scan composes block transforms.
            Dim boundary As NetTopologySuite.Geometries.Polygon = ReadPolygon(
                selectedBoundary, CadLandLotGeometry.Transform.Identity())
            searchEnvelope = boundary.EnvelopeInternal
            ' The handle is kept so FinishReport can drop the boundary polyline itself from the
            ' parcel list if it sits on the parcel layer.
            Dim boundaryId As String = CStr(selectedBoundary.Handle)
            Dim boundaryLayer As String = CStr(selectedBoundary.Layer)
            SetForegroundWindow(New IntPtr(excelApp.Hwnd))
            workflowStage = "중심선·구분선 선택 및 구역 생성"
            zones = SelectZones(boundary, drawing, boundaryId, boundaryLayer)
            excelApp.StatusBar = "CAD 필지 및 지번을 읽는 중입니다..."
            workflowStage = "CAD 필지·지번 읽기"
            ' Scan starts at model space with an empty object path, no inherited layer, an empty
            ' block-cycle stack and depth 0; block names are compared case-insensitively.
            Scan(document.ModelSpace, CadLandLotGeometry.Transform.Identity(), "", "",
                 New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), 0)
            FinishReport(boundary, drawing, boundaryId, boundaryLayer)
        Catch ex As OperationCanceledException
            MessageBox.Show(New WindowOwner(New IntPtr(excelApp.Hwnd)), ex.Message, "CAD 지번조서",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            TraceStep("error " & ex.ToString())
            MessageBox.Show(New WindowOwner(New IntPtr(excelApp.Hwnd)),
                "CAD 지번조서를 완료하지 못했습니다." & vbCrLf & "단계: " & workflowStage & vbCrLf & ex.Message, "TelraVik",
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            excelApp.StatusBar = False
            running = False
        End Try
    End Sub


    ''' <summary>
    ''' Shared ending for both input paths: checks that parcels and labels exist, shows the settings
    ''' dialog, computes areas, asks for a new file name and writes the workbook. Returning early at
    ''' any dialog writes nothing.
    ''' </summary>
    Private Sub FinishReport(boundary As NetTopologySuite.Geometries.Polygon, drawing As String,
                             boundaryId As String, boundaryLayer As String)
        ' Defaults the save folder to the drawing's folder when the drawing name is a full path,
        ' otherwise to the user's documents; a rooted path whose folder is gone also falls back to
        ' documents.
        Dim defaultFolder As String = If(
            Path.IsPathRooted(drawing), Path.GetDirectoryName(drawing),
            Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        If Not Directory.Exists(defaultFolder) Then defaultFolder =
            Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        ' Distinct layer names, sorted, become the dialog's choices. Both lists must be non-empty
        ' because the dialog selects index 0 or later in each combo box.
        Dim availableCodes() As String = parcels.Select(Function(p) p.Layer).Distinct() _
            .OrderBy(Function(s) s).ToArray()
        Dim labelLayers() As String = labels.Select(Function(t) t.Layer).Distinct() _
            .OrderBy(Function(s) s).ToArray()
        If availableCodes.Length = 0 OrElse labelLayers.Length = 0 Then
            Throw New InvalidOperationException(
                "필지 폴리선 또는 '123-4 답' 형식의 지번 문자를 찾지 못했습니다. " &
                "외부참조가 로드되었는지 확인하세요.")
        End If
        SetForegroundWindow(New IntPtr(excelApp.Hwnd))
        workflowStage = "필지·지번 레이어 설정"
        Using settings As New SettingsDialog(availableCodes, labelLayers, boundaryLayer, zones IsNot Nothing)
            If settings.ShowDialog(New WindowOwner(New IntPtr(excelApp.Hwnd))) <> DialogResult.OK Then Return
            ' Id is the object path, so only a top-level entity with the boundary's handle is
            ' excluded; the same handle nested inside a block has a longer path and stays in the
            ' list.
            Dim selectedParcels As List(Of CadLandLotGeometry.Feature) = parcels.Where(
                Function(p) p.Layer = settings.ParcelLayer AndAlso p.Id <> boundaryId).ToList()
            Dim selectedLabels As List(Of CadLandLotGeometry.Label) =
                labels.Where(Function(t) t.Layer = settings.TextLayer).ToList()
            excelApp.StatusBar = "선택 경계와 필지의 교차면적을 계산하는 중입니다..."
            workflowStage = "필지 편입면적 계산"
            ' Areas are computed in drawing units and scaled by metres per unit, e.g. 0.001 for
            ' millimetre drawings.
            Dim results As List(Of CadLandLotGeometry.Result) =
                    CadLandLotGeometry.Calculate(boundary, selectedParcels, selectedLabels,
                                                 settings.MetresPerUnit)
            workflowStage = "필지별 좌우 구역 배정"
            ' Zone assignment only runs when zones were built; otherwise results keep whatever
            ' zone name Calculate gives them.
            If zones IsNot Nothing Then CadLandLotZoning.Assign(results, zones, settings.MetresPerUnit)
            ' Checked after zoning so a run with no overlapping parcels is reported before any
            ' file dialog appears.
            If results.Count = 0 Then
                Throw New InvalidOperationException("겹치는 필지가 없습니다. 필지 레이어, 외부참조 위치와 선택 경계를 확인하세요.")
            End If
            Dim target As String
            ' The suggested name is the drawing's base name, a fixed suffix and a yyyyMMdd_HHmmss
            ' timestamp, so repeated runs normally get distinct names.
            Using saver As New SaveFileDialog() With {
                    .Title = "새 CAD 지번조서 저장",
                    .Filter = "Excel 통합문서 (*.xlsx)|*.xlsx",
                    .FileName = Path.GetFileNameWithoutExtension(drawing) _
                        & "_CAD지번조서_" & Date.Now.ToString("yyyyMMdd_HHmmss") & ".xlsx",
                    .InitialDirectory = defaultFolder,
                    .AddExtension = True, .OverwritePrompt = True
                }
                If saver.ShowDialog(New WindowOwner(New IntPtr(excelApp.Hwnd))) <> DialogResult.OK Then Return
                target = saver.FileName
            End Using
            ' OverwritePrompt lets the user confirm replacing a file, but this check then refuses
            ' it, so an existing file is never overwritten.
            If File.Exists(target) Then Throw New InvalidOperationException("원본 보호를 위해 새 파일 이름으로 저장하세요. " _
                & "기존 파일은 덮어쓰지 않습니다.")
            workflowStage = "Excel 조서 작성·저장"
            WriteWorkbook(results, settings, drawing, boundaryId, boundaryLayer, target)
        End Using
    End Sub


    ''' <summary>
    ''' Shows a small modal chooser and returns its dialog result directly: Yes for live CAD, No for
    ''' an exchange file, Cancel otherwise.
    ''' </summary>
    Private Function SelectInputMode() As DialogResult
        Using modeForm As New Form() With {.Text = "CAD 지번조서 — 입력 선택",
                .Width = 640, .Height = 310, .StartPosition = FormStartPosition.CenterScreen,
                .MinimizeBox = False, .MaximizeBox = False}
            Dim layout As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill, .Padding = New Padding(16),
                .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
            layout.Controls.Add(New Label() With {
                .Text = "사용할 CAD에 도면을 먼저 열어 놓고 아래 방식을 선택하세요.", .Width = 580, .Height = 30})
            Dim directButton As New Button() With {
                .Text = "AutoCAD / CADian 2023 — 열린 도면 직접 연결",
                .Width = 580, .Height = 38, .DialogResult = DialogResult.Yes}
            Dim cancelButton As New Button() With {.Text = "취소", .DialogResult = DialogResult.Cancel}
            layout.Controls.Add(directButton)
            layout.Controls.Add(New Label() With {
                .Text = "AutoCAD LT는 WaterLisp에서 WSLAND 명령을 실행하세요.", .Width = 580, .Height = 55})
            layout.Controls.Add(New Button() With {
                .Text = "WSLAND 전송 파일(*.wsland) 불러오기",
                .Width = 580, .Height = 38, .DialogResult = DialogResult.No})
            layout.Controls.Add(cancelButton)
            modeForm.Controls.Add(layout)
            ' Setting CancelButton makes Esc return Cancel as well.
            modeForm.CancelButton = cancelButton
            Return modeForm.ShowDialog(New WindowOwner(New IntPtr(excelApp.Hwnd)))
        End Using
    End Function


    ''' <summary>
    ''' Loads a previously exported exchange file instead of talking to CAD, confirms its counts
    ''' with the user, copies its parcels, labels, warnings and zones into the shared state, and
    ''' continues with FinishReport.
    ''' </summary>
    Private Sub RunExchange()
        Dim exchangePath As String
        Using opener As New OpenFileDialog() With {.Title = "WaterLisp WSLAND 명령으로 저장한 결과 파일 선택",
                .Filter = "TelraVik CAD 전송 (*.wsland)|*.wsland", .CheckFileExists = True}
            If opener.ShowDialog(New WindowOwner(New IntPtr(excelApp.Hwnd))) <> DialogResult.OK Then Return
            exchangePath = opener.FileName
        End Using
        excelApp.StatusBar = "CAD 전송 파일을 읽고 구역을 분할하는 중입니다..."
        workflowStage = "WSLAND 파일 읽기"
        TraceStep("exchange-read-start " & exchangePath)
        ' The progress callback updates both the stage text and the status bar, and pumps messages
        ' so Excel stays responsive during a long read.
        Dim package As CadLandLotExchange = CadLandLotExchange.Read(
            exchangePath,
            Sub(message)
                workflowStage = message
                excelApp.StatusBar = message
                Application.DoEvents()
            End Sub)
        workflowStage = "전송 도면 확인"
        TraceStep("exchange-read-done parcels=" & package.Parcels.Count.ToString() _
            & " labels=" & package.Labels.Count.ToString())
        SetForegroundWindow(New IntPtr(excelApp.Hwnd))
        ' A file with no zones is reported as one zone, matching single-boundary mode.
        If MessageBox.Show(New WindowOwner(New IntPtr(excelApp.Hwnd)),
            "전송 파일의 도면:" & vbCrLf & package.Drawing & vbCrLf _
            & "필지 " & package.Parcels.Count.ToString() _
            & "개 / 지번 " & package.Labels.Count.ToString() _
            & "개 / 구역 " & If(package.Zones Is Nothing, 1, package.Zones.Count).ToString() & "개" & vbCrLf & vbCrLf _
            & "이 자료로 조서를 작성합니다. 추출 후 도면을 수정했다면 다시 추출하세요.",
            "전송 도면 확인", MessageBoxButtons.OKCancel) <> DialogResult.OK Then Return
        ' AddRange appends to lists that Run has already cleared, so earlier runs do not leak into
        ' this one.
        parcels.AddRange(package.Parcels)
        labels.AddRange(package.Labels)
        warnings.AddRange(package.Warnings)
        zones = package.Zones
        ' Records whether section numbers run from downstream or upstream according to the file's
        ' flag, followed by the file path.
        zoningDescription = If(zones Is Nothing, "LISP 전송 / 단일 경계",
            "LISP 전송 / 하류 기준 좌우·" & If(package.ReverseNumbers, "하류", "상류") & "부터 구간번호") & " / " & exchangePath
        FinishReport(package.Boundary, package.Drawing, package.BoundaryId, package.BoundaryLayer)
    End Sub

    ''' <summary>
    ''' Asks the user in CAD for a centre line, an upstream end point and any number of divider
    ''' lines, then builds left and right zones from them. Returns Nothing when no centre line is
    ''' picked. Only COM failures are caught here; geometry errors from ReadOpenLine propagate to
    ''' Run.
    ''' </summary>
    Private Function SelectZones(
        boundary As NetTopologySuite.Geometries.Polygon,
        drawing As String, boundaryId As String,
        boundaryLayer As String) As List(Of CadLandLotZoning.Zone)
        ' This local stage name is used only in the COM error message and log, separate from
        ' workflowStage.
        Dim stage As String = "중심선 선택"
        Try
            TraceStep("zones-stage " & stage)
            Dim centerObject As Object = Nothing
            Dim centerPoint As Object = Nothing
            ForegroundCad()
            CadRunningConnection.GetEntity(document, centerObject, centerPoint,
                vbLf & "[TelraVik] 좌우 구분 중심선 선택 (열린 2D 폴리선): ")
            ' No centre line picked leaves the area as one zone.
            If centerObject Is Nothing Then Return Nothing

            stage = "중심선 형상 읽기"
            TraceStep("zones-stage " & stage)
            Dim centerLine As NetTopologySuite.Geometries.LineString = ReadOpenLine(centerObject)

            stage = "상류 쪽 끝 지정"
            TraceStep("zones-stage " & stage)
            ' Only X and Y of the clicked point are used.
            Dim upstreamPointValues() As Double = Values(CadRunningConnection.GetPoint(
                document, vbLf & "[TelraVik] 중심선의 상류 쪽 끝 부근을 클릭: ", centerObject))
            Dim upstreamPoint As New NetTopologySuite.Geometries.Coordinate(
                upstreamPointValues(0), upstreamPointValues(1))
            ' Orients the centre line so that it starts at the upstream end. Example: if the click
            ' is 3 units from the end point and 40 from the start point, the line is reversed.
            If upstreamPoint.Distance(centerLine.StartPoint.Coordinate) >
                    upstreamPoint.Distance(centerLine.EndPoint.Coordinate) _
                Then centerLine = CType(centerLine.Reverse(), NetTopologySuite.Geometries.LineString)

            ' Excel is brought forward to show the instruction box, then CAD is made foreground
            ' again for the on-screen selection.
            SetForegroundWindow(New IntPtr(excelApp.Hwnd)) : MessageBox.Show(New WindowOwner(New IntPtr(excelApp.Hwnd)), "CAD에서 구간 구분선을 모두 선택하고 Enter를 누르세요." & vbCrLf _
                & "구분선은 중심선을 한 번 가로질러 양쪽 경계까지 연결해야 합니다." & vbCrLf _
                & "구분선 없이 좌1·우1만 만들려면 아무것도 선택하지 않고 Enter를 누르세요.",
                "구분선 선택") : ForegroundCad()
            stage = "구분선 선택"
            TraceStep("zones-stage " & stage)
            Dim zoneSet As Object = Nothing
            Dim dividers As New List(Of NetTopologySuite.Geometries.LineString)()
            Dim dividerInfo As New List(Of String)()
            Try
                ' A random 12-character suffix keeps the selection set name from colliding with
                ' sets already in the drawing.
                zoneSet = document.SelectionSets.Add("WSZONE_" & Guid.NewGuid().ToString("N").Substring(0, 12))
                zoneSet.SelectOnScreen()
                ' Each selected object must be a LINE or open 2D polyline; any other object makes
                ' ReadOpenLine throw an ArgumentException, which ends the whole run.
                For Each divider As Object In zoneSet
                    stage = "구분선 형상 읽기"
                    dividers.Add(ReadOpenLine(divider))
                    dividerInfo.Add("구분선 " & (dividers.Count).ToString() & ": Handle=" & CStr(divider.Handle) _
                        & "; Layer=" & CStr(divider.Layer))
                Next
            Finally
                If zoneSet IsNot Nothing Then zoneSet.Delete()
            End Try

            ' Coordinates use the round-trip "R" format with invariant culture, so the recorded
            ' upstream point is exact and independent of the user's locale.
            zoningDescription = "중심선 " & CStr(centerObject.Handle) & "; 상류 끝 " _
                & centerLine.StartPoint.X.ToString("R", CultureInfo.InvariantCulture) & "," _
                & centerLine.StartPoint.Y.ToString("R", CultureInfo.InvariantCulture) _
                & "; 번호 하류→상류; 구분선 " & String.Join(",", dividerInfo)
            Dim areaDetails As New List(Of String) From {
                "도면: " & drawing,
                "경계: Handle=" & boundaryId & "; Layer=" & boundaryLayer,
                "중심선: Handle=" & CStr(centerObject.Handle) & "; Layer=" & CStr(centerObject.Layer)}
            areaDetails.AddRange(dividerInfo)
            ' The area details list, with drawing, boundary, centre line and each divider, is
            ' passed along with the geometry so the zones can carry a record of their sources.
            Return CadLandLotZoning.Build(boundary, centerLine, dividers, True, areaDetails)
        Catch ex As COMException
            TraceStep("zones-failed stage=" & stage & " code=" & ex.HResult.ToString("X8") & " " & ex.ToString())
            Throw New InvalidOperationException(
                stage & " 단계에서 CAD 호출이 실패했습니다. (0x" & ex.HResult.ToString("X8") & ")" & vbCrLf & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads a LINE or an open, planar, straight or arc polyline as a simple open line string in
    ''' XY. Any other type, a closed or curve-fitted polyline, a sloped LINE, a zero-length result,
    ''' a self-crossing line or one whose ends meet is rejected with an ArgumentException.
    ''' </summary>
    Private Shared Function ReadOpenLine(entity As Object) As NetTopologySuite.Geometries.LineString
        Dim name As String = CStr(entity.ObjectName)
        Dim xy As New List(Of NetTopologySuite.Geometries.Coordinate)()
        If name = "AcDbLine" Then
            Dim start() As Double = Values(entity.StartPoint)
            Dim ending() As Double = Values(entity.EndPoint)
            ' The two ends of a LINE must have the same Z within 1e-8, otherwise the line leaves
            ' the XY plane.
            If Math.Abs(start(2) - ending(2)) > 0.00000001 Then
                Throw New ArgumentException("XY 평면의 선을 선택하세요.")
            End If
            xy.Add(New NetTopologySuite.Geometries.Coordinate(start(0), start(1)))
            xy.Add(New NetTopologySuite.Geometries.Coordinate(ending(0), ending(1)))
        ElseIf name = "AcDbPolyline" OrElse name = "AcDb2dPolyline" Then
            RequirePlanar(entity)
            If CBool(entity.Closed) Then Throw New ArgumentException("중심선/구분선은 열린 선이어야 합니다.")
            ' Only type 0 is accepted for old-style 2D polylines; any other fit type is rejected.
            If name = "AcDb2dPolyline" AndAlso CInt(entity.Type) <> 0 Then
                Throw New ArgumentException("곡선 맞춤 폴리선은 지원하지 않습니다.")
            End If
            Dim vertices As List(Of NetTopologySuite.Geometries.Coordinate) =
                CadRunningConnection.Vertices(entity, If(name = "AcDbPolyline", 2, 3))
            Dim bulges As New List(Of Double)()
            ' An open polyline with n vertices has n-1 segments, so the last bulge is forced to 0.
            ' Example: with 4 vertices, bulges 0 to 2 are read and index 3 is 0.
            For i As Integer = 0 To vertices.Count - 1
                bulges.Add(If(i >= vertices.Count - 1, 0.0, CDbl(entity.GetBulge(i))))
            Next
            ' Arc segments are expanded into short straight pieces so that later length and
            ' simplicity checks see the drawn shape.
            xy = CadPolylineArcs.Expand(vertices, bulges, False, CadLandLotGeometry.Transform.Identity())
        Else
            Throw New ArgumentException("LINE 또는 열린 2D 폴리선(직선·원호)을 선택하세요.")
        End If
        Dim line As NetTopologySuite.Geometries.LineString = CadLandLotGeometry.Factory.CreateLineString(xy.ToArray())
        If line.Length <= 0.0 OrElse Not line.IsSimple OrElse line.IsClosed Then
            Throw New ArgumentException("자기 교차 없는 열린 선을 선택하세요.")
        End If
        Return line
    End Function

    ''' <summary>
    ''' Appends a timestamped line to a log in a Logs folder under local application data. Every
    ''' exception is swallowed so that logging can never interrupt the workflow.
    ''' </summary>
    Private Shared Sub TraceStep(stage As String)
        Try
            Dim folder As String = Path.Combine(Environment.GetFolderPath(
                Environment.SpecialFolder.LocalApplicationData), "TelraVik", "Logs")
            Directory.CreateDirectory(folder)
            File.AppendAllText(Path.Combine(folder, "CadLandLot.log"),
                Date.Now.ToString("s") & " " & stage & Environment.NewLine)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Finds running CAD connections and returns the only one directly, or lets the user pick when
    ''' there are several. Returns Nothing on cancel and throws when none is found.
    ''' </summary>
    Private Function ChooseRunningCad() As CadRunningConnection
        Dim found As List(Of CadRunningConnection) = CadRunningConnection.Find()
        If found.Count = 0 Then Throw New InvalidOperationException(
            "실행 중인 AutoCAD/CADian의 도면에 연결할 수 없습니다." & vbCrLf _
            & "CAD에서 작업 도면을 먼저 열고, 명령을 종료한 뒤 다시 실행하세요. AutoCAD LT는 WaterLisp에서 WSLAND 명령을 실행하세요." &
            vbCrLf & "Excel과 CAD의 실행 권한이 같아야 하며 ActiveX를 지원하는 CAD가 필요합니다.")
        If found.Count = 1 Then Return found(0)
        Using chooser As New Form() With {.Text = "사용할 CAD 선택", .Width = 800, .Height = 280, .StartPosition = FormStartPosition.CenterScreen, .MinimizeBox = False, .MaximizeBox = False}
            Dim choices As New ListBox() With {.Dock = DockStyle.Fill, .HorizontalScrollbar = True}
            ' The list shows each connection's ToString text, and the first entry is preselected
            ' so OK always returns a connection.
            choices.Items.AddRange(found.Cast(Of Object)().ToArray()) : choices.SelectedIndex = 0
            Dim prompt As New Label() With {.Text = "여러 CAD가 실행 중입니다. 사용할 프로그램과 현재 활성 도면을 선택하세요.", .Dock = DockStyle.Top, .Height = 36}
            Dim actions As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 45, .FlowDirection = FlowDirection.RightToLeft}
            Dim cancel As New Button() With {.Text = "취소", .DialogResult = DialogResult.Cancel}
            Dim confirm As New Button() With {.Text = "선택", .DialogResult = DialogResult.OK}
            actions.Controls.Add(cancel) : actions.Controls.Add(confirm)
            chooser.Controls.Add(choices) : chooser.Controls.Add(prompt) : chooser.Controls.Add(actions)
            chooser.AcceptButton = confirm : chooser.CancelButton = cancel
            If chooser.ShowDialog(New WindowOwner(New IntPtr(excelApp.Hwnd))) <> DialogResult.OK Then Return Nothing
            Return CType(choices.SelectedItem, CadRunningConnection)
        End Using
    End Function

    ''' <summary>
    ''' Brings the CAD window to the front and waits until Windows reports it as the foreground
    ''' window. It polls every 50 ms for up to 2 seconds, about 40 checks, and throws if focus never
    ''' arrives.
    ''' </summary>
    Private Sub ForegroundCad()
        Dim hwnd As New IntPtr(CLng(cadApp.HWND))
        ShowWindowAsync(hwnd, 9)
        SetForegroundWindow(hwnd)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do While GetForegroundWindow() <> hwnd AndAlso watch.ElapsedMilliseconds < 2000
            Application.DoEvents() : Threading.Thread.Sleep(50)
        Loop
        If GetForegroundWindow() <> hwnd Then Throw New InvalidOperationException(
            "CAD 창을 전면으로 전환하지 못했습니다. CAD의 대화상자를 닫고 작업 도면을 활성화한 뒤 다시 실행하세요.")
        ' The extra 200 ms pause lets CAD finish activating before the next interactive COM call.
        Threading.Thread.Sleep(200) : Application.DoEvents()
    End Sub

    Private Shared Function Values(value As Object) As Double()
        Return CadRunningConnection.PointValues(value)
    End Function

    ''' <summary>
    ''' Rejects entities whose normal is not (0, 0, 1) within 1e-8 on each component. For example, a
    ''' mirrored object with normal (0, 0, -1) fails the Z test.
    ''' </summary>
    Private Shared Sub RequirePlanar(entity As Object)
        Dim normal() As Double = Values(entity.Normal)
        If Math.Abs(normal(0)) > 0.00000001 OrElse Math.Abs(normal(1)) > 0.00000001 _
            OrElse Math.Abs(normal(2) - 1.0) > 0.00000001 Then
            Throw New ArgumentException("XY 평면이 아닌 객체는 지원하지 않습니다.")
        End If
    End Sub

    ''' <summary>
    ''' Reads a lightweight or old-style 2D polyline, expands its arcs through the given transform
    ''' and passes the points and the closed flag to MakePolygon. Non-planar, curve-fitted or other
    ''' entity types throw.
    ''' </summary>
    Private Shared Function ReadPolygon(entity As Object, transform As CadLandLotGeometry.Transform) As NetTopologySuite.Geometries.Polygon
        Dim name As String = CStr(entity.ObjectName)
        If name <> "AcDbPolyline" AndAlso name <> "AcDb2dPolyline" Then Throw New ArgumentException(
            "LWPOLYLINE 또는 2D POLYLINE을 선택하세요.")
        RequirePlanar(entity)
        Dim vertices As List(Of NetTopologySuite.Geometries.Coordinate) =
            CadRunningConnection.Vertices(entity, If(name = "AcDbPolyline", 2, 3))
        If name = "AcDb2dPolyline" AndAlso CInt(entity.Type) <> 0 Then Throw New ArgumentException(
            "곡선 맞춤 폴리선은 지원하지 않습니다.")
        Dim closed As Boolean = CBool(entity.Closed)
        Dim bulges As New List(Of Double)()
        ' A closed polyline has as many segments as vertices, so every bulge is read, including
        ' the closing one; an open polyline gets 0 for its last vertex.
        For i As Integer = 0 To vertices.Count - 1
            bulges.Add(If(Not closed AndAlso i >= vertices.Count - 1, 0.0, CDbl(entity.GetBulge(i))))
        Next
        Dim xy As List(Of NetTopologySuite.Geometries.Coordinate) =
                CadPolylineArcs.Expand(vertices, bulges, closed, transform)
        Return CadLandLotGeometry.MakePolygon(xy, closed)
    End Function

    ''' <summary>
    ''' Walks one space or block definition, adding polylines as parcels and label-shaped texts as
    ''' labels, and recurses into block references with a composed transform. Object paths join
    ''' handles with "/", so a nested entity reads like "1A/2B/3C". Failures on single objects
    ''' become warnings or feature problems instead of stopping the scan.
    ''' </summary>
    Private Sub Scan(space As Object, transform As CadLandLotGeometry.Transform, parentPath As String,
                     inheritedLayer As String, stack As HashSet(Of String), depth As Integer)
        ' Nesting deeper than 24 levels is not followed; a warning is recorded and that branch is
        ' skipped.
        If depth > 24 Then warnings.Add(parentPath & ": 블록 중첩 한도 초과") : Return
        For Each entity As Object In space
            scannedCount += 1
            ' Updating the status bar only every 100 objects keeps the scan from spending its time
            ' on UI updates.
            If scannedCount Mod 100 = 0 Then excelApp.StatusBar = "CAD 객체 " & scannedCount.ToString() & "개 확인 중..." : Application.DoEvents()
            workflowStage = "CAD 객체 정보 읽기 (" & scannedCount.ToString() & "번째)"
            Dim objectPath As String = parentPath & CStr(entity.Handle)
            Dim layerName As String = CStr(entity.Layer)
            ' Objects on layer "0" inside a block take the layer of the block reference that holds
            ' them; at top level inheritedLayer is empty, so "0" stays "0".
            If layerName = "0" AndAlso inheritedLayer <> "" Then layerName = inheritedLayer
            Dim name As String = CStr(entity.ObjectName)
            workflowStage = "CAD 객체 읽기: " & objectPath & " / " & layerName & " / " & name
            Select Case name
                Case "AcDbPolyline", "AcDb2dPolyline"
                    ' Cheap prefilter: polylines whose bounding box, taken into world coordinates,
                    ' misses the boundary envelope are skipped without reading their vertices.
                    If searchEnvelope IsNot Nothing AndAlso Not boundsUnavailable Then
                        Try
                            Dim minimum As Object = Nothing, maximum As Object = Nothing
                            CadRunningConnection.GetBoundingBox(entity, minimum, maximum)
                            Dim low() As Double = Values(minimum), high() As Double = Values(maximum)
                            Dim bounds As New NetTopologySuite.Geometries.Envelope()
                            ' All four corners are transformed because a rotated block turns the
                            ' local box into a tilted rectangle; the envelope of the four
                            ' transformed corners covers it.
                            bounds.ExpandToInclude(transform.Apply(New NetTopologySuite.Geometries.Coordinate(low(0), low(1))))
                            bounds.ExpandToInclude(transform.Apply(New NetTopologySuite.Geometries.Coordinate(low(0), high(1))))
                            bounds.ExpandToInclude(transform.Apply(New NetTopologySuite.Geometries.Coordinate(high(0), low(1))))
                            bounds.ExpandToInclude(transform.Apply(New NetTopologySuite.Geometries.Coordinate(high(0), high(1))))
                            If Not searchEnvelope.Intersects(bounds) Then Continue For
                        Catch boundsError As COMException When boundsError.HResult = -2147352571 OrElse
                                boundsError.HResult = -2147352573 OrElse boundsError.HResult = -2147467262
                            boundsUnavailable = True
                            TraceStep("bounds-fallback " & objectPath & " " & boundsError.ToString())
                            warnings.Add("CAD 외곽범위 조회 호환 문제로 빠른 범위 필터를 생략하고 필지 좌표로 직접 계산했습니다. " _
                                & "면적 계산 대상은 생략하지 않습니다.")
                        End Try
                    End If
                    ' A polyline that cannot be read is still added with its Problem text, so it
                    ' can be listed for review instead of disappearing.
                    Dim feature As New CadLandLotGeometry.Feature() With {.Id = objectPath, .Layer = layerName}
                    Try
                        feature.Shape = ReadPolygon(entity, transform)
                    Catch ex As Exception
                        feature.Problem = ex.Message
                    End Try
                    parcels.Add(feature)
                Case "AcDbText", "AcDbMText"
                    Dim raw As String = CStr(entity.TextString)
                    Dim number As String = Nothing, landUse As String = Nothing
                    ' Only texts that ParseLabel accepts become labels; other text is ignored
                    ' without a warning.
                    If CadLandLotGeometry.ParseLabel(raw, number, landUse) Then
                        Try
                            RequirePlanar(entity)
                            Dim location As Object = entity.InsertionPoint
                            ' Single-line text takes its position from TextLocation instead of the
                            ' raw insertion point; multiline text uses InsertionPoint.
                            If name = "AcDbText" Then location = CadRunningConnection.TextLocation(entity)
                            Dim vector() As Double = Values(location)
                            labels.Add(New CadLandLotGeometry.Label() With {
                                       .Id = objectPath,
                                       .Layer = layerName,
                                       .Raw = raw, .Number = number, .LandUse = landUse,
                                       .Position = transform.Apply(New NetTopologySuite.Geometries.Coordinate(vector(0), vector(1)))})
                        Catch ex As Exception
                            warnings.Add(objectPath & " / " & layerName & ": 지번 위치 오류: " & ex.Message)
                        End Try
                    End If
                Case "AcDbBlockReference"
                    Dim blockName As String = CStr(entity.Name)
                    ' A block already on the current nesting path would recurse forever, so it is
                    ' skipped with a warning.
                    If stack.Contains(blockName) Then warnings.Add(objectPath & ": 순환 블록 " & blockName) : Continue For
                    Try
                        RequirePlanar(entity)
                        Dim blockDefinition As Object = document.Blocks.Item(blockName)
                        ' Empty block definitions are skipped; only an empty external reference
                        ' gets a warning, because it usually means the reference is not loaded.
                        If CInt(blockDefinition.Count) = 0 Then
                            If CBool(blockDefinition.IsXRef) Then warnings.Add(
                                objectPath & ": 외부참조가 비어 있거나 로드되지 않음: " & blockName)
                            Continue For
                        End If

                        ' Builds the block's local-to-parent transform from rotation and scale. X
                        ' and Y are chosen so that A*ox + B*oy + X and C*ox + D*oy + Y equal the
                        ' insertion point. Example: rotation 90°, xScale 2, yScale 1, origin (1,
                        ' 0), insertion (10, 5) gives A=0, B=-1, C=2, D=0, X=10, Y=3, and 0*1 +
                        ' (-1)*0 + 10 = 10, 2*1 + 0*0 + 3 = 5.
                        Dim origin() As Double = Values(blockDefinition.Origin)
                        Dim insertion() As Double = Values(entity.InsertionPoint)
                        Dim rotation As Double = CDbl(entity.Rotation)
                        Dim xScale As Double = CDbl(entity.XScaleFactor)
                        Dim yScale As Double = CDbl(entity.YScaleFactor)
                        Dim cosine As Double = Math.Cos(rotation) * xScale
                        Dim negSine As Double = -Math.Sin(rotation) * yScale
                        Dim sine As Double = Math.Sin(rotation) * xScale
                        Dim vertical As Double = Math.Cos(rotation) * yScale
                        Dim local As New CadLandLotGeometry.Transform() With {.A = cosine,
                               .B = negSine, .C = sine, .D = vertical,
                               .X = insertion(0) - cosine * origin(0) - negSine * origin(1),
                               .Y = insertion(1) - sine * origin(0) - vertical * origin(1)}
                        ' A zero determinant means a zero scale factor, which would collapse every
                        ' shape, so the block is rejected.
                        If Math.Abs(cosine * vertical - negSine * sine) < 0.000000000001 Then Throw New ArgumentException("블록 축척이 0입니다.")
                        ' The name is removed in Finally, so only the current nesting path counts
                        ' as a cycle and the same block can still be inserted again at sibling
                        ' positions.
                        stack.Add(blockName)
                        Try
                            Scan(blockDefinition, transform.Compose(local), objectPath & "/", layerName, stack, depth + 1)
                        Finally
                            stack.Remove(blockName)
                        End Try
                    Catch ex As Exception
                        warnings.Add(objectPath & " / " & blockName & ": " & ex.Message)
                    End Try
                ' These types are reported as unsupported; any other type falls through the Select
                ' without a warning.
                Case "AcDbMInsertBlock", "AcDb3dPolyline"
                    warnings.Add(objectPath & " / " & layerName & ": 미지원 객체 " & name)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Builds the register matching key from trimmed region fields, the lot number with every space
    ''' removed, and the trimmed land use. Example: (" A", "B ", "C", "12 - 3", " 답") gives
    ''' "A|B|C|12-3|답".
    ''' </summary>
    Private Shared Function Key(city As String, town As String, village As String,
                                number As String, use As String) As String
        Return String.Join("|", city.Trim(), town.Trim(), village.Trim(), number.Replace(" ", ""), use.Trim())
    End Function

    ''' <summary>
    ''' Loads an existing register workbook read-only and groups its rows by Key. Each value is a
    ''' list of 14-element rows for columns A to N, so duplicates can be detected. An empty path
    ''' gives an empty dictionary, and every lot is then left unmatched.
    ''' </summary>
    Private Function ReadRegister(settings As SettingsDialog) As Dictionary(
            Of String, List(Of Object()))
        Dim result As New Dictionary(Of String, List(Of Object()))(StringComparer.Ordinal)
        If String.IsNullOrWhiteSpace(settings.RegisterPath) Then Return result
        Dim book As Excel.Workbook = Nothing
        ' AutomationSecurity is set late-bound through an Object variable; it and EnableEvents are
        ' saved so Finally can restore them.
        Dim lateApp As Object = excelApp
        Dim automation As Object = lateApp.AutomationSecurity
        Dim events As Boolean = excelApp.EnableEvents
        Try
            ' Refuses a register that is already open in this Excel, so the file is always opened
            ' fresh in read-only mode.
            For Each openWorkbook As Excel.Workbook In excelApp.Workbooks
                If String.Equals(openWorkbook.FullName, settings.RegisterPath, StringComparison.OrdinalIgnoreCase) _
                    Then Throw New InvalidOperationException("선택한 기존 지번목록을 먼저 닫고 다시 실행하세요. " _
                        & "원본을 읽기 전용으로 열어야 합니다.")
            Next
            lateApp.AutomationSecurity = 3
            excelApp.EnableEvents = False
            ' The file is opened read-only, without updating links and without adding it to the
            ' recent-files list.
            book = excelApp.Workbooks.Open(settings.RegisterPath, UpdateLinks:=0, [ReadOnly]:=True, AddToMru:=False)
            Dim sheet As Excel.Worksheet = CType(book.Worksheets("지번조서목록"), Excel.Worksheet)
            ' The last used row is found by searching upward from the bottom of column E, the
            ' lot-number column; data rows start at row 3 under a header on row 2.
            Dim lastRow As Object = sheet.Cells(sheet.Rows.Count, 5).End(Excel.XlDirection.xlUp).Row
            If CStr(sheet.Cells(2, 5).Value2) <> "번지" Then
                Throw New InvalidOperationException("기존 목록은 2행 머리글, E열 번지 형식이어야 합니다.")
            End If
            If lastRow < 3 Then Return result
            ' Value2 of a multi-cell range is a 1-based two-dimensional array, hence table(row,
            ' column + 1). Items 1 to 5 are columns B to F, the key fields.
            Dim table(,) As Object = CType(sheet.Range("A3:N" & lastRow.ToString()).Value2, Object(,))
            For row As Integer = 1 To table.GetLength(0)
                Dim items(13) As Object
                For column As Integer = 0 To 13
                    items(column) = table(row, column + 1)
                Next
                Dim rowKey As String = Key(Convert.ToString(items(1)), Convert.ToString(items(2)),
                    Convert.ToString(items(3)), Convert.ToString(items(4)), Convert.ToString(items(5)))
                If Not result.ContainsKey(rowKey) Then result(rowKey) = New List(Of Object())()
                result(rowKey).Add(items)
            Next
        Finally
            ' Closing without saving and restoring the Excel settings happen even when validation
            ' throws.
            If book IsNot Nothing Then book.Close(False)
            lateApp.AutomationSecurity = automation
            excelApp.EnableEvents = events
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Creates and saves the new workbook. The list sheet holds only results without review notes,
    ''' the review sheet holds every result, an info sheet records settings and warnings, and a zone
    ''' sheet is added when zones exist. Register rows fill area and owner columns only on a unique
    ''' match.
    ''' </summary>
    Private Sub WriteWorkbook(results As List(Of CadLandLotGeometry.Result),
                               settings As SettingsDialog, drawing As String,
                               boundaryId As String, boundaryLayer As String,
                               target As String, Optional showCompletion As Boolean = True)
        ' The register is read before any workbook is created, so a register error leaves nothing
        ' half-built.
        Dim register As Dictionary(Of String, List(Of Object())) = ReadRegister(settings)
        Dim events As Boolean = excelApp.EnableEvents
        Dim screenUpdating As Boolean = excelApp.ScreenUpdating
        Dim book As Excel.Workbook = Nothing
        Try
            excelApp.EnableEvents = False : excelApp.ScreenUpdating = False
            ' The workbook starts with one worksheet; the review and info sheets are added after
            ' it, in that order.
            book = excelApp.Workbooks.Add(Excel.XlWBATemplate.xlWBATWorksheet)
            Dim summary As Excel.Worksheet = CType(book.Worksheets(1), Excel.Worksheet)
            summary.Name = "지번조서목록"
            Dim review As Excel.Worksheet = CType(book.Worksheets.Add(, summary), Excel.Worksheet)
            review.Name = "CAD면적검토"
            Dim info As Excel.Worksheet = CType(book.Worksheets.Add(, review), Excel.Worksheet)
            info.Name = "작성정보"
            summary.Cells(1, 1).Value2 = "CAD 추출 초안 - 공부면적/소유자/행정구역을 확인 후 LandLot에 사용"
            ' Text columns are formatted as text first, so values such as "12-3" are not turned
            ' into dates or numbers when written.
            summary.Range("A:F").NumberFormat = "@" : summary.Range("L:N").NumberFormat = "@"
            review.Range("A:B").NumberFormat = "@" : review.Range("F:J").NumberFormat = "@"
            Headers(summary, {"구분", "시.군", "구.면", "동.리", "번지", "지목", "지적", "하천구역",
                              "예정지", "폐천", "홍수관리", "주소", "성명", "소유구분"})
            review.Cells(1, 1).Value2 = settings.AreaKind & " CAD 면적 검토 (m²) - 도형면적과 공부면적은 다를 수 있습니다."
            Headers(review, {"지번", "지목", "도형 전체면적", "편입면적", "잔여면적",
                             "편입구분", "검토사항", "목록대조", "필지 레이어", "객체 경로",
                             "공부면적"})
            Dim rows As New List(Of Object())()
            Dim reviewRows As New List(Of Object())()
            ' Picks which of columns H to K gets the area. Example: the third kind in this list
            ' has index 2 and writes row(9), column J; an unlisted kind gives -1 and no area
            ' column.
            Dim areaColumn As Integer = Array.IndexOf(Of String)(
                New String() {"하천구역", "예정지", "폐천", "홍수관리"}, settings.AreaKind)
            ' Left zones, those starting with "좌", come first, then zone and lot names sorted with
            ' every digit run padded to 10 places, so "좌2" precedes "좌10" and lot "12-3" becomes
            ' "0000000012-0000000003".
            For Each result As CadLandLotGeometry.Result In results.OrderBy(Function(r) If(r.ZoneName.StartsWith(
                "좌"), 0, 1)).ThenBy(Function(r) Regex.Replace(r.ZoneName, "\d+", Function(m) m.Value.PadLeft(10, "0"c))).ThenBy(Function(r) Regex.Replace(r.Number, "\d+", Function(m) m.Value.PadLeft(10, "0"c)))
                Dim registeredArea As Object = Nothing, matched As Object() = Nothing
                Dim matchNote As String = "미대조", matches As List(Of Object()) = Nothing
                ' Matching needs a lot number, all three region fields and a key found in the
                ' register. One hit copies its data; several hits are flagged as duplicates; a
                ' miss is noted only when a register was loaded.
                If result.Number <> "" AndAlso settings.City <> "" AndAlso settings.Town <> "" _
                    AndAlso settings.Village <> "" _
                    AndAlso register.TryGetValue(Key(settings.City, settings.Town, settings.Village,
                        result.Number, result.LandUse), matches) Then
                    If matches.Count = 1 Then
                        matched = matches(0) : registeredArea = matched(6) : matchNote = "행정구역+지번+지목 일치"
                    Else
                        matchNote = "기존 목록 중복: 소유권/지분 확인"
                    End If
                ElseIf register.Count > 0 Then
                    matchNote = "불일치 또는 행정구역 미입력"
                End If
                ' Only results with an empty review note go to the list sheet; all results still
                ' go to the review sheet below.
                If result.Review = "" Then
                    Dim row(13) As Object
                    row(0) = If(result.ZoneName <> "", result.ZoneName, settings.GroupName)
                    row(1) = settings.City : row(2) = settings.Town : row(3) = settings.Village
                    row(4) = result.Number : row(5) = result.LandUse
                    If matched IsNot Nothing Then
                        row(6) = registeredArea : row(11) = matched(11) : row(12) = matched(12) : row(13) = matched(13)
                        ' The register's group value is used only when the user gave no group name
                        ' and the result has no zone name.
                        If settings.GroupName = "" AndAlso result.ZoneName = "" Then row(0) = matched(0)
                    End If
                    ' Rounds half away from zero, e.g. 12.5 becomes 13 and 12.49 becomes 12.
                    If areaColumn >= 0 Then row(7 + areaColumn) = Math.Round(result.IncludedArea, 0, MidpointRounding.AwayFromZero)
                    rows.Add(row)
                End If
                ' Areas are left blank for parcels whose shape could not be read, instead of
                ' showing a misleading 0.
                reviewRows.Add(New Object() {result.Number, result.LandUse,
                    If(result.Parcel.Shape Is Nothing, Nothing, CObj(result.FullArea)),
                    If(result.Parcel.Shape Is Nothing, Nothing, CObj(result.IncludedArea)),
                    If(result.Parcel.Shape Is Nothing, Nothing, CObj(result.RemainingArea)),
                    result.Inclusion, result.Review, matchNote,
                    result.Parcel.Layer, result.Parcel.Id, registeredArea})
            Next
            WriteRows(summary, rows, 14)
            ' The range always covers at least N3, so validation is still set up when the list is
            ' empty.
            Dim ownership As Excel.Range = summary.Range("N3:N" & Math.Max(3, rows.Count + 2).ToString())
            ownership.Interior.Color = ColorTranslator.ToOle(Color.LightYellow)
            summary.Columns(14).ColumnWidth = 16
            ownership.Validation.Delete()
            ' Restricts the ownership column to a three-item drop-down list and rejects any other
            ' entry.
            ownership.Validation.Add(Excel.XlDVType.xlValidateList, Excel.XlDVAlertStyle.xlValidAlertStop,
                Excel.XlFormatConditionOperator.xlBetween, "국유지,사유지,미확인")
            ownership.Validation.IgnoreBlank = True : ownership.Validation.InCellDropdown = True
            ownership.Validation.InputTitle = "LandLot 소유구분"
            ownership.Validation.InputMessage = "확인된 소유자료를 기준으로 선택하세요. 빈칸·미확인은 임의 분류하지 않습니다."
            ownership.Validation.ShowInput = True
            ownership.Validation.ErrorTitle = "소유구분 확인"
            ownership.Validation.ErrorMessage = "국유지, 사유지, 미확인 중 선택하세요."
            ownership.Validation.ShowError = True
            WriteRows(review, reviewRows, 11)
            If zones IsNot Nothing Then
                Dim zoneSheet As Excel.Worksheet = CType(book.Worksheets.Add(, info), Excel.Worksheet)
                zoneSheet.Name = "구역별면적검토"
                zoneSheet.Cells(1, 1).Value2 = "대표 구역은 반올림 전 편입면적 최댓값. 목록에는 필지 전체 편입면적을 한 번만 기록합니다."
                Headers(zoneSheet, {"지번", "지목", "좌우", "구간번호", "구역번호", "구역 편입면적(원값)",
                    "대표 구역", "전체 편입면적(원값)", "목록 정수면적", "객체 경로", "검토사항"})
                zoneSheet.Range("A:C").NumberFormat = "@" : zoneSheet.Range("E:E").NumberFormat = "@"
                zoneSheet.Range("J:K").NumberFormat = "@"
                Dim zoneRows As New List(Of Object())()
                For Each result As CadLandLotGeometry.Result In results
                    For Each zone As CadLandLotZoning.Zone In zones
                        ' Only zones the parcel actually overlaps produce a row; the
                        ' representative zone is marked where it equals the result's zone name.
                        If result.ZoneAreas.ContainsKey(zone.Name) Then
                            zoneRows.Add(New Object() {result.Number, result.LandUse, zone.Side,
                                zone.Section, zone.Name, result.ZoneAreas(zone.Name),
                                If(result.ZoneName = zone.Name, "대표", ""),
                                result.IncludedArea,
                                Math.Round(result.IncludedArea, 0, MidpointRounding.AwayFromZero),
                                result.Parcel.Id, result.Review})
                        End If
                    Next
                Next
                WriteRows(zoneSheet, zoneRows, 11)
                zoneSheet.Range("F:F").NumberFormat = "0.000000" : zoneSheet.Range("H:H").NumberFormat = "0.000000"
                zoneSheet.Range("I:I").NumberFormat = "0"
            End If
            summary.Range("G3:K" & Math.Max(3, rows.Count + 2).ToString()).NumberFormat = "0"
            review.Range("C3:E" & (reviewRows.Count + 2).ToString()).NumberFormat = "0.000"
            Dim summaryInfo As New List(Of Object())()
            summaryInfo.Add(New Object() {"항목", "내용"})
            summaryInfo.Add(New Object() {"작성일시", Date.Now.ToString("yyyy-MM-dd HH:mm:ss")})
            summaryInfo.Add(New Object() {"도면", drawing})
            summaryInfo.Add(New Object() {"선택 경계", boundaryLayer & " / " & boundaryId})
            summaryInfo.Add(New Object() {"필지 레이어", settings.ParcelLayer})
            summaryInfo.Add(New Object() {"지번 레이어", settings.TextLayer})
            summaryInfo.Add(New Object() {"구역 종류", settings.AreaKind})
            summaryInfo.Add(New Object() {"도면 1단위(m)", settings.MetresPerUnit})
            summaryInfo.Add(New Object() {"전체면적", "CAD 도형면적은 CAD면적검토에 기록. 지번조서목록 G열은 대조된 공부면적만 기록."})
            summaryInfo.Add(New Object() {"구역 분할", zoningDescription})
            ' Tolerances are stored in drawing units and converted here: the deviation is scaled
            ' by metres per unit and the area by its square, e.g. 0.001² = 1e-6 for millimetre
            ' drawings.
            summaryInfo.Add(New Object() {"원호 계산", "원본은 보존하고 계산용 선으로 세분화. 최대 이격 목표 " _
                & (CadPolylineArcs.MaxDeviation * settings.MetresPerUnit).ToString("G", CultureInfo.InvariantCulture) _
                & "m, 폴리선별 원호 세분화 면적오차 목표 " _
                & (CadPolylineArcs.MaxAreaError * settings.MetresPerUnit * settings.MetresPerUnit).ToString("G", CultureInfo.InvariantCulture) _
                & "m². 교차면적 전체의 오차 보증값은 아니며 반올림 경계·미세 잔여구역은 검토 필요."})
            summaryInfo.Add(New Object() {"정수 면적", "중복 없는 전체 편입면적을 필지별로 마지막에 반올림(0.5 올림). " _
                & "CAD면적검토는 반올림 전 원면적. 동률 구역은 좌측, 작은 번호 우선."})
            summaryInfo.Add(New Object() {"기존 목록", settings.RegisterPath})
            summaryInfo.Add(New Object() {"대조 조건", "시.군 / 구.면 / 동.리 / 번지 / 지목이 모두 " _
                & "일치하고 기존 목록에 1행인 경우만 정보 승계."})
            summaryInfo.Add(New Object() {"검토 필요", "지번 없음·여러 개·중복, 미폐합·스플라인 맞춤·자기 교차 " _
                & "필지는 CAD면적검토에 기록하고 지번조서목록에서 제외."})
            summaryInfo.Add(New Object() {"지원 도형", "XY 평면의 직선·원호 LWPOLYLINE/2D POLYLINE, " _
                & "TEXT/MTEXT. 블록/외부참조 원점·이동·축척·회전 반영."})
            summaryInfo.Add(New Object() {"제외 영역", "하나의 외곽 경계만 선택. 섬/구멍/별도 제외구역이 " _
                & "있으면 이번 계산으로 확정하지 마세요."})
            summaryInfo.Add(New Object() {"행정구역", "입력한 한 개 행정구역이 선택한 필지 전체에 적용됩니다. " _
                & "여러 동·리를 포함하면 나누어 실행하세요."})
            summaryInfo.Add(New Object() {"소유구분", "N열 소유구분에서 국유지·사유지·미확인을 선택합니다. " _
                & "A열 구분은 좌1·우1 등의 구역번호입니다. 빈칸·미확인 및 다른 분류는 국유지·사유지로 임의 배정하지 않습니다."})
            summaryInfo.Add(New Object() {"후속 작업", "N열 소유구분 및 공부면적/소유자 보완 후 저장하고 LandLot " _
                & "버튼에서 이 파일을 선택합니다. 입력한 소유구분에 따라 국유지·사유지 조서와 총괄표를 만듭니다."})
            For Each warning As String In warnings
                summaryInfo.Add(New Object() {"도면 읽기 주의", warning})
            Next
            ' Value2 takes a zero-based 2D array here; only the value column goes through
            ' SafeText.
            Dim infoValues(summaryInfo.Count - 1, 1) As Object
            For i As Integer = 0 To summaryInfo.Count - 1
                infoValues(i, 0) = summaryInfo(i)(0)
                infoValues(i, 1) = SafeText(summaryInfo(i)(1))
            Next
            info.Range("A1").Resize(summaryInfo.Count, 2).Value2 = infoValues
            info.Columns(1).ColumnWidth = 22 : info.Columns(2).ColumnWidth = 100
            info.UsedRange.WrapText = True : info.UsedRange.Rows.AutoFit() : info.Rows(1).Font.Bold = True
            ' The review sheet is activated and rows 1 and 2 are frozen so the title and headers
            ' stay visible when it opens.
            review.Activate() : excelApp.ActiveWindow.SplitRow = 2 : excelApp.ActiveWindow.FreezePanes = True
            book.SaveAs(target, Excel.XlFileFormat.xlOpenXMLWorkbook)
            If showCompletion Then MessageBox.Show(New WindowOwner(New IntPtr(excelApp.Hwnd)),
                "CAD 지번조서 초안을 저장했습니다." & vbCrLf & target & vbCrLf & "목록 " & rows.Count & "행 / 검토 필요 " _
                & results.Where(Function(r) r.Review <> "").Count() & "행" & vbCrLf _
                & "지번조서목록 N열 소유구분을 선택하고 저장한 뒤 LandLot을 실행하세요.", "TelraVik")
        Catch : If book IsNot Nothing Then book.Close(False)
            Throw
        Finally
            ' Events and screen updating are restored whether saving succeeded or failed.
            excelApp.EnableEvents = events : excelApp.ScreenUpdating = screenUpdating
        End Try
    End Sub

    ''' <summary>
    ''' Prefixes strings that begin with =, +, - or @ with an apostrophe so Excel stores them as
    ''' text instead of evaluating them. Example: "-5" becomes "'-5"; numbers and other types pass
    ''' through unchanged.
    ''' </summary>
    Private Shared Function SafeText(value As Object) As Object
        If TypeOf value Is String AndAlso CStr(value).Length > 0 AndAlso "=+-@".Contains(CStr(CStr(value)(0))) Then
            Return "'" & CStr(value)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Writes bold, shaded headers on row 2; row 1 is left for each sheet's title line.
    ''' </summary>
    Private Shared Sub Headers(sheet As Excel.Worksheet, titles() As String)
        Dim headerRow(0, titles.Length - 1) As Object
        For i As Integer = 0 To titles.Length - 1
            headerRow(0, i) = titles(i)
        Next
        sheet.Range("A2").Resize(1, titles.Length).Value2 = headerRow
        sheet.Range("A2").Resize(1, titles.Length).Font.Bold = True
        sheet.Range("A2").Resize(1, titles.Length).Interior.Color =
            ColorTranslator.ToOle(Color.LightSteelBlue)
    End Sub

    ''' <summary>
    ''' Writes rows as one block starting at A3, sizes and caps the columns, then turns on a filter
    ''' over the header and data. With no rows, only the formatting and the filter on row 2 are
    ''' applied.
    ''' </summary>
    Private Shared Sub WriteRows(sheet As Excel.Worksheet, rows As List(Of Object()), columns As Integer)
        If rows.Count > 0 Then
            Dim table(rows.Count - 1, columns - 1) As Object
            For i As Integer = 0 To rows.Count - 1
                For column As Integer = 0 To columns - 1
                    table(i, column) = SafeText(rows(i)(column))
                Next
            Next
            sheet.Range("A3").Resize(rows.Count, columns).Value2 = table
        End If
        sheet.UsedRange.Columns.AutoFit()
        For column As Integer = 1 To columns
            ' Auto-fit widths above 45 are capped so long paths or notes do not make the sheet
            ' unusably wide.
            If CDbl(sheet.Columns(column).ColumnWidth) > 45 Then sheet.Columns(column).ColumnWidth = 45
        Next
        sheet.Activate()
        Try
            ' The filter covers the header plus every data row, at least one row. A COM failure
            ' here is only logged, so a sheet without a filter is still saved.
            sheet.Range("A2").Resize(Math.Max(1, rows.Count + 1), columns).AutoFilter()
        Catch ex As COMException
            TraceStep("filter-skipped " & ex.HResult.ToString("X8"))
        End Try
    End Sub

    ''' <summary>
    ''' Wraps Excel's window handle so dialogs and message boxes are owned by, and appear over, the
    ''' Excel window.
    ''' </summary>
    Private NotInheritable Class WindowOwner : Implements IWin32Window
        Private _Handle As IntPtr

        Friend Sub New(value As IntPtr)
            _Handle = value
        End Sub

        Public ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
            Get
                Return _Handle
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Modal settings form for parcel and text layers, area kind, drawing unit, administrative
    ''' region, group name and optional register file; its properties are read after it closes with
    ''' OK.
    ''' </summary>
    Private Class SettingsDialog : Inherits Form
        Private ReadOnly parcelBox As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        Private ReadOnly labelLayerBox As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        Private ReadOnly kindBox As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        Private ReadOnly unitBox As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        Private ReadOnly cityBox As New TextBox()
        Private ReadOnly townBox As New TextBox()
        Private ReadOnly villageBox As New TextBox()
        Private ReadOnly groupNameBox As New TextBox()
        Private ReadOnly registerBox As New TextBox() With {.ReadOnly = True}
        Public Sub New(parcelLayers() As String, textLayers() As String,
                       boundaryLayer As String, Optional automaticZones As Boolean = False)
            ' Automatic scaling is turned off and the form is scaled by hand at the end of the
            ' constructor from the screen DPI.
            Me.AutoScaleDimensions = New SizeF(96.0!, 96.0!) : Me.AutoScaleMode = AutoScaleMode.None
            Text = "CAD 지번조서 설정" : Width = 690 : Height = 630
            FormBorderStyle = FormBorderStyle.FixedDialog : MaximizeBox = False : MinimizeBox = False
            StartPosition = FormStartPosition.CenterScreen
            parcelBox.Items.AddRange(parcelLayers) : labelLayerBox.Items.AddRange(textLayers)
            ' Both layer arrays must be non-empty; FinishReport checks this before creating the
            ' dialog.
            parcelBox.SelectedIndex = BestLayer(parcelLayers) : labelLayerBox.SelectedIndex = BestLayer(textLayers)
            kindBox.Items.AddRange({"하천구역", "예정지", "폐천", "홍수관리"}) : kindBox.SelectedIndex = 0
            ' The last area kind contained in the boundary layer name wins; with no match the
            ' first kind stays selected.
            For i As Integer = 0 To kindBox.Items.Count - 1
                If boundaryLayer.Contains(CStr(kindBox.Items(i))) Then kindBox.SelectedIndex = i
            Next
            ' The order of these entries must match the factor array in MetresPerUnit.
            unitBox.Items.AddRange({"미터 (1단위 = 1m)", "밀리미터 (1단위 = 0.001m)", "센티미터 (1단위 = 0.01m)"}) : unitBox.SelectedIndex = 0
            Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2,
                .RowCount = 12, .Padding = New Padding(16)}
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 135.0F))
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            AddField(layout, "필지 경계 레이어", parcelBox, 0)
            AddField(layout, "지번 문자 레이어", labelLayerBox, 1)
            AddField(layout, "구역 종류", kindBox, 2)
            AddField(layout, "도면 단위 확인", unitBox, 3)
            AddField(layout, "시.군", cityBox, 4)
            AddField(layout, "구.면", townBox, 5)
            AddField(layout, "동.리", villageBox, 6)
            AddField(layout, "구분 (예: 우1)", groupNameBox, 7)
            ' In zone mode the group-name box is locked with a note, because zone names come from
            ' zoning.
            If automaticZones Then groupNameBox.Enabled = False : groupNameBox.Text = "좌우·구간 자동 배정"
            Dim registerRow As New TableLayoutPanel() With {.ColumnCount = 2, .Dock = DockStyle.Fill}
            registerRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            registerRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70.0F))
            registerBox.Dock = DockStyle.Fill
            Dim pick As New Button() With {.Text = "선택", .Dock = DockStyle.Fill}
            AddHandler pick.Click, AddressOf ChooseRegister
            registerRow.Controls.Add(registerBox, 0, 0) : registerRow.Controls.Add(pick, 1, 0)
            AddField(layout, "기존 목록 (선택)", registerRow, 8)
            Dim guide As New Label() With {
                .Text = "입력한 한 개 동·리를 전체 필지에 적용합니다. 행정구역이 섞이면 나누어 실행하세요." & vbCrLf _
                    & "공부면적/소유자는 기존 목록과 행정구역·지번·지목이 유일하게 일치할 때만 가져옵니다." & vbCrLf _
                    & "직선·원호 폐합 폴리선과 하나의 외곽 경계를 지원합니다. 결과는 검토용 초안입니다.",
                .Dock = DockStyle.Fill, .AutoSize = True}
            layout.Controls.Add(guide, 0, 9) : layout.SetColumnSpan(guide, 2)
            Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
            Dim cancel As New Button() With {.Text = "취소", .DialogResult = DialogResult.Cancel}
            Dim ok As New Button() With {.Text = "조서 작성", .DialogResult = DialogResult.OK, .Width = 110}
            buttons.Controls.Add(cancel) : buttons.Controls.Add(ok)
            layout.Controls.Add(buttons, 0, 10) : layout.SetColumnSpan(buttons, 2)
            ' Rows 0 to 8 hold fields at a fixed height, row 9 the guide text takes the remaining
            ' space, and row 10 holds the buttons.
            For row As Integer = 0 To 8
                layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
            Next
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F))
            Me.Controls.Add(layout) : AcceptButton = ok : CancelButton = cancel
            Using screenGraphics As Graphics = Me.CreateGraphics()
                ' Example: at 144 DPI the factor is 1.5 and the whole form is scaled by 1.5; at 96
                ' DPI or below nothing changes.
                Dim scaleFactor As Single = screenGraphics.DpiX / 96.0F
                If scaleFactor > 1.0F Then Me.Scale(New SizeF(scaleFactor, scaleFactor))
            End Using
        End Sub
        Private Shared Sub AddField(layout As TableLayoutPanel, title As String,
                                    field As Control, row As Integer)
            layout.Controls.Add(New Label() With {.Text = title, .AutoSize = True,
                .Anchor = AnchorStyles.Left}, 0, row)
            field.Dock = DockStyle.Fill : layout.Controls.Add(field, 1, row)
        End Sub
        Private Shared Function BestLayer(layers() As String) As Integer
            ' Prefers the first layer ending with a fixed cadastral suffix; FindIndex returns -1
            ' when none does, and Math.Max turns that into 0.
            Dim index As Integer = Array.FindIndex(layers, Function(s) s.EndsWith("연속지적도", StringComparison.Ordinal))
            Return Math.Max(0, index)
        End Function
        Public ReadOnly Property ParcelLayer As String
            Get
                Return CStr(parcelBox.SelectedItem)
            End Get
        End Property
        Public ReadOnly Property TextLayer As String
            Get
                Return CStr(labelLayerBox.SelectedItem)
            End Get
        End Property
        Public ReadOnly Property AreaKind As String
            Get
                Return CStr(kindBox.SelectedItem)
            End Get
        End Property
        Public ReadOnly Property MetresPerUnit As Double
            Get
                ' Index 0, 1 or 2 maps to 1, 0.001 or 0.01 metres per drawing unit, e.g.
                ' millimetres give 0.001.
                Return (New Double() {1.0, 0.001, 0.01})(unitBox.SelectedIndex)
            End Get
        End Property
        Public ReadOnly Property City As String
            Get
                Return cityBox.Text.Trim()
            End Get
        End Property
        Public ReadOnly Property Town As String
            Get
                Return townBox.Text.Trim()
            End Get
        End Property
        Public ReadOnly Property Village As String
            Get
                Return villageBox.Text.Trim()
            End Get
        End Property
        Public ReadOnly Property GroupName As String
            Get
                ' The locked field holds a note, not a name.
                Return If(groupNameBox.Enabled, groupNameBox.Text.Trim(), "")
            End Get
        End Property
        Public ReadOnly Property RegisterPath As String
            Get
                ' The box is read-only, so only ChooseRegister sets it; an empty value means no
                ' register is used.
                Return registerBox.Text
            End Get
        End Property
        Private Sub ChooseRegister()
            Using dialog As New OpenFileDialog() With {.Title = "기존 지번조서목록 선택 (선택 사항)",
                    .Filter = "Excel (*.xls;*.xlsx;*.xlsm)|*.xls;*.xlsx;*.xlsm"}
                If dialog.ShowDialog(Me) = DialogResult.OK Then registerBox.Text = dialog.FileName
            End Using
        End Sub
    End Class
End Class
