' Loads a catalog of extra quantity templates from an embedded XML resource and builds a new
' workbook from one chosen template. RequiredSheets widens the user's chosen sheets to include
' every sheet they depend on. CreateWorkbook writes the template bytes to a hidden temporary file
' beside the output and deletes every sheet outside that set. It then saves, moves or replaces the
' result onto the output path, and opens it. Excel's alert, event and automation security settings
' are changed for the build and restored in a Finally block. Run only forwards to
' AdditionalQuantitySelection.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Xml.Linq

Friend NotInheritable Class AdditionalQuantityWorkflow

    Friend Shared Function ReadCatalog() As List(Of QuantityTemplateWorkflow.Entry)

        ' The resource name must match the embedded name exactly, and a Nothing stream means the
        ' catalog is not embedded, hence the check.
        Using stream As Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("AdditionalQuantityCatalog.xml")

            If stream Is Nothing Then

                Throw New InvalidOperationException("추가 공종 양식 목록이 없습니다.")

            End If

            Dim root As XElement = XDocument.Load(stream).Root

            ' Attributes that are absent become Nothing through the XAttribute string conversion,
            ' so entries are not validated here.
            Return root.Elements("template").
                Select(Function(x) New QuantityTemplateWorkflow.Entry With {
                    .Id = CStr(x.Attribute("id")),
                    .Facility = CStr(x.Attribute("facility")),
                    .Form = CStr(x.Attribute("form")),
                    .Size = CStr(x.Attribute("size")),
                    .Resource = CStr(x.Attribute("resource")),
                    .Sha256 = CStr(x.Attribute("sha256")),
                    .Sheets = x.Elements("sheet").Select(Function(s) s.Value).ToList(),
                    .Dependencies = x.Elements("dependency").
                        Select(Function(d) New QuantityTemplateWorkflow.Dependency With {
                            .Sheet = CStr(d.Attribute("sheet")),
                            .Source = CStr(d.Attribute("source"))
                        }).ToList()
                }).ToList()

        End Using

    End Function

    Friend Shared Sub Run(app As Microsoft.Office.Interop.Excel.Application, facility As String)

        AdditionalQuantitySelection.Run(app, facility)

    End Sub

    Friend Shared Function RequiredSheets(item As QuantityTemplateWorkflow.Entry, chosen As List(Of String)) As HashSet(Of String)

        ' Chosen sheets must be non-empty and each registered in item.Sheets, which later
        ' guarantees chosen(0) survives the sheet deletion.
        If chosen.Count = 0 OrElse chosen.Any(Function(n) Not item.Sheets.Contains(n)) Then

            Throw New ArgumentException("등록된 산출근거를 선택해 주세요.")

        End If

        Dim need As New HashSet(Of String)(chosen, StringComparer.Ordinal)

        ' Repeats passes until one adds nothing, so dependency chains resolve in any listing
        ' order. With chosen {A} and dependencies B→C then A→B, pass one adds B, pass two adds C,
        ' and pass three stops. Cycles end because Add returns False for names already present.
        Dim grew As Boolean = True

        While grew

            grew = False

            For Each d As QuantityTemplateWorkflow.Dependency In item.Dependencies

                If need.Contains(d.Sheet) AndAlso need.Add(d.Source) Then grew = True

            Next

        End While

        Return need

    End Function

    Friend Shared Function CreateWorkbook(app As Microsoft.Office.Interop.Excel.Application,
            item As QuantityTemplateWorkflow.Entry,
            outputPath As String,
            chosen As List(Of String)) As Microsoft.Office.Interop.Excel.Workbook

        ' Macro-enabled output is used only for template e005 with 자연석헐기 chosen, and outputPath
        ' must carry the matching extension.
        Dim macroTemplate As Boolean = item.Id = "e005" AndAlso chosen.Contains("자연석헐기")
        Dim extension As String = If(macroTemplate, ".xlsm", ".xlsx")

        If Not String.Equals(Path.GetExtension(outputPath), extension, StringComparison.OrdinalIgnoreCase) Then

            Throw New ArgumentException($"{extension} 파일로 저장해 주세요.")

        End If

        ' Refuses a path already open in this Excel instance, since replacing it on disk would
        ' fail or detach that window.
        For Each wb As Microsoft.Office.Interop.Excel.Workbook In app.Workbooks

            If String.Equals(wb.FullName, outputPath, StringComparison.OrdinalIgnoreCase) Then

                Throw New InvalidOperationException("같은 이름의 파일이 열려 있습니다. 다른 이름으로 저장해 주세요.")

            End If

        Next

        Dim need As HashSet(Of String) = RequiredSheets(item, chosen)

        Dim template As Byte() = AdditionalIntegratedLayout.ReadReadyTemplate(item)

        ' The working copy sits in the output's directory under a dot-prefixed GUID name, so the
        ' later Replace or Move stays on one volume. An e005 copy always starts as .xlsm, even
        ' when the final file is .xlsx.
        Dim workingPath As String = Path.Combine(Path.GetDirectoryName(outputPath), "." & Guid.NewGuid().ToString("N") & If(item.Id = "e005", ".xlsm", ".xlsx"))

        Dim replaceSource As String = Nothing

        Dim oldDisplayAlerts As Boolean = app.DisplayAlerts

        Dim oldEnableEvents As Boolean = app.EnableEvents

        ' AutomationSecurity is read and written through late binding; 3 is
        ' msoAutomationSecurityForceDisable, so template macros stay off while it is opened.
        Dim oldSecurity = app.GetType().InvokeMember(
            "AutomationSecurity",
            Reflection.BindingFlags.GetProperty,
            Nothing,
            app,
            Nothing)

        Dim book As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try

            app.DisplayAlerts = False

            app.EnableEvents = False

            app.GetType().InvokeMember(
                "AutomationSecurity",
                Reflection.BindingFlags.SetProperty,
                Nothing,
                app,
                New Object() {3})

            File.WriteAllBytes(workingPath, template)

            book = app.Workbooks.Open(workingPath, 0, False)

            ' Walks backwards because deleting a sheet shifts the indexes of later ones;
            ' DisplayAlerts is off so Delete does not prompt.
            For i As Integer = book.Worksheets.Count To 1 Step -1

                Dim ws As Microsoft.Office.Interop.Excel.Worksheet = CType(book.Worksheets(i), Microsoft.Office.Interop.Excel.Worksheet)

                If Not need.Contains(ws.Name) Then ws.Delete()

            Next

            CType(book.Worksheets(chosen(0)), Microsoft.Office.Interop.Excel.Worksheet).Activate()

            If item.Id <> "e005" AndAlso item.Id <> "e016" Then AdditionalInputCarry.KeepSelectedBaseline(book, chosen)

            ' Activated again so the saved file opens on the first chosen sheet whatever
            ' KeepSelectedBaseline leaves active.
            CType(book.Worksheets(chosen(0)), Microsoft.Office.Interop.Excel.Worksheet).Activate()

            app.CalculateFullRebuild()

            ' An e005 copy without the macro sheet is re-saved as a plain .xlsx under a new
            ' temporary name; other templates save in place.
            If item.Id = "e005" AndAlso Not macroTemplate Then

                replaceSource = Path.Combine(Path.GetDirectoryName(outputPath), "." & Guid.NewGuid().ToString("N") & extension)

                book.SaveAs(replaceSource,
                    Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook)

            Else

                book.Save()

            End If

            ' The book must be closed to release the file before it is moved, and clearing the
            ' variable stops the Finally block from closing it twice.
            book.Close(False)

            book = Nothing

            Dim finalSource As String = If(replaceSource, workingPath)

            If File.Exists(outputPath) = True Then

                File.Replace(finalSource, outputPath, Nothing)

            Else

                File.Move(finalSource, outputPath)

            End If

            ' Security and events are restored before the final open, so the delivered workbook
            ' opens under the user's settings.
            app.GetType().InvokeMember(
                "AutomationSecurity",
                Reflection.BindingFlags.SetProperty,
                Nothing,
                app,
                New Object() {oldSecurity})

            app.EnableEvents = oldEnableEvents

            Dim created As Microsoft.Office.Interop.Excel.Workbook = app.Workbooks.Open(outputPath, 0)

            Return created

        Finally

            ' The nested Finally restores Excel's settings even if closing or deleting the
            ' temporary files throws.
            Try

                If book IsNot Nothing Then book.Close(False)

                If File.Exists(workingPath) = True Then File.Delete(workingPath)

                If replaceSource IsNot Nothing AndAlso File.Exists(replaceSource) = True Then File.Delete(replaceSource)

            Finally

                app.DisplayAlerts = oldDisplayAlerts

                app.EnableEvents = oldEnableEvents

                app.GetType().InvokeMember(
                    "AutomationSecurity",
                    Reflection.BindingFlags.SetProperty,
                    Nothing,
                    app,
                    New Object() {oldSecurity})

            End Try

        End Try

    End Function

End Class
