' Finds running CAD applications through COM and wraps the calls the add-in makes on their
' automation objects. Find collects ProgIDs from the registry, binds to each running instance,
' drops duplicates by IUnknown identity and keeps each active document. The interactive helpers
' GetEntity and GetPoint call RequireIdle first and send their COM calls through ReadyCall, which
' retries busy rejections. The geometry helpers read bounding boxes, vertices and text anchors
' through AutoCAD interop interfaces when the object implements them, and through late-bound or
' reflective calls otherwise. PointValues turns point results into Double arrays.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32
Imports NetTopologySuite.Geometries

'''<summary>Running CAD connected to the running add-in through COM, resolved by ProgID.</summary>
Friend NotInheritable Class CadRunningConnection

    ''' <summary>
    ''' Late-bound application object returned by GetActiveObject.
    ''' </summary>
    Friend Property Application As Object

    ''' <summary>
    ''' Active document captured when Find ran; later document switches in CAD are not reflected
    ''' here.
    ''' </summary>
    Friend Property Document As Object

    ''' <summary>
    ''' "AutoCAD" when the ProgID starts with AutoCAD, otherwise "CADian", which includes ICAD
    ''' ProgIDs.
    ''' </summary>
    Friend Property Product As String

    ''' <summary>
    ''' Document FullName, or Name when FullName is blank.
    ''' </summary>
    Friend Property Drawing As String

    Public Overrides Function ToString() As String
        ' Display text, e.g. "AutoCAD — plan.dwg".
        Return Product & " — " & Drawing
    End Function

    '''<summary>Finds running AutoCAD/CADian instances by their registered ProgIDs (including versioned ones) and returns the active document of each.</summary>
    Friend Shared Function Find() As List(Of CadRunningConnection)
        ' Base ProgIDs are seeded so they are tried even if the registry scan adds nothing; the
        ' case-insensitive comparer collapses spellings that differ only in case.
        Dim progIds As HashSet(Of String) = New HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase) From {
            "AutoCAD.Application",
            "ICAD.Application",
            "CADian.Application"
        }

        Using classes As RegistryKey = Registry.ClassesRoot
            For Each keyName In classes.GetSubKeyNames()
                ' Accepts an exact base name or a dotted versioned form such as
                ' "AutoCAD.Application.N"; requiring the dot rejects names that merely start with
                ' the prefix.
                If {"AutoCAD.Application", "ICAD.Application", "CADian.Application"}.Any(Function(prefix) keyName.Equals(prefix, System.StringComparison.OrdinalIgnoreCase) OrElse keyName.StartsWith(prefix & ".", System.StringComparison.OrdinalIgnoreCase)) Then progIds.Add(keyName)
            Next

            ' This loops over a snapshot because progIds grows inside the loop. CurVer targets
            ' are added but their own CurVer keys are not followed.
            For Each versionKey In progIds.ToArray()

                ' The CurVer default value names the current versioned ProgID; only string values
                ' are added.
                Using curVer As RegistryKey = classes.OpenSubKey(versionKey & "\CurVer")
                    If curVer IsNot Nothing AndAlso TypeOf curVer.GetValue("") Is String Then progIds.Add(CStr(curVer.GetValue("")))
                End Using
            Next
        End Using

        Dim result As List(Of CadRunningConnection) = New List(Of CadRunningConnection)()
        ' Holds IUnknown pointer values, so one instance reachable through several ProgIDs is
        ' listed once, since COM identity gives the same IUnknown.
        Dim seen As HashSet(Of Long) = New HashSet(Of Long)()

        ' Sorting fixes which ProgID reaches an instance first, so the order of results is stable.
        For Each progId In progIds.OrderBy(Function(s) s, System.StringComparer.OrdinalIgnoreCase)

            ' Only COMException is swallowed, e.g. when no instance is running for a ProgID; other
            ' exceptions escape Find.
            Try
                Dim cadApplication As Object = Marshal.GetActiveObject(progId)
                Dim unknown As IntPtr = Marshal.GetIUnknownForObject(cadApplication)

                Try
                    ' Continue For inside Try still runs Finally, so Release always balances the
                    ' reference added by GetIUnknownForObject.
                    If Not seen.Add(unknown.ToInt64()) Then Continue For
                Finally
                    Marshal.Release(unknown)
                End Try

                Dim cadDocument As Object = cadApplication.ActiveDocument
                ' An instance with no open document is skipped.
                If cadDocument Is Nothing Then Continue For
                Dim docName As String = CStr(cadDocument.FullName)
                If System.String.IsNullOrWhiteSpace(docName) Then docName = CStr(cadDocument.Name)

                result.Add(New CadRunningConnection() With {
                    .Application = cadApplication,
                    .Document = cadDocument,
                    .Drawing = docName,
                    .Product = If(progId.StartsWith("AutoCAD", System.StringComparison.OrdinalIgnoreCase), "AutoCAD", "CADian")
                })
            Catch ex As System.Runtime.InteropServices.COMException
            End Try
        Next

        Return result
    End Function

    '''<summary>리플렉션으로 COM 메서드를 호출합니다. outputs에 든 위치의 인자는 참조로 넘겨 결과를 args에 돌려받습니다.</summary>
    Private Shared Function Invoke(target As Object, name As String, args As Object(), ParamArray outputs As Integer()) As Object
        ' Marks the positions listed in outputs as by-reference, so COM writes their results back
        ' into args.
        Dim modifier As ParameterModifier = New ParameterModifier(args.Length)
        For Each position As Integer In outputs
            modifier(position) = True
        Next

        Try
            Return target.GetType().InvokeMember(name, BindingFlags.InvokeMethod, Nothing, target, args, {modifier}, CultureInfo.InvariantCulture, Nothing)
        Catch ex As System.Reflection.TargetInvocationException When ex.InnerException IsNot Nothing
            ' Rethrows the inner exception with its original stack, so callers such as ReadyCall
            ' see the real COMException and its HResult.
            ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            ' Unreachable after the rethrow; it gives the catch block a way out the compiler
            ' accepts.
            Throw
        End Try
    End Function

    Private Shared Function IsBusy(ex As System.Runtime.InteropServices.COMException) As Boolean
        ' Only these two HRESULTs count as busy; every other COM error is passed on without retry.
        Return ex.HResult = -2147418111 OrElse ex.HResult = -2147417846
    End Function

    '''<summary>Retries COM calls while AutoCAD is still executing an earlier call.</summary>
    Private Shared Function ReadyCall(Of T)(operation As System.Func(Of T)) As T
        ' Attempts 0 to 6 sleep 150 ms after a busy error, about 1.05 s in all; a busy error on
        ' attempt 7 fails the filter and propagates as the COMException.
        For attempt = 0 To 7

            Try
                Return operation()

            Catch ex As System.Runtime.InteropServices.COMException When IsBusy(ex) AndAlso attempt < 7

                Thread.Sleep(150)
                ' Pumps the add-in's message queue so its UI stays responsive while waiting.
                System.Windows.Forms.Application.DoEvents()
            End Try
        Next

        Throw New System.InvalidOperationException("CAD가 응답하지 않습니다.")
    End Function

    '''<summary>CAD에서 다른 명령 또는 대화상자가 실행 중이면(CMDACTIVE가 0이 아니면) 오류로 거부합니다.</summary>
    Private Shared Sub RequireIdle(doc As Object)
        ' CMDACTIVE is read through ReadyCall; any nonzero value rejects the request before a
        ' prompt is shown.
        Dim busy As Integer = ReadyCall(Of Integer)(Function() CInt(doc.GetVariable("CMDACTIVE")))
        If busy <> 0 Then Throw New System.InvalidOperationException("CAD에서 다른 명령 또는 대화상자가 실행 중입니다. CAD에서 해당 작업을 끝내거나 Esc로 종료한 후 다시 실행하세요. (CMDACTIVE=" & busy.ToString() & ")")
    End Sub

    '''<summary>CAD에서 경계선 또는 중심선 하나를 선택받아 그 객체를 돌려줍니다. 클릭 좌표(pick)는 항상 Nothing입니다.</summary>
    Friend Shared Sub GetEntity(doc As Object, ByRef entity As Object, ByRef pick As Object, prompt As String)

        RequireIdle(doc)

        Dim picked As Object = Nothing
        Dim picked2D As Object = Nothing
        GetEntityOnce(doc, picked, picked2D, prompt)
        entity = picked
        pick = picked2D
    End Sub

    Private Shared Sub GetEntityOnce(doc As Object, ByRef entity As Object, ByRef pick As Object, prompt As String)
        Dim selection As Object = Nothing

        Try
            ' The GUID-derived name (12 hex characters) keeps this temporary set from colliding
            ' with an existing selection set name.
            selection = ReadyCall(Of Object)(Function() doc.SelectionSets.Add("WS_PICK_" & System.Guid.NewGuid().ToString("N").Substring(0, 12)))

            ReadyCall(Of Boolean)(Function()

                                      doc.Utility.Prompt(prompt & " [객체 하나 선택 후 Enter]: ")
                                      Return True
                                  End Function)

            ReadyCall(Of Boolean)(Function()

                                      selection.SelectOnScreen()
                                      Return True
                                  End Function)

            Dim count As Integer = ReadyCall(Of Integer)(Function() CInt(selection.Count))
            ' An empty selection is treated as cancellation; two selected objects give an error
            ' message that includes the count 2.
            If count = 0 Then Throw New System.OperationCanceledException("선택한 객체가 없습니다. 경계선 하나를 클릭한 뒤 Enter로 확정하세요.")
            If count <> 1 Then Throw New System.InvalidOperationException("객체가 " & count.ToString() & "개 선택되었습니다. 경계선 또는 중심선 한 개만 선택하세요.")
            entity = ReadyCall(Of Object)(Function() selection.Item(0))
            pick = Nothing
        Finally

            ' Runs even when selection fails, so temporary sets do not pile up in the drawing; a
            ' failing Delete is ignored.
            If selection IsNot Nothing Then
                Try
                    selection.Delete()
                Catch ex As System.Runtime.InteropServices.COMException
                End Try
            End If
        End Try
    End Sub

    '''<summary>사용자가 CAD에서 점을 하나 클릭하도록 합니다. referenceEntity의 시작점을 기준점으로 삼아 고무줄선을 표시합니다.</summary>
    Friend Shared Function [GetPoint](doc As Object, prompt As String, referenceEntity As Object) As Object
        RequireIdle(doc)
        ' The base point for the rubber-band line is taken from the reference entity before the
        ' user is prompted.
        Dim basePoint As Object = ReadyCall(Of Object)(Function() NativeBasePoint(referenceEntity))
        Return ReadyCall(Of Object)(Function() GetPointOnce(doc, prompt, basePoint))
    End Function

    Private Shared Function NativeBasePoint(entity As Object) As Object

        ' Lines use StartPoint; every other object is treated as a polyline with Coordinates.
        If CStr(entity.ObjectName) = "AcDbLine" Then
            Dim startPoint As Object = entity.StartPoint
            Return If(TypeOf startPoint Is Array, PointValues(startPoint), startPoint)
        Else

            Dim value As Object = entity.Coordinates

            If TypeOf value Is Array Then
                Dim values As Double() = PointValues(value)
                If values.Length < 2 Then Throw New System.InvalidOperationException("중심선의 시작 좌표가 없습니다.")
                ' A flat array uses its first two values with Elevation as Z, e.g. {10,20,30,40}
                ' with Elevation 5 gives {10,20,5}.
                Return New Double() {values(0), values(1), CDbl(entity.Elevation)}
            End If

            ' A non-array collection gives its first element as the point.
            Return value.Item(0)
        End If
    End Function

    Private Shared Function GetPointOnce(doc As Object, prompt As String, basePoint As Object) As Object

        ' The typed interface is used when the utility implements the AutoCAD interop; otherwise
        ' GetPoint is called by reflection.
        Dim utility = TryCast(doc.Utility, Autodesk.AutoCAD.Interop.IAcadUtility)
        If utility IsNot Nothing Then Return utility.GetPoint(basePoint, prompt)
        Return Invoke(doc.Utility, "GetPoint", New System.Object() {basePoint, prompt})
    End Function

    '''<summary>객체의 경계 상자 최소·최대 좌표를 돌려줍니다. AutoCAD 인터롭 객체가 아니면 출력 인자를 참조로 넘겨 COM으로 호출합니다.</summary>
    Friend Shared Sub GetBoundingBox(entity As Object, ByRef minimum As Object, ByRef maximum As Object)

        Dim acadEntity = TryCast(entity, Autodesk.AutoCAD.Interop.Common.IAcadEntity)

        If acadEntity IsNot Nothing Then
            acadEntity.GetBoundingBox(minimum, maximum)
            Return
        End If

        ' The two slots become the by-reference outputs at positions 0 and 1; text-like objects
        ' get InsertionPoint values in them first, so each slot already holds a point-shaped value
        ' before the call.
        Dim args As System.Object() = New Object(1) {}
        If {"AcDbText", "AcDbMText", "AcDbAttribute", "AcDbAttributeDefinition"}.Contains(CStr(entity.ObjectName)) Then args = New System.Object() {entity.InsertionPoint, entity.InsertionPoint}
        Invoke(entity, "GetBoundingBox", args, 0, 1)
        minimum = args(0)
        maximum = args(1)
    End Sub

    Friend Shared Function PointValues(value As Object) As Double()
        ' Array elements are each converted with CDbl; any other value must expose X, Y and Z.
        If TypeOf value Is Array Then Return CType(value, System.Array).Cast(Of Object)().Select(Function(x) CDbl(x)).ToArray()
        Return New Double() {CDbl(value.X), CDbl(value.Y), CDbl(value.Z)}
    End Function

    '''<summary>객체의 Coordinates에서 정점을 NTS 좌표로 뽑습니다. stride는 정점 하나가 차지하는 실수 개수입니다.</summary>
    Friend Shared Function Vertices(entity As Object, stride As Integer) As List(Of NetTopologySuite.Geometries.Coordinate)
        Dim value As Object = entity.Coordinates
        Dim points As List(Of NetTopologySuite.Geometries.Coordinate) = New List(Of NetTopologySuite.Geometries.Coordinate)()

        If TypeOf value Is Array Then
            Dim values As Double() = PointValues(value)

            ' Integer division drops a trailing partial vertex and Z is ignored, e.g.
            ' {0,0,5,0,5,5} gives three points with stride 2 but (0,0) and (0,5) with stride 3.
            For index As Integer = 0 To values.Length \ stride - 1

                points.Add(New NetTopologySuite.Geometries.Coordinate(values(index * stride), values(index * stride + 1)))
            Next
        Else

            ' A non-array value is enumerated as a sequence of point objects.
            For Each vertex In value

                Dim values As Double() = PointValues(vertex)
                points.Add(New NetTopologySuite.Geometries.Coordinate(values(0), values(1)))
            Next
        End If

        Return points
    End Function

    '''<summary>글자의 위치 기준점입니다. 정렬 값이 0, 3, 5이면 삽입점을, 그 밖에는 정렬점을 돌려줍니다.</summary>
    Friend Shared Function TextLocation(entity As Object) As Object
        ' Interop entities read a single Alignment value; other objects read horizontal and
        ' vertical alignment separately.
        If TypeOf entity Is Autodesk.AutoCAD.Interop.Common.IAcadEntity Then
            Select Case CInt(entity.Alignment)
                Case 0, 3, 5
                    Return entity.InsertionPoint
            End Select

            Return entity.TextAlignmentPoint
        End If

        Dim horizontal As Integer = CInt(entity.HorizontalAlignment)
        ' The insertion point is returned only when the vertical value is 0 and the horizontal
        ' value is 0, 3 or 5.
        If CInt(entity.VerticalAlignment) = 0 Then
            Select Case horizontal
                Case 0, 3, 5
                    Return entity.InsertionPoint
            End Select
        End If

        Return entity.TextAlignmentPoint
    End Function

End Class
