Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports TelraVik.RibbonAddIn

''' <summary>
''' 토적표 작성 (the ribbon's MASS workflow) and CAD 수량표 가져오기 with the CAD stand-in's drawing,
''' in the Excel host behind the licence check; dialogs are answered as a user would.
''' </summary>
<Collection("process")>
Public Class CadEarthworkTests
    Private Shared ReadOnly LegacyHeaders As New Dictionary(Of String, String) From {
        {"A1", "측점"}, {"D1", "거리"}, {"E1", "흙쌓기"}, {"F2", "토사DZ"}, {"G2", "토사DT"}, {"H2", "리핑암"},
        {"I2", "발파암"}, {"J2", "답"}, {"K2", "답외"}, {"L2", "성토부"}, {"M2", "절토부"}, {"N2", "줄떼"},
        {"O2", "거적떼"}, {"P1", "층따기"}, {"Q1", "법면다짐"}, {"R1", "벌목"}, {"S1", "벌개재근"}, {"T1", "측구"},
        {"T2", "터파기"}, {"U2", "되메우기"}, {"V2", "둑쌓기"}, {"W1", "호안길이"}, {"X1", "사석부설"}, {"Y1", "필터매트"}}

    <Fact>
    Public Sub EarthworkTableCopiesTheSheetsThenWritesVolumesHaulAndAZeroBalance()
        Using mode As New TestMode()
            Dim session As New HostSession()
            session.Run({HostSession.MainWorkbook(mode.Root)},
                Function(host)
                    Dim source = LegacyBook(host.App, {
                        New Object() {3, "+", 10, 0, 12.5, 3, 0, 0, 0, 10, 0, 0, 0, 0, 0, 1.2},
                        New Object() {4, "+", 0, 30, 20, 4.5, 0, 0.7, 0, 12, 0, 0, 0, 0, 0, 2},
                        New Object() {5, "+", 0, 40, 0, 30}})
                    RunEarthwork(host)
                    Assert.StartsWith("제공 양식을 복사했습니다.", session.Messages.Last())
                    Dim copy = host.App.ActiveWorkbook
                    Assert.Equal({"토적(단면적)", "산출설정"}, Names(copy))
                    Assert.Equal({"토적(단면적)"}, Names(source))

                    Dim settings = CType(copy.Worksheets("산출설정"), Worksheet)
                    settings.Range("B12").Value2 = 2
                    RunEarthwork(host)
                    Assert.Equal("빈 수량 승인은 0 또는 1입니다.", session.Messages.Last())

                    settings.Range("B12").Value2 = 0
                    session.Buttons("[") = "OK"
                    RunEarthwork(host)
                    Assert.StartsWith("수량산출서·토적(체적)·Mass·토공유동·누가토량도를 작성하고", session.Messages.Last())
                    Dim output = host.App.ActiveWorkbook
                    Assert.Equal({"토적(단면적)", "산출설정", "수량산출서", "Mass", "토적(체적)", "토공유동", "계산검토", "누가토량도"}, Names(output))
                    Dim volumes = CType(output.Worksheets("토적(체적)"), Worksheet)
                    Assert.Equal({487.5, 112.5, 10.5, 66.0, 48.0}, {"E4", "F4", "H4", "J4", "P4"}.Select(Function(a) Math.Round(CDbl(volumes.Range(a).Value2), 4)))
                    Assert.Equal(690.0, CDbl(volumes.Range("F5").Value2), 6)
                    Dim mass = CType(output.Worksheets("Mass"), Worksheet)
                    Assert.Equal({155.7, 541.6667, -385.9667, 726.0, 444.4444, -104.4111}, {"E2", "F2", "J2", "E3", "F3", "J3"}.Select(Function(a) Math.Round(CDbl(mass.Range(a).Value2), 4)))
                    Dim haul = CType(CType(output.Worksheets("토공유동"), Worksheet).Range("A2:F5").Value2, Object(,))
                    Assert.Equal({"종방향 이동", "4+0~5+0", "3+10~4+0", "281.5556", "35"}, {haul(1, 2), haul(1, 3), haul(1, 4), Math.Round(CDbl(haul(1, 5)), 4).ToString(), haul(1, 6).ToString()})
                    Assert.Equal({"부족토", "재사용 제외", "재사용 제외"}, {haul(2, 2), haul(3, 2), haul(4, 2)})
                    Assert.Equal({104.4111, 81.3, 66.0}, {2, 3, 4}.Select(Function(r) Math.Round(CDbl(haul(r, 5)), 4)))
                    Dim check = CType(output.Worksheets("계산검토"), Worksheet)
                    Assert.Same(check, host.App.ActiveSheet)
                    Assert.Equal({0.0, 0.0}, {Math.Round(CDbl(check.Range("B2").Value2), 6), Math.Round(CDbl(check.Range("B3").Value2), 6)})
                    Assert.Equal({"일치", "일치", "현재 입력과 일치"}, {check.Range("C2").Value2, check.Range("C3").Value2, check.Range("C10").Value2})
                    Return Task.CompletedTask
                End Function)
        End Using
    End Sub

    ''' <summary>The ribbon's MASS action, which the hidden tab cannot reach here.</summary>
    Private Shared Sub RunEarthwork(host As ExcelHost)
        Dim workflow = GetType(ThisAddIn).Assembly.GetType("TelraVik.RibbonAddIn.EarthworkWorkbook")
        workflow.GetMethod("Run", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {host.App, Nothing})
    End Sub

    ''' <summary>A new book whose 토적(단면적) sheet has the legacy 25-column headers and these rows (A, B, C, D, E...).</summary>
    Private Shared Function LegacyBook(app As Microsoft.Office.Interop.Excel.Application, rows As Object()()) As Workbook
        Dim book = app.Workbooks.Add()
        Dim sheet = CType(book.Worksheets(1), Worksheet)
        sheet.Name = "토적(단면적)"
        For Each header In LegacyHeaders
            sheet.Range(header.Key).Value2 = header.Value
        Next
        Dim data(rows.Length - 1, 24) As Object
        For r = 0 To rows.Length - 1
            For c = 0 To 24
                data(r, c) = If(c < rows(r).Length, rows(r)(c), 0)
            Next
        Next
        sheet.Range("A3:Y" & rows.Length + 2).Value2 = data
        Return book
    End Function

    Private Shared Function Names(book As Workbook) As String()
        Return book.Worksheets.Cast(Of Worksheet)().Select(Function(s) s.Name).ToArray()
    End Function
End Class
