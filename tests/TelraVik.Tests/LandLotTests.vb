Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports TelraVik.RibbonAddIn

''' <summary>
''' 용지조서 작성 (and CAD 지번 추출) started as the add-in starts them in the Excel host, behind the
''' licence check; file dialogs are answered as a user types a name and presses the button.
''' </summary>
<Collection("process")>
Public Class LandLotTests

    <Fact>
    Public Sub ReportSplitsTheDraftByOwnershipAndSumsItByLandUse()
        Using mode As New TestMode()
            Dim session As New HostSession()
            session.Run({}, Async Function(host)
                                Dim draft = WriteDraft(host.App, Path.Combine(mode.Root, "draft.xlsx"))
                                Dim target = Path.Combine(mode.Root, "report.xlsx")
                                Dim result = Await Report(host, session, draft, target)
                                Assert.StartsWith("새 성과품을 저장했습니다." & Environment.NewLine & "검토 기록 3건", session.Messages.Last())
                                Assert.Equal({"1.용지조서총괄", "2.용지조서총괄국유지", "3.용지조서총괄사유지", "산정내역", "원본_지번조서목록", "원본_CAD면적검토",
                                              "용지조서", "국유지_용지조서", "사유지_용지조서", "사유지(전체편입)", "사유지(부분편입)", "검토목록", "작성정보"},
                                             result.Worksheets.Cast(Of Worksheet)().Select(Function(s) s.Name))
                                Dim rows = Values(result, "산정내역", "A2:R5")
                                Assert.Equal({"좌1", "좌2", "우1", "우2"}, Column(rows, 1))
                                Assert.Equal({"7", "12-3", "산5", "8-1"}, Column(rows, 5))
                                Assert.Equal("군북면", rows(1, 3))
                                Assert.Equal({550.0, 0.0, 10.0, 1.0}, Column(rows, 15))
                                Assert.Equal({"일부편입", "전부편입", "전부편입", "전부편입"}, Column(rows, 16))
                                ' Each report sheet takes its own parcels: 국유지 12-3, 사유지 7 (partly) and 산5 (wholly).
                                Assert.Equal({"12-3", Nothing}, Column(Values(result, "국유지_용지조서", "E3:E4"), 1))
                                Assert.Equal({"7", "산5"}, {Values(result, "사유지_용지조서", "E3:P3")(1, 1), Values(result, "사유지_용지조서", "E3:P3")(1, 12)})
                                Assert.Equal({"산5", 3000.0, 900000.0, 2700000.0}, Values(result, "사유지(전체편입)", "E3:M3").Cast(Of Object)().Where(Function(v, i) {0, 6, 7, 8}.Contains(i)))
                                Assert.Equal("7", Values(result, "사유지(부분편입)", "E3")(1, 1))
                                ' Summaries: 과,구,답,대,도,목,전,창,천 then 임 (E..N), 계 in O; totals at row 19.
                                Assert.Equal({639.0, 4.0}, Column(Values(result, "1.용지조서총괄", "O19:O20"), 1))
                                Assert.Equal({200.0, 100.0, 39.0, 300.0}, {"G", "H", "K", "N"}.Select(Function(c) Values(result, "1.용지조서총괄", c & "19")(1, 1)))
                                Assert.Equal({200.0, 1.0}, Column(Values(result, "2.용지조서총괄국유지", "O19:O20"), 1))
                                Assert.Equal({400.0, 2.0}, Column(Values(result, "3.용지조서총괄사유지", "O19:O20"), 1))
                                ' The missing owner and the unclassified parcel are listed, then the CAD review note.
                                Dim review = Values(result, "검토목록", "A2:E4")
                                Assert.Equal({"목록 필지", "목록 필지", "CAD 검토 필요"}, Column(review, 1))
                                Assert.Contains("소유자 누락", CStr(review(1, 5)))
                                Assert.Contains("소유구분 확인: 미확인", CStr(review(2, 5)))
                                Assert.Equal("필지 안 지번 없음", review(3, 5))
                                Assert.True(File.Exists(target))
                            End Function)
        End Using
    End Sub

    <Fact>
    Public Sub ReportRefusesAListOfAnotherLayoutAndSavingOverTheDraft()
        Using mode As New TestMode()
            Dim session As New HostSession()
            session.Run({}, Async Function(host)
                                Dim other = WriteDraft(host.App, Path.Combine(mode.Root, "other.xlsx"), "예정지")
                                Assert.Null(Await Report(host, session, other, Path.Combine(mode.Root, "report.xlsx")))
                                Assert.Equal("LandLot 작성 실패: CAD 목록의 2행 헤더 형식이 다릅니다.", session.Messages.Last())
                                Dim draft = WriteDraft(host.App, Path.Combine(mode.Root, "draft.xlsx"))
                                Assert.Null(Await Report(host, session, draft, draft))
                                Assert.Equal("LandLot 작성 실패: 원본 파일에는 저장할 수 없습니다.", session.Messages.Last())
                                Assert.False(File.Exists(Path.Combine(mode.Root, "report.xlsx")))
                            End Function)
        End Using
    End Sub

    ''' <summary>
    ''' A draft as CAD 지번 추출 saves it, with what the user fills in afterwards: 지적 (G), address
    ''' (L), owner (M), ownership (N) and a price column (O).
    ''' </summary>
    Friend Shared Function WriteDraft(app As Microsoft.Office.Interop.Excel.Application, file As String, Optional areaKind As String = "하천구역") As String
        Dim book = app.Workbooks.Add(XlWBATemplate.xlWBATWorksheet)
        Dim list = CType(book.Worksheets(1), Worksheet)
        list.Name = "지번조서목록"
        list.Range("A2:O2").Value2 = Row("구분", "시.군", "구.면", "동.리", "번지", "지목", "지적", areaKind, "예정지", "폐천", "홍수관리", "주소", "성명", "소유구분", "개별공시지가")
        list.Range("A3:O6").Value2 = Rows(
            {"좌1", "함안군", "군분면", "하림리", "7", "대", 650.0, 100.0, Nothing, Nothing, Nothing, "경남 함안군 1", "김철수", "사유지", 10000.0},
            {"좌2", "함안군", "군분면", "하림리", "12-3", "답", 200.0, 200.0, Nothing, Nothing, Nothing, "경남 함안군 2", Nothing, "국유지", 5000.0},
            {"우1", "함안군", "군분면", "하림리", "산5", "임", 310.0, 300.0, Nothing, Nothing, Nothing, "경남 함안군 3", "이영희", "사유지", 3000.0},
            {"우2", "함안군", "군분면", "하림리", "8-1", "전", 40.0, 39.0, Nothing, Nothing, Nothing, "경남 함안군 4", "박민수", "미확인", 20000.0})
        Dim review = CType(book.Worksheets.Add(, list), Worksheet)
        review.Name = "CAD면적검토"
        review.Range("A2:K2").Value2 = Row("지번", "지목", "도형 전체면적", "편입면적", "잔여면적", "편입구분", "검토사항", "목록대조", "필지 레이어", "객체 경로", "공부면적")
        review.Range("A3:J7").Value2 = Rows(
            {Nothing, Nothing, 100.0, 100.0, 0.0, "전부편입", "필지 안 지번 없음", "미대조", "PARCEL", "3B6"},
            {"7", "대", 600.0, 100.0, 500.0, "일부편입", Nothing, "미대조", "PARCEL", "4C0/1F"},
            {"12-3", "답", 200.0, 200.0, 0.0, "전부편입", Nothing, "미대조", "PARCEL", "3B1"},
            {"산5", "임", 300.0, 300.0, 0.0, "전부편입", Nothing, "미대조", "PARCEL", "3B2"},
            {"8-1", "전", 39.269, 39.269, 0.0, "전부편입", Nothing, "미대조", "PARCEL", "3B4"})
        book.SaveAs(file, XlFileFormat.xlOpenXMLWorkbook)
        book.Close(False)
        Return file
    End Function

    ''' <summary>Runs 용지조서 작성 on the draft, saving to target, and returns the report it leaves open.</summary>
    Friend Shared Async Function Report(host As ExcelHost, session As HostSession, draft As String, target As String) As Task(Of Workbook)
        Dim before = session.Messages.Count
        Using source = FileDialog("CAD 지번조서 결과 선택", draft), destination = FileDialog("새 LandLot 성과품 저장", target)
            DirectCast(host.AddIn, ThisAddIn).StartLandLotReport()
            Await Until(Function() session.Messages.Count > before AndAlso Not Queued(host, "landLotReportQueued"))
        End Using
        Return host.App.Workbooks.Cast(Of Workbook)().FirstOrDefault(Function(b) b.FullName = target)
    End Function

    ''' <summary>
    ''' Answers the file dialog with this title, each time it opens, with the file name, once Mono's
    ''' dialog has listed its folder (closing it sooner kills the process from the listing thread).
    ''' Mono falls back to the desktop when the folder it remembers is gone, and refuses any name
    ''' while that folder is missing too; a user's desktop exists.
    ''' </summary>
    Friend Shared Function FileDialog(title As String, file As String) As IDisposable
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
        Dim answer As New Timer() With {.Interval = 50}
        AddHandler answer.Tick, Sub()
                                    For Each dialog In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso f.Text = title AndAlso Not Listing(f)).ToList()
                                        Controls(dialog).OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                                        ' Asked whether to replace the file, the user confirms; the question comes inside the click.
                                        Dim form = dialog
                                        dialog.BeginInvoke(New MethodInvoker(Sub() System.Windows.Forms.Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Owner Is form)?.AcceptButton.PerformClick()))
                                        dialog.AcceptButton.PerformClick()
                                    Next
                                End Sub
        answer.Start()
        Return answer
    End Function

    ''' <summary>Completes once the condition holds, checked between the host's messages; fails after a minute.</summary>
    Friend Shared Function Until(condition As Func(Of Boolean)) As Task
        Dim done As New TaskCompletionSource(Of Boolean)()
        Dim deadline = Date.Now.AddMinutes(1)
        Dim poll As New Timer() With {.Interval = 50}
        AddHandler poll.Tick, Sub()
                                  If condition() Then
                                      done.TrySetResult(True)
                                  ElseIf Date.Now > deadline Then
                                      done.TrySetException(New TimeoutException())
                                  Else
                                      Return
                                  End If
                                  poll.Dispose()
                              End Sub
        poll.Start()
        Return done.Task
    End Function

    ''' <summary>Whether the add-in's job is still queued or running; it ends after its last message.</summary>
    Friend Shared Function Queued(host As ExcelHost, flag As String) As Boolean
        Return CBool(GetType(ThisAddIn).GetField(flag, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(host.AddIn))
    End Function

    Private Shared Function Listing(dialog As Form) As Boolean
        Const Hidden = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim owner = dialog.GetType().GetField("owner", Hidden)?.GetValue(dialog)
        Dim files = If(TypeOf owner Is System.Windows.Forms.FileDialog, GetType(System.Windows.Forms.FileDialog).GetField("vfs", Hidden)?.GetValue(owner), Nothing)
        Dim worker = TryCast(files?.GetType().GetField("worker", Hidden)?.GetValue(files), Threading.Thread)
        Return worker IsNot Nothing AndAlso worker.IsAlive
    End Function

    Private Shared Function Controls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    Private Shared Function Values(book As Workbook, sheet As String, address As String) As Object(,)
        Dim value = CType(book.Worksheets(sheet), Worksheet).Range(address).Value2
        If TypeOf value Is Object(,) Then Return CType(value, Object(,))
        Dim one(1, 1) As Object
        one(1, 1) = value
        Return one
    End Function

    Private Shared Function Column(values As Object(,), index As Integer) As Object()
        Return Enumerable.Range(1, values.GetLength(0)).Select(Function(r) values(r, index)).ToArray()
    End Function

    Private Shared Function Row(ParamArray values As Object()) As Object(,)
        Return Rows(values)
    End Function

    Private Shared Function Rows(ParamArray values As Object()()) As Object(,)
        Dim result(values.Length - 1, values(0).Length - 1) As Object
        For r = 0 To values.Length - 1
            For c = 0 To values(r).Length - 1
                result(r, c) = values(r)(c)
            Next
        Next
        Return result
    End Function
End Class
