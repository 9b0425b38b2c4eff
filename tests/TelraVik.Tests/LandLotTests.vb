Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports TelraVik.RibbonAddIn

''' <summary>
''' CAD 지번 추출 on a drawing of the CAD stand-in and 용지조서 작성 on its draft, started as the
''' add-in starts them in the Excel host, behind the licence check; every window is answered as a
''' user answers it.
''' </summary>
<Collection("process")>
Public Class LandLotTests

    <Fact>
    Public Sub CadExtractionListsTheParcelsByZoneAndTheReportSplitsThemByOwnership()
        Using mode As New TestMode()
            ' Drawing writes the JSON drawing that this variable points to; the WSLAND test leaves
            ' it unset and passes its file to Extract instead.
            mode.SetVariable("CAD_STANDIN_DRAWING", Drawing(mode.Root))
            Dim session As New HostSession()
            session.Run({}, Async Function(host)
                                ' Extract answers every window and returns the draft it left open;
                                ' four list rows are expected and one review row, the parcel 3B6
                                ' whose label is not a lot number.
                                Dim draft = Await Extract(host, session, Path.Combine(mode.Root, "draft.xlsx"))
                                Assert.StartsWith("CAD 지번조서 초안을 저장했습니다." & vbCrLf & Path.Combine(mode.Root, "draft.xlsx") & vbCrLf & "목록 4행 / 검토 필요 1행", session.Messages.Last())
                                Assert.Equal({"지번조서목록", "CAD면적검토", "작성정보", "구역별면적검토"}, Names(draft))
                                ' 7 is the block's parcel, 100 of its 600 inside; 8-1 a half circle of radius 5 (39.27).
                                Dim list = Values(draft, "지번조서목록", "A3:H6")
                                ' In this order the upper side of the centre line y 20 is 좌 and
                                ' the lower side 우, and 1 is the part past the divider x 50: lot 7
                                ' at x 90–100 is 좌1 and 12-3 at x 10–30 is 좌2.
                                Assert.Equal({"좌1", "좌2", "우1", "우2"}, Column(list, 1))
                                Assert.Equal({"7", "12-3", "산5", "8-1"}, Column(list, 5))
                                Assert.Equal({"대", "답", "임", "전"}, Column(list, 6))
                                ' Column 8 holds whole numbers, so the half circle's 39.27 is
                                ' listed as 39, while the review sheet keeps 39.27.
                                Assert.Equal({100.0, 200.0, 300.0, 39.0}, Column(list, 8))
                                ' Row 1 carries the city, township and village that Extract types
                                ' into the settings form.
                                Assert.Equal({"함안군", "군분면", "하림리"}, {list(1, 2), list(1, 3), list(1, 4)})
                                Dim review = Values(draft, "CAD면적검토", "A3:J7")
                                ' The block's row names both the insert 4C0 and the polyline 1F
                                ' inside it; 3B6 appears here because its only text, 하천, gives no
                                ' lot number.
                                Assert.Equal({"3B6", "4C0/1F", "3B1", "3B2", "3B4"}, Column(review, 10))
                                ' Column 3 is the whole polygon: the block rectangle is 30 × 20 =
                                ' 600 before clipping, and the half circle is π × 5² / 2 ≈ 39.27.
                                Assert.Equal({100.0, 600.0, 200.0, 300.0, 39.27}, Column(review, 3).Select(Function(a) Math.Round(CDbl(a), 2)))
                                Assert.Equal({"전부편입", "일부편입", "전부편입", "전부편입", "전부편입"}, Column(review, 6))
                                Assert.Equal("필지 안 지번 없음", review(1, 7))
                                ' 산5 lies 200 in 우1 and 100 in 우2, and is listed on the first.
                                Dim zones = Values(draft, "구역별면적검토", "E3:G8")
                                ' 산5 takes two rows, 우1 with 200 (x 50–70) and 우2 with 100 (x
                                ' 40–50), so its areas are read from rows 2 and 3.
                                Assert.Equal({"좌2", "우1", "우2", "우2", "좌1", "좌1"}, Column(zones, 1))
                                ' Rounding to six places absorbs floating-point error in the
                                ' clipped areas.
                                Assert.Equal({200.0, 100.0}, {Math.Round(CDbl(zones(2, 2)), 6), Math.Round(CDbl(zones(3, 2)), 6)})
                                Assert.Equal({"대표", Nothing}, {zones(2, 3), zones(3, 3)})

                                ' The user fills in 지적, address, owner (one left out), ownership and a price column, and saves.
                                Dim sheet = CType(draft.Worksheets("지번조서목록"), Worksheet)
                                ' Select pairs each official area with its row (index 0 → row 3),
                                ' so G3:G6 receive 650, 200, 310 and 40.
                                For Each official In {650.0, 200.0, 310.0, 40.0}.Select(Function(a, i) Tuple.Create(a, i + 3))
                                    sheet.Cells(official.Item2, 7).Value2 = official.Item1
                                Next
                                ' Rows builds the 4 × 4 block that L3:O6 takes; 12-3 gets no
                                ' owner, and 8-1 gets the ownership 미확인.
                                sheet.Range("L3:O6").Value2 = Rows({"경남 함안군 1", "김철수", "사유지", 10000.0}, {"경남 함안군 2", Nothing, "국유지", 5000.0},
                                                                   {"경남 함안군 3", "이영희", "사유지", 3000.0}, {"경남 함안군 4", "박민수", "미확인", 20000.0})
                                ' O2 labels the price column, and the 3000 entered for 산5
                                ' reappears on 사유지(전체편입).
                                sheet.Range("O2").Value2 = "개별공시지가"
                                ' Report opens the draft from its path, so these entries count
                                ' only once saved.
                                draft.Save()

                                Dim target = Path.Combine(mode.Root, "report.xlsx")
                                Dim result = Await Report(host, draft.FullName, target)
                                ' The three records are the missing owner, the 미확인 ownership and
                                ' the CAD review note.
                                Assert.StartsWith("새 성과품을 저장했습니다." & Environment.NewLine & "검토 기록 3건", session.Messages.Last())
                                Assert.Equal({"1.용지조서총괄", "2.용지조서총괄국유지", "3.용지조서총괄사유지", "산정내역", "원본_지번조서목록", "원본_CAD면적검토", "원본_구역별면적검토",
                                              "용지조서", "국유지_용지조서", "사유지_용지조서", "사유지(전체편입)", "사유지(부분편입)", "검토목록", "작성정보"}, Names(result))
                                Dim computed = Values(result, "산정내역", "A2:R5")
                                Assert.Equal({"좌1", "좌2", "우1", "우2"}, Column(computed, 1))
                                Assert.Equal("군북면", computed(1, 3))
                                ' Column 15 is the official area less the CAD area: 650 − 100 =
                                ' 550, 200 − 200 = 0, 310 − 300 = 10 and 40 − 39 = 1, and only lot
                                ' 7 is 일부편입 in the next column.
                                Assert.Equal({550.0, 0.0, 10.0, 1.0}, Column(computed, 15))
                                Assert.Equal({"일부편입", "전부편입", "전부편입", "전부편입"}, Column(computed, 16))
                                ' Each report sheet takes its own parcels: 국유지 12-3, 사유지 7 (partly) and 산5 (wholly).
                                Assert.Equal({"12-3", Nothing}, Column(Values(result, "국유지_용지조서", "E3:E4"), 1))
                                Dim both = Values(result, "사유지_용지조서", "E3:P3")
                                ' Both private parcels fall on row 3, in column E and in column P.
                                Assert.Equal({"7", "산5"}, {both(1, 1), both(1, 12)})
                                Dim whole = Values(result, "사유지(전체편입)", "E3:M3")
                                ' Offsets 7 to 9 are K, L and M: the price 3000 from O5 sits in K,
                                ' and L is 300 × 3000 = 900000.
                                Assert.Equal({"산5", 3000.0, 900000.0, 2700000.0}, {whole(1, 1), whole(1, 7), whole(1, 8), whole(1, 9)})
                                Assert.Equal("7", Values(result, "사유지(부분편입)", "E3")(1, 1))
                                ' Summaries: 과,구,답,대,도,목,전,창,천 then 임 (E..N), 계 in O; totals at row 19.
                                Assert.Equal({639.0, 4.0}, Column(Values(result, "1.용지조서총괄", "O19:O20"), 1))
                                ' Category totals: 답 200 (12-3), 대 100 (7), 전 39 (8-1) and 임 300
                                ' (산5).
                                Assert.Equal({200.0, 100.0, 39.0, 300.0}, {"G", "H", "K", "N"}.Select(Function(c) Values(result, "1.용지조서총괄", c & "19")(1, 1)))
                                ' 국유지 holds only 12-3, and 사유지 holds 7 and 산5 (100 + 300 = 400);
                                ' 8-1, marked 미확인, is in neither.
                                Assert.Equal({200.0, 1.0}, Column(Values(result, "2.용지조서총괄국유지", "O19:O20"), 1))
                                Assert.Equal({400.0, 2.0}, Column(Values(result, "3.용지조서총괄사유지", "O19:O20"), 1))
                                ' The missing owner and the unclassified parcel are listed, then the CAD review note.
                                Dim listed = Values(result, "검토목록", "A2:E4")
                                Assert.Equal({"목록 필지", "목록 필지", "CAD 검토 필요"}, Column(listed, 1))
                                Assert.Contains("소유자 누락", CStr(listed(1, 5)))
                                Assert.Contains("소유구분 확인: 미확인", CStr(listed(2, 5)))
                                Assert.Equal("필지 안 지번 없음", listed(3, 5))
                                ' The report must also exist on disk, not only as an open
                                ' workbook.
                                Assert.True(File.Exists(target))
                            End Function)
        End Using
    End Sub

    <Fact>
    Public Sub WslandFileNumbersTheZonesInItsOwnDirectionAndTheReportCountsBlankOwnership()
        Using mode As New TestMode()
            Dim session As New HostSession()
            session.Run({}, Async Function(host)
                                ' No drawing variable is set here, and the parcels, labels and
                                ' sections all come from the file that Exchange writes.
                                Dim draft = Await Extract(host, session, Path.Combine(mode.Root, "draft.xlsx"), Exchange(mode.Root))
                                Assert.StartsWith("CAD 지번조서 초안을 저장했습니다.", session.Messages.Last())
                                ' REVERSE 0 numbers the sections from the upstream end (x 0).
                                Dim list = Values(draft, "지번조서목록", "A3:E4")
                                ' With REVERSE 0 the order flips from the drawing test: 12-3 at x
                                ' 10–30 is 좌1 and 3 at x 60–70 is 좌2.
                                Assert.Equal({"좌1", "좌2"}, Column(list, 1))
                                Assert.Equal({"12-3", "3"}, Column(list, 5))
                                ' 소유구분 is left blank for both.
                                Dim result = Await Report(host, draft.FullName, Path.Combine(mode.Root, "report.xlsx"))
                                ' Row 22 counts parcels whose ownership was never entered, and
                                ' both are blank, so D22 is 2.
                                Assert.Equal({"소유구분 미입력", 2.0}, {Values(result, "1.용지조서총괄", "A22")(1, 1), Values(result, "1.용지조서총괄", "D22")(1, 1)})
                            End Function)
        End Using
    End Sub

    <Fact>
    Public Sub CadExtractionStopsOnAnOpenBoundaryAndOnADrawingWithoutLotNumbers()
        Using mode As New TestMode()
            Dim session As New HostSession()
            session.Run({}, Async Function(host)
                                Const Failed = "CAD 지번조서를 완료하지 못했습니다." & vbCrLf
                                ' The boundary polyline is written open, so extraction stops at
                                ' the boundary stage.
                                mode.SetVariable("CAD_STANDIN_DRAWING", Drawing(mode.Root, closed:=False))
                                ' With a target of Nothing no draft is saved, and Extract's result
                                ' is not used.
                                Await Extract(host, session, Nothing)
                                Assert.Equal(Failed & "단계: 하천구역 경계 형상 읽기" & vbCrLf & "미폐합 폴리선입니다. 원본에서 폐합 상태를 확인하세요.", session.Messages.Last())
                                ' Without the LOTNO texts the drawing still has parcels, but no
                                ' lot labels.
                                mode.SetVariable("CAD_STANDIN_DRAWING", Drawing(mode.Root, labels:=False))
                                Await Extract(host, session, Nothing)
                                ' Only the start and end of the message are fixed; the text
                                ' between them is not checked.
                                Assert.StartsWith(Failed & "단계: CAD 객체 읽기: ", session.Messages.Last())
                                Assert.EndsWith(vbCrLf & "필지 폴리선 또는 '123-4 답' 형식의 지번 문자를 찾지 못했습니다. 외부참조가 로드되었는지 확인하세요.", session.Messages.Last())
                            End Function)
        End Using
    End Sub

    <Fact>
    Public Sub ReportRefusesAListOfAnotherLayoutAndSavingOverTheDraft()
        Using mode As New TestMode()
            mode.SetVariable("CAD_STANDIN_DRAWING", Drawing(mode.Root))
            Dim session As New HostSession()
            session.Run({}, Async Function(host)
                                Dim draft = Await Extract(host, session, Path.Combine(mode.Root, "draft.xlsx"))
                                Dim list = CType(draft.Worksheets("지번조서목록"), Worksheet)
                                ' Any other H2 header makes the layout check reject the list; no
                                ' report opens, so Report returns Nothing.
                                list.Range("H2").Value2 = "예정지"
                                draft.Save()
                                Assert.Null(Await Report(host, draft.FullName, Path.Combine(mode.Root, "report.xlsx")))
                                Assert.Equal("LandLot 작성 실패: CAD 목록의 2행 헤더 형식이 다릅니다.", session.Messages.Last())
                                ' Putting 하천구역 back restores the accepted layout, so the next
                                ' refusal comes from the target alone.
                                list.Range("H2").Value2 = "하천구역"
                                draft.Save()
                                ' The user confirms replacing the draft; the job still refuses it.
                                session.Buttons("""" & draft.FullName & """") = "OK"
                                Await Report(host, draft.FullName, draft.FullName)
                                Assert.Equal("LandLot 작성 실패: 원본 파일에는 저장할 수 없습니다.", session.Messages.Last())
                                ' Neither refused run may leave report.xlsx behind.
                                Assert.False(File.Exists(Path.Combine(mode.Root, "report.xlsx")))
                            End Function)
        End Using
    End Sub

    ''' <summary>
    ''' A boundary 100 × 40 split by a centre line along y 20 (upstream at x -10) and a divider at x
    ''' 50 into 좌1, 좌2, 우1, 우2; parcels on PARCEL with lot numbers on LOTNO: 12-3 (an MTEXT), 산5
    ''' across the divider, 8-1 a half circle, 7 in a block partly outside, and one without a number.
    ''' </summary>
    Private Shared Function Drawing(folder As String, Optional closed As Boolean = True, Optional labels As Boolean = True) As String
        ' The JSON is written with single quotes so it fits in VB literals, and they are swapped
        ' for double quotes when the file is saved; the handles are what Extract picks and what
        ' the review sheet reports.
        Dim entities As New List(Of String) From {
            "{'type':'AcDbPolyline','handle':'2A0','layer':'하천구역경계','points':[[0,0],[100,0],[100,40],[0,40]],'closed':" & closed.ToString().ToLowerInvariant() & "}",
            "{'type':'AcDbLine','handle':'2A1','layer':'중심선','from':[-10,20],'to':[110,20]}",
            "{'type':'AcDbLine','handle':'2A2','layer':'구분선','from':[50,-5],'to':[50,45]}",
            "{'type':'AcDbPolyline','handle':'3B1','layer':'PARCEL','points':[[10,25],[30,25],[30,35],[10,35]],'closed':true}",
            "{'type':'AcDbPolyline','handle':'3B2','layer':'PARCEL','points':[[40,5],[70,5],[70,15],[40,15]],'closed':true}",
            "{'type':'AcDbPolyline','handle':'3B4','layer':'PARCEL','points':[[20,2],[30,2]],'bulges':[0,1],'closed':true}",
            "{'type':'AcDbPolyline','handle':'3B6','layer':'PARCEL','points':[[60,25],[70,25],[70,35],[60,35]],'closed':true}",
            "{'type':'AcDbBlockReference','handle':'4C0','layer':'PARCEL','name':'LOT3','at':[90,30]}"}
        ' LOT3's polyline 1F is 30 × 20 at the block origin; inserted at (90, 30) it spans x
        ' 90–120 and y 30–50, so 10 × 10 = 100 lies inside the boundary.
        Dim block As New List(Of String) From {"{'type':'AcDbPolyline','handle':'1F','points':[[0,0],[30,0],[30,20],[0,20]],'closed':true}"}
        If labels Then
            ' The MTEXT value wraps 12-3 and 답 in formatting codes, and the doubled backslashes
            ' become single ones once the JSON is parsed.
            entities.AddRange({"{'type':'AcDbMText','handle':'5D1','layer':'LOTNO','text':'\\A1;12-3\\P답','at':[20,30]}",
                               "{'type':'AcDbText','handle':'5D2','layer':'LOTNO','text':'산5 임','at':[55,10]}",
                               "{'type':'AcDbText','handle':'5D4','layer':'LOTNO','text':'8-1 전','at':[25,4]}",
                               "{'type':'AcDbText','handle':'5D5','layer':'LOTNO','text':'하천','at':[65,30]}"})
            ' Lot 7's label sits inside the block at (15, 15), within 1F.
            block.Add("{'type':'AcDbText','handle':'20','layer':'LOTNO','text':'7 대','at':[15,15]}")
        End If
        ' Both flags go into the name as True or False, so each variant writes its own file.
        Dim file = Path.Combine(folder, "하천구역" & closed & labels & ".json")
        IO.File.WriteAllText(file, ("{'entities':[" & String.Join(",", entities) & "],'blocks':[{'name':'LOT3','origin':[0,0],'entities':[" & String.Join(",", block) & "]}]}").Replace("'"c, """"c))
        Return file
    End Function

    ''' <summary>
    ''' The same boundary, centre line and divider as a WSLAND export that numbers from upstream
    ''' (REVERSE 0), with 12-3 upstream and 3 downstream on the left.
    ''' </summary>
    Private Shared Function Exchange(folder As String) As String
        ' Each record is a JSON array on its own line; UPSTREAM gives the same point (-9, 20) that
        ' Extract types in for the drawing.
        Dim records = {"[""WSLAND"",2,""UTF8"",""하천구역.dwg""]",
                       "[""BOUNDARY"",""2A0"",""하천구역경계"",[[0,0],[100,0],[100,40],[0,40]]]",
                       "[""CENTER"",[[-10,20],[110,20]]]", "[""UPSTREAM"",-9,20]", "[""REVERSE"",0]", "[""CUT"",[[50,-5],[50,45]]]",
                       "[""PARCEL"",""3B1"",""PARCEL"",1,[[10,25],[30,25],[30,35],[10,35]],""""]",
                       "[""PARCEL"",""3B6"",""PARCEL"",1,[[60,25],[70,25],[70,35],[60,35]],""""]",
                       "[""LABEL"",""5D1"",""LOTNO"",20,30,""12-3 답""]", "[""LABEL"",""5D5"",""LOTNO"",65,30,""3 전""]"}
        Dim file = Path.Combine(folder, "하천구역.wsland")
        ' END carries the count of records before it: the header plus nine data records, 10 here.
        IO.File.WriteAllLines(file, records.Concat({"[""END""," & records.Length & "]"}))
        Return file
    End Function

    ''' <summary>
    ''' CAD 지번 추출 as a user answers it, as far as the job goes: boundary 2A0, centre line 2A1, its
    ''' upstream end near (-9, 20), divider 2A2 (or the WSLAND file given), layers PARCEL and LOTNO in
    ''' 함안군 군분면 하림리, saved as target. Returns the draft it leaves open.
    ''' </summary>
    Private Shared Async Function Extract(host As ExcelHost, session As HostSession, target As String, Optional exchange As String = Nothing) As Task(Of Workbook)
        ' Prompts that begin with either text are answered OK, so the same helper serves both
        ' input paths.
        session.Buttons("현재 활성 도면으로 작성합니다.") = "OK"
        session.Buttons("전송 파일의 도면:") = "OK"
        ' The object window opens once for each pick, in this order: boundary, centre line and
        ' divider.
        Dim picks As New Queue(Of String)({"2A0", "2A1", "2A2"})
        DirectCast(host.AddIn, ThisAddIn).StartCadLandLot()
        ' The map covers windows from both input paths; Answer reacts only to the windows that
        ' open, and it returns once cadLandLotQueued is False.
        Await Answer(host, "cadLandLotQueued", New Dictionary(Of String, Action(Of Form)) From {
            {"CAD 지번조서 — 입력 선택", Sub(f) Press(f, If(exchange Is Nothing, "AutoCAD / CADian 2023 — 열린 도면 직접 연결", "WSLAND 전송 파일(*.wsland) 불러오기"))},
            {"WaterLisp WSLAND", Sub(f) HostSession.TypeFileName(f, exchange)},
            {"CAD 객체 선택", Sub(f)
                                 Dim list = f.Controls.OfType(Of ListBox)().Single()
                                 ' Each entry starts with its handle and a space, so 2A0 cannot
                                 ' match a longer handle; Single throws if the handle is missing
                                 ' or listed twice.
                                 list.SelectedItem = list.Items.Cast(Of Object)().Single(Function(e) e.ToString().StartsWith(picks.Peek() & " "))
                                 ' The queue advances only after a selection succeeds, so the next
                                 ' window gets the next handle.
                                 picks.Dequeue()
                                 Press(f, "확인(Enter)")
                             End Sub},
            {"CAD 점 지정", Sub(f)
                              ' The point (-9, 20) lies near the centre line's upstream end at
                              ' (-10, 20).
                              f.Controls.Find("X", True)(0).Text = "-9"
                              f.Controls.Find("Y", True)(0).Text = "20"
                              Press(f, "확인(Enter)")
                          End Sub},
            {"CAD 지번조서 설정", Sub(f)
                                  Field(Of ComboBox)(f, "필지 경계 레이어").SelectedItem = "PARCEL"
                                  Field(Of ComboBox)(f, "지번 문자 레이어").SelectedItem = "LOTNO"
                                  Field(Of TextBox)(f, "시.군").Text = "함안군"
                                  Field(Of TextBox)(f, "구.면").Text = "군분면"
                                  Field(Of TextBox)(f, "동.리").Text = "하림리"
                                  Press(f, "조서 작성")
                              End Sub},
            {"새 CAD 지번조서 저장", Sub(f) HostSession.TypeFileName(f, target)}})
        ' FirstOrDefault gives Nothing when no workbook was saved at target, as happens when the
        ' target is Nothing.
        Return host.App.Workbooks.Cast(Of Workbook)().FirstOrDefault(Function(b) b.FullName = target)
    End Function

    ''' <summary>Runs 용지조서 작성 on the draft, saving to target, and returns the report it leaves open.</summary>
    Private Shared Async Function Report(host As ExcelHost, draft As String, target As String) As Task(Of Workbook)
        DirectCast(host.AddIn, ThisAddIn).StartLandLotReport()
        Await Answer(host, "landLotReportQueued", New Dictionary(Of String, Action(Of Form)) From {
            {"CAD 지번조서 결과 선택", Sub(f) HostSession.TypeFileName(f, draft)},
            {"새 LandLot 성과품 저장", Sub(f) HostSession.TypeFileName(f, target)}})
        ' This is Nothing when the job refuses and saves no report, which the refusal test
        ' asserts.
        Return host.App.Workbooks.Cast(Of Workbook)().FirstOrDefault(Function(b) b.FullName = target)
    End Function

    ''' <summary>
    ''' Answers each window that opens, by the start of its title, until the add-in's job (queued
    ''' under the flag) has ended. A file dialog is answered once Mono's has listed its folder
    ''' (closing it sooner kills the process from the listing thread).
    ''' </summary>
    Private Shared Async Function Answer(host As ExcelHost, flag As String, answers As Dictionary(Of String, Action(Of Form))) As Task
        ' The loop ends once this private Boolean field on the add-in reads False.
        Dim queued = GetType(ThisAddIn).GetField(flag, BindingFlags.NonPublic Or BindingFlags.Instance)
        Do
            ' Until gets an Object: a visible matching Form that is not still listing files,
            ' Nothing to keep waiting while the flag is True, or an empty string once it is False;
            ' CObj gives the branches of If one type.
            Dim window = Await HostSession.Until(Function() If(CObj(System.Windows.Forms.Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso answers.Keys.Any(Function(k) f.Text.StartsWith(k)) AndAlso Not Listing(f))),
                                                             If(CBool(queued.GetValue(host.AddIn)), Nothing, "")))
            ' A non-Form result means the flag has cleared and no window is waiting.
            If TypeOf window IsNot Form Then Return
            ' The first key the title starts with is used, so dictionary order decides when two
            ' keys fit.
            answers.First(Function(a) CType(window, Form).Text.StartsWith(a.Key)).Value.Invoke(CType(window, Form))
        Loop
    End Function

    Private Shared Function Listing(dialog As Form) As Boolean
        Const Hidden = BindingFlags.NonPublic Or BindingFlags.Instance
        ' A form without an owner field gives Nothing here and counts as not listing.
        Dim owner = dialog.GetType().GetField("owner", Hidden)?.GetValue(dialog)
        Dim files = If(TypeOf owner Is System.Windows.Forms.FileDialog, GetType(System.Windows.Forms.FileDialog).GetField("vfs", Hidden).GetValue(owner), Nothing)
        ' Only a live worker thread on the dialog's vfs field makes this True.
        Dim worker = TryCast(files?.GetType().GetField("worker", Hidden).GetValue(files), Threading.Thread)
        Return worker IsNot Nothing AndAlso worker.IsAlive
    End Function

    ''' <summary>The control beside the label in the form's table of fields.</summary>
    Private Shared Function Field(Of T As Control)(form As Form, label As String) As T
        Dim caption = HostSession.Descendants(form).OfType(Of Label)().First(Function(l) l.Text = label)
        Dim table = CType(caption.Parent, TableLayoutPanel)
        ' The control in column 1 of the label's row is returned, and the cast throws if it is not
        ' a T.
        Return CType(table.GetControlFromPosition(1, table.GetPositionFromControl(caption).Row), T)
    End Function

    Private Shared Sub Press(form As Form, button As String)
        ' Buttons are matched on exact text, and First throws if the form has none.
        HostSession.Descendants(form).OfType(Of Button)().First(Function(b) b.Text = button).PerformClick()
    End Sub

    Private Shared Function Names(book As Workbook) As String()
        Return book.Worksheets.Cast(Of Worksheet)().Select(Function(s) s.Name).ToArray()
    End Function

    Private Shared Function Values(book As Workbook, sheet As String, address As String) As Object(,)
        ' Value2 gives a 1-based Object(,) for a range of several cells and a bare value for a
        ' single cell.
        Dim value = CType(book.Worksheets(sheet), Worksheet).Range(address).Value2
        If TypeOf value Is Object(,) Then Return CType(value, Object(,))
        ' The single value goes to (1, 1), the index that a read of several cells would use.
        Dim one(1, 1) As Object
        one(1, 1) = value
        Return one
    End Function

    Private Shared Function Column(values As Object(,), index As Integer) As Object()
        ' Rows run from 1 to GetLength(0) because Value2 arrays start at 1.
        Return Enumerable.Range(1, values.GetLength(0)).Select(Function(r) values(r, index)).ToArray()
    End Function

    Private Shared Function Rows(ParamArray values As Object()()) As Object(,)
        ' The width comes from the first row, and this 0-based block is what the Range.Value2
        ' assignment takes.
        Dim result(values.Length - 1, values(0).Length - 1) As Object
        For r = 0 To values.Length - 1
            For c = 0 To values(r).Length - 1
                result(r, c) = values(r)(c)
            Next
        Next
        Return result
    End Function
End Class
