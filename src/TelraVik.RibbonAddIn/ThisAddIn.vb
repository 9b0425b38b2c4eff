' Hosts the Excel add-in object that ties ribbon commands and workbook events to one named macro
' workbook. On each workbook activation it handles the start sheet and any ribbon collapse, runs
' an update check at most once per session, and shows or hides the custom ribbon tabs after a
' local and then a server license check. Server answers that arrive after a newer activation are
' discarded. Long ribbon-launched workflows and cell-edit reactions are queued onto the UI
' dispatcher behind per-workflow flags, so a repeat request is dropped while one is pending. The
' start sheet is refitted to the window whenever it is shown, resized or the ribbon changes, and
' its header and menu guide are rewritten without dirtying the workbook.
Imports System.Windows.Forms
Imports TelraVik.Common.TelraVik.Common
<Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObject(0),
 Global.System.Security.Permissions.PermissionSet(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    Public Sub OpenUserManual()
        OpenInstalledHelpFile("TelraVik_Manual.pdf")
    End Sub

    ''' <summary>
    ''' Does nothing unless the main workbook is active; unlike ShowStartScreen it neither rewrites
    ''' the header nor touches the ribbon or zoom.
    ''' </summary>
    Public Sub GoToMainScreen()
        Dim wb = Application.ActiveWorkbook
        If wb IsNot Nothing AndAlso wb.Name.Equals("TelraVik.xlsm", StringComparison.OrdinalIgnoreCase) Then
            DirectCast(wb.Worksheets("시작"), Microsoft.Office.Interop.Excel.Worksheet).Activate()
        End If
    End Sub

    Public Sub ToggleUserRibbon()
        ' ExecuteMso flips the minimized state, so the same call both collapses and expands the
        ' ribbon.
        CObj(Application).CommandBars.ExecuteMso("MinimizeRibbon")
        ' The user now owns the ribbon state, so OnStartSheetActivate stops re-expanding it on
        ' later sheet switches.
        ribbonCollapsedByStart = False
        Dim ws = TryCast(Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
        ' The ribbon height changes the visible area, so the start sheet is refitted when it is
        ' the active sheet.
        If IsMainScreen(ws) Then FitMainScreen(ws)
    End Sub

    ''' <summary>
    ''' All three checks must hold: sheet name, owning workbook name (case-insensitive) and the
    ''' layout marker in A1. An empty A1 becomes "" under CStr and fails the check.
    ''' </summary>
    Private Function IsMainScreen(sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        Return sheet IsNot Nothing AndAlso sheet.Name = "시작" AndAlso
            DirectCast(sheet.Parent, Microsoft.Office.Interop.Excel.Workbook).Name.Equals("TelraVik.xlsm", StringComparison.OrdinalIgnoreCase) AndAlso
            CStr(sheet.Range("A1").Value2) = "WS_MAIN_V2"
    End Function

    Private Sub FitMainScreen(sheet As Microsoft.Office.Interop.Excel.Worksheet)
        ' Select and Zoom below can raise window events that lead back here, so fittingMain stops
        ' the nested call instead of fitting twice.
        If fittingMain OrElse Not IsMainScreen(sheet) Then Exit Sub
        fittingMain = True
        Try
            sheet.Range("A1:V28").Select()
            ' Setting Zoom to True fits the current selection (A1:V28) into the window.
            Application.ActiveWindow.Zoom = True
            ' The fitted zoom is capped so a large window does not magnify the sheet, e.g. a
            ' fitted 140 becomes 100 while a fitted 85 stays 85.
            If CInt(Application.ActiveWindow.Zoom) > 100 Then Application.ActiveWindow.Zoom = 100
            ' Reselecting A1 and scrolling to row 1 and column 1 leave the sheet at its top-left
            ' corner after the fit selection.
            sheet.Range("A1").Select()
            Application.ActiveWindow.ScrollRow = 1
            Application.ActiveWindow.ScrollColumn = 1
            Application.ActiveWindow.DisplayGridlines = False
        Finally
            fittingMain = False
        End Try
    End Sub

    Private Sub OnMainWindowResize(wb As Microsoft.Office.Interop.Excel.Workbook, window As Microsoft.Office.Interop.Excel.Window)
        ' Uses the resized window's own active sheet, which need not belong to the active
        ' workbook.
        Dim ws = TryCast(window.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
        If IsMainScreen(ws) Then FitMainScreen(ws)
    End Sub

    Private Sub ShowStartScreen(wb As Microsoft.Office.Interop.Excel.Workbook)
        ' 파일이 바뀔 때 한 번만 사용자 화면으로 돌린다 (작업 흐름을 가로채지 않도록)
        If startShownFor = wb.FullName Then Exit Sub
        Try
            ' If the start sheet cannot be read, the Catch logs the error and startShownFor stays
            ' unchanged, so the next activation of this file tries again.
            Dim sheet = DirectCast(wb.Worksheets("시작"), Microsoft.Office.Interop.Excel.Worksheet)
            RefreshStartHeader(wb, sheet)
            ' The marker is set before activation and the ribbon changes, so a failure after this
            ' point is not retried for the same file.
            startShownFor = wb.FullName
            sheet.Activate()
            If myRibbon IsNot Nothing Then myRibbon.ActivateStartTab()
            ' 리본이 펼쳐져 있으면 시작 화면을 깔끔히 담기 위해 접는다
            Dim app As Object = Application
            ' The ribbon is collapsed only when it is expanded, and ribbonCollapsedByStart records
            ' that this method did it, so only that collapse is undone later.
            If Not CBool(app.CommandBars.GetPressedMso("MinimizeRibbon")) Then
                app.CommandBars.ExecuteMso("MinimizeRibbon")
                ribbonCollapsedByStart = True
            End If
            ' Runs last so the fit is measured with the ribbon already collapsed.
            FitMainScreen(sheet)
        Catch ex As Exception
            ServiceSettings.RecordTestEvent("start-screen=" & ex.Message)
        End Try
    End Sub

    ' B2(배지)와 N2(날짜)는 매번 갱신한다 — 스냅샷에 남아 있던 지난 값(지난해/오래된 버전)을 덮어쓴다.
    ' 버전은 상수, 날짜는 현재.
    ' 워크북 상태가 바뀌면 안 됨: 저장 없이 닫을 때 "저장하시겠습니까?" 확인창 유발
    Private Sub RefreshStartHeader(wb As Microsoft.Office.Interop.Excel.Workbook, sheet As Microsoft.Office.Interop.Excel.Worksheet)
        ' Saved is read before any cell is written so the clean/dirty state can be restored
        ' afterwards.
        Dim wasSaved = wb.Saved
        Try
            sheet.Range("B2").Value2 = "TelraVik v" & ProductVersion.Current
            ' The M and d formats give month and day without leading zeros.
            sheet.Range("N2").Value2 = Date.Today.ToString("yyyy년 M월 d일")
            RefreshStartMenuGuide(sheet)
        Finally
            ' A workbook that was already dirty is left dirty; only a clean one is marked saved
            ' again.
            If wasSaved Then wb.Saved = True
        End Try
    End Sub

    ''' <summary>
    ''' Writes a menu guide from the live ribbon XML: each tab label goes in column J, then each of
    ''' its groups on its own row with the group label in J and its button labels joined with " · "
    ''' in N.
    ''' </summary>
    Private Sub RefreshStartMenuGuide(sheet As Microsoft.Office.Interop.Excel.Worksheet)
        If myRibbon Is Nothing Then Exit Sub

        Dim ui As New System.Xml.XmlDocument()
        ' Only elements in the 2009/07 customUI namespace registered below match the queries, so
        ' tabs declared in another namespace produce no rows.
        ui.LoadXml(myRibbon.GetCustomUI(""))
        Dim xmlns As New System.Xml.XmlNamespaceManager(ui.NameTable)
        xmlns.AddNamespace("r", "http://schemas.microsoft.com/office/2009/07/customui")

        ' Rows start at 4 and grow by one per tab and per group; e.g. one tab with two groups
        ' writes rows 4, 5 and 6.
        Dim row = 4
        For Each tabElement As System.Xml.XmlNode In ui.SelectNodes("//r:tab", xmlns)
            sheet.Range("J" & row).Value2 = tabElement.Attributes("label").Value
            row += 1
            For Each groupElement As System.Xml.XmlNode In tabElement.SelectNodes("r:group", xmlns)
                sheet.Range("J" & row).Value2 = groupElement.Attributes("label").Value
                Dim buttonLabels As New List(Of String)
                For Each buttonElement As System.Xml.XmlNode In groupElement.SelectNodes("r:button", xmlns)
                    buttonLabels.Add(buttonElement.Attributes("label").Value)
                Next
                sheet.Range("N" & row).Value2 = String.Join(" · ", buttonLabels)
                row += 1
            Next
        Next
    End Sub

    ' 시작 화면이 접어 둔 리본은 사용자가 다른 시트로 옮기면 다시 펼친다
    Private Sub OnStartSheetActivate(sh As Object)
        ' Runs for any activated sheet; only the start sheet of the main workbook is refitted.
        Dim ws = TryCast(sh, Microsoft.Office.Interop.Excel.Worksheet)
        If IsMainScreen(ws) Then FitMainScreen(ws)

        ' Only a collapse made by ShowStartScreen is undone here; a ribbon the user minimized
        ' stays minimized.
        If ribbonCollapsedByStart Then
            Try
                ' While the user stays on the start sheet of TelraVik.xlsm, the collapse is kept.
                If CStr(sh.Name) = "시작" AndAlso CStr(sh.Parent.Name).Equals("TelraVik.xlsm", StringComparison.OrdinalIgnoreCase) Then Exit Sub
                Dim app As Object = Application
                ' Expands only if the ribbon is still minimized, because ExecuteMso toggles and
                ' would otherwise collapse it.
                If CBool(app.CommandBars.GetPressedMso("MinimizeRibbon")) Then
                    app.CommandBars.ExecuteMso("MinimizeRibbon")
                End If
                ribbonCollapsedByStart = False
            Catch
                ' The flag is cleared on failure too, so one failed COM call does not trigger
                ' repeated attempts on every sheet switch.
                ribbonCollapsedByStart = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Looks for a file next to the add-in manifest registered for the add-in, checking per-user
    ''' registration before machine-wide, then falls back to a fixed folder; returns Nothing when no
    ''' candidate exists.
    ''' </summary>
    Friend Shared Function ResolveInstalledHelpFile(relativePath As String) As String
        Dim roots() As Microsoft.Win32.RegistryKey = {
            Microsoft.Win32.Registry.CurrentUser,
            Microsoft.Win32.Registry.LocalMachine
        }
        For Each root In roots
            Using key = root.OpenSubKey("Software\Microsoft\Office\Excel\Addins\TelraVik.RibbonAddIn")
                If key Is Nothing Then Continue For
                Dim manifest = TryCast(key.GetValue("Manifest"), String)
                If String.IsNullOrWhiteSpace(manifest) Then Continue For
                Dim manifestPath = manifest.Split("|"c)(0)
                Dim manifestUri As Uri = Nothing
                If Uri.TryCreate(manifestPath, UriKind.Absolute, manifestUri) AndAlso manifestUri.IsFile Then
                    manifestPath = manifestUri.LocalPath
                End If
                ' Non-file URIs stay unrooted and are skipped, so only manifests on disk supply a
                ' folder.
                If IO.Path.IsPathRooted(manifestPath) Then
                    Dim candidate = IO.Path.Combine(IO.Path.GetDirectoryName(manifestPath), relativePath)
                    If IO.File.Exists(candidate) Then Return candidate
                End If
            End Using
        Next
        Dim fallback = IO.Path.Combine("C:\TelraVik", relativePath)
        If IO.File.Exists(fallback) Then Return fallback
        Return Nothing
    End Function

    ''' <summary>
    ''' A missing file and a launch failure each end in a message box; nothing is thrown to the
    ''' ribbon caller.
    ''' </summary>
    Public Sub OpenInstalledHelpFile(relativePath As String)
        Try
            Dim path = ResolveInstalledHelpFile(relativePath)
            If String.IsNullOrEmpty(path) Then
                MessageBox.Show("설치 폴더에 도움말 파일이 없습니다. TelraVik 설치파일로 다시 설치해 주세요.",
                                "TelraVik")
            Else
                ' Shell execution opens the file with the viewer registered for its type.
                Process.Start(New ProcessStartInfo(path) With {.UseShellExecute = True})
            End If
        Catch ex As Exception
            MessageBox.Show("도움말을 열지 못했습니다. " & ex.Message, "TelraVik")
        End Try
    End Sub

    Private Async Sub CheckStartupUpdate()
        Try
            If Not IsTelraVikActive() Then Exit Sub
            ' A release found while another workbook was active is shown on the next activation of
            ' TelraVik.xlsm.
            If updatePending Then
                ShowUpdateWindow()
                Exit Sub
            End If
            ' The flag is set before the await, so the server is asked at most once per session. A
            ' release that was found stays pending in updatePending until the TelraVik workbook is
            ' active.
            If updateChecked Then Exit Sub
            updateChecked = True
            ServiceSettings.RecordTestEvent("update-check-started")
            ' ConfigureAwait(False) lets the code after the await run off the UI thread, so the
            ' Excel-facing work below is sent through uiDispatcher.
            Dim release = Await UpdateService.CheckAsync(ProductVersion.Current, updateCancellation.Token).ConfigureAwait(False)
            If release Is Nothing OrElse updateCancellation.IsCancellationRequested Then Exit Sub
            If uiDispatcher Is Nothing OrElse uiDispatcher.IsDisposed Then Exit Sub
            uiDispatcher.BeginInvoke(CType(Sub()
                                                 ' Sets the pending flag on the UI thread; if another
                                                 ' workbook is active now, the next activation of the
                                                 ' main workbook shows the window through the
                                                 ' updatePending branch above.
                                                 updatePending = True
                                                 If IsTelraVikActive() Then ShowUpdateWindow()
                                             End Sub, MethodInvoker))
        Catch ex As Exception
            ServiceSettings.RecordTestEvent("update-check-skipped=" & ex.GetType().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Any COM failure while reading the active workbook counts as not active.
    ''' </summary>
    Private Function IsTelraVikActive() As Boolean
        Try
            Dim workbook = Application.ActiveWorkbook
            Return workbook IsNot Nothing AndAlso
                   String.Equals(workbook.Name, "TelraVik.xlsm", StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    Private Sub ShowUpdateWindow()
        ' Cleared first so that a failed launch is not retried on every later activation.
        updatePending = False
        Try
            Dim runnerPath = UpdateRunnerFiles.ResolveExecutable(GetType(ThisAddIn).Assembly)
            If ServiceSettings.IsTestMode Then
                ServiceSettings.RecordTestEvent("update-runner-source=" & runnerPath)

                ' In test mode the runner is started only when this variable is "1"; otherwise the
                ' prompt is only logged as ready.
                If Environment.GetEnvironmentVariable("TELRAVIK_TEST_UPDATE_LAUNCH") <> "1" Then
                    ServiceSettings.RecordTestEvent("update-prompt-ready")
                    Return
                End If
            End If
            Dim processInfo As New ProcessStartInfo(runnerPath)
            processInfo.UseShellExecute = False
            processInfo.WorkingDirectory = IO.Path.GetDirectoryName(runnerPath)
            ' Disposing the Process object releases only its handle; the started runner keeps
            ' running.
            Using runnerProcess = Process.Start(processInfo)
                If ServiceSettings.IsTestMode Then
                    ServiceSettings.RecordTestEvent("update-runner-pid=" & runnerProcess.Id.ToString())
                    ServiceSettings.RecordTestEvent("update-prompt-ready")
                End If
            End Using
        Catch ex As Exception
            ServiceSettings.RecordTestEvent("update-window-error=" & ex.GetType().Name)

            ' Logging errors are swallowed so the user still gets the message box below.
            Try
                Dim logDirectory = ServiceSettings.CacheDirectory()
                IO.Directory.CreateDirectory(logDirectory)
                IO.File.AppendAllText(
                    IO.Path.Combine(logDirectory, "update-launch.log"),
                    DateTime.UtcNow.ToString("o") & " " & ex.ToString() & Environment.NewLine)
            Catch
            End Try
            ' Owning the box with Excel's window keeps it in front of Excel.
            MessageBox.Show(
                GetExcelHandle(),
                "새 버전이 있지만 업데이트 창을 열지 못했습니다. 홈페이지에서 설치파일을 받을 수 있습니다." &
                Environment.NewLine & "https://product-home.example",
                "TelraVik 업데이트",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
        End Try
    End Sub

    Protected Overrides Function RequestComAddInAutomationService() As Object
        ' COM callers reaching the add-in through its automation object receive
        ' runtimeDiagnostics.
        Return runtimeDiagnostics
    End Function

    ''' <summary>
    ''' Wraps a raw window handle so WinForms dialogs can take Excel's main window as their owner.
    ''' </summary>
    Public Class Win32WindowWrapper
        Implements System.Windows.Forms.IWin32Window

        Public Sub New(handle As IntPtr)
            _handle = handle
        End Sub

        Public ReadOnly Property Handle() As IntPtr Implements IWin32Window.Handle
            Get
                Return _handle
            End Get
        End Property

        Private _handle As IntPtr
    End Class


    ''' <summary>
    ''' The three CAD and land-lot workflows exclude each other: any pending one blocks the others,
    ''' so a repeated click is dropped until the queued run finishes.
    ''' </summary>
    Public Sub StartCadQuantityTable()
        If cadQuantityQueued OrElse cadLandLotQueued OrElse landLotReportQueued OrElse uiDispatcher Is Nothing OrElse uiDispatcher.IsDisposed Then Exit Sub
        cadQuantityQueued = True
        ' BeginInvoke returns at once, so the ribbon callback is not held while the workflow runs.
        uiDispatcher.BeginInvoke(CType(Sub()
                                           Try
                                               Dim workflow As New CadQuantityWorkflow(Application)
                                               workflow.Run()
                                           Finally
                                               ' Cleared in Finally so an exception in the workflow
                                               ' still frees the slot for the next request.
                                               cadQuantityQueued = False
                                           End Try
                                       End Sub, MethodInvoker))
    End Sub

    Public Sub StartCadLandLot()
        If cadLandLotQueued OrElse landLotReportQueued OrElse cadQuantityQueued OrElse uiDispatcher Is Nothing OrElse uiDispatcher.IsDisposed Then Exit Sub
        cadLandLotQueued = True
        uiDispatcher.BeginInvoke(CType(Sub()
                                           Try
                                               Dim workflow As New CadLandLotWorkflow(Application)
                                               workflow.Run()
                                           Finally
                                               cadLandLotQueued = False
                                           End Try
                                       End Sub, MethodInvoker))
    End Sub

    Public Sub StartLandLotReport()
        If landLotReportQueued OrElse cadLandLotQueued OrElse cadQuantityQueued OrElse uiDispatcher Is Nothing OrElse uiDispatcher.IsDisposed Then Exit Sub
        landLotReportQueued = True
        uiDispatcher.BeginInvoke(CType(Sub()
                                           Try
                                               Dim workflow As New LandLotReportWorkflow(Application)
                                               workflow.Run(Nothing, Nothing, True)
                                           Finally
                                               landLotReportQueued = False
                                           End Try
                                       End Sub, MethodInvoker))
    End Sub

    Public Sub StartQuantityTemplate(facility As String)
        ' Guarded only by its own flag, so it can queue while a CAD or land-lot workflow is
        ' pending.
        If quantityTemplateQueued OrElse uiDispatcher Is Nothing OrElse uiDispatcher.IsDisposed Then Exit Sub
        quantityTemplateQueued = True
        uiDispatcher.BeginInvoke(CType(Sub()
                                           Try
                                               QuantityTemplateWorkflow.Run(Application, facility)
                                           Finally
                                               quantityTemplateQueued = False
                                           End Try
                                       End Sub, MethodInvoker))
    End Sub

    Public Sub StartSediment(action As String)
        ' Like the quantity template, this flag blocks only a second sediment request.
        If sedimentWorkflowQueued OrElse uiDispatcher Is Nothing OrElse uiDispatcher.IsDisposed Then Exit Sub
        sedimentWorkflowQueued = True
        uiDispatcher.BeginInvoke(CType(Sub()
                                           Try
                                               Dim workflow As New SedimentWorkflow(Application)
                                               workflow.Run(action)
                                           Finally
                                               sedimentWorkflowQueued = False
                                           End Try
                                       End Sub, MethodInvoker))
    End Sub


    Private Function ResolveAssembly(sender As Object, args As System.ResolveEventArgs) As System.Reflection.Assembly
        Dim addInFolder As String = IO.Path.GetDirectoryName(
            System.Reflection.Assembly.GetExecutingAssembly().Location)
        Dim fileName As String = New System.Reflection.AssemblyName(args.Name).Name & ".dll"
        Dim assemblyPath = IO.Path.Combine(addInFolder, fileName)
        If IO.File.Exists(assemblyPath) Then
            Return System.Reflection.Assembly.LoadFrom(assemblyPath)
        End If
        ' Returning Nothing lets the runtime report the original load failure.
        Return Nothing
    End Function


    Protected Overrides Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        ' Kept in myRibbon so later code can toggle tabs, read the ribbon XML and activate the
        ' start tab.
        myRibbon = New CustomRibbon()
        Return myRibbon
    End Function

    Private Async Sub UpdateRibbonVisibility()
        ' activationVersion is a generation counter: each activation gets its own number, and
        ' results of an older request are dropped once it has changed. E.g. activate A (5), then B
        ' (6) before A's server reply; A's reply carries 5 and is ignored.
        activationVersion += 1
        Dim requestVersion = activationVersion

        ' 라이선스·시트 이름·그리고 서버 검증 결과에 따라 리본 탭 표시
        Try
            Dim wb = Application.ActiveWorkbook
            LicenseState.CurrentLicenseType = ""
            ' Tabs are hidden up front so nothing stays visible while the checks below are
            ' pending.
            If myRibbon IsNot Nothing Then myRibbon.SetTabVisible(False)
            If wb Is Nothing Then
                LicenseState.CurrentLicenseType = ""
                If myRibbon IsNot Nothing Then myRibbon.SetTabVisible(False)
                Exit Sub
            End If

            ' wb.Name is a file name already; GetFileName leaves it unchanged and the result is
            ' compared to the main workbook name.
            Dim sheetName = IO.Path.GetFileName(wb.Name)
            ' Captured before any await so ApplyServerValidation can confirm the same workbook is
            ' still active.
            Dim workbookPath = wb.FullName
            ServiceSettings.RecordTestEvent("activate=" & sheetName &
                                            "; request=" & requestVersion.ToString())

            If sheetName.Equals("TelraVik.xlsm", StringComparison.OrdinalIgnoreCase) Then
                ' The local check runs first and synchronously; its failure ends the request
                ' before the server is contacted.
                If Not LicenseValidator.VerifyLocalLicense() Then
                    LicenseState.CurrentLicenseType = ""
                    MessageBox.Show("구독 인증 실패: " & LicenseValidator.LastError,
                                    "TelraVik 구독 오류", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    If myRibbon IsNot Nothing Then myRibbon.SetTabVisible(False) : myRibbon.InvalidateAllTab()
                    Exit Sub
                End If

                Dim valid = Await LicenseValidator.ValidateServerLicenseAsync()
                Dim message = LicenseValidator.LastError
                ' Trial feature policy is refreshed only after the server accepts the license.
                If valid Then Await TrialFeaturePolicy.RefreshAsync()

                If uiDispatcher Is Nothing OrElse uiDispatcher.IsDisposed Then Exit Sub
                ' The await above can resume off the UI thread, so the result is applied through
                ' uiDispatcher.
                uiDispatcher.BeginInvoke(CType(Sub()
                                                   ApplyServerValidation(workbookPath, requestVersion, valid, message)
                                               End Sub, MethodInvoker))
                Exit Sub
            End If

            LicenseState.CurrentLicenseType = ""
            If myRibbon IsNot Nothing Then
                myRibbon.SetTabVisible(False)
                myRibbon.InvalidateAllTab()
            End If
        Catch ex As Exception
            ServiceSettings.RecordTestEvent("ribbon-error=" & ex.GetType().Name & ": " & ex.Message)
            ' A failure in an outdated request is only logged, so it cannot hide tabs or show an
            ' error over a newer activation.
            If requestVersion <> activationVersion Then Exit Sub
            LicenseState.CurrentLicenseType = ""
            If myRibbon IsNot Nothing Then
                myRibbon.SetTabVisible(False)
                myRibbon.InvalidateAllTab()
            End If
            MessageBox.Show("리본 표시 처리 중 오류가 발생했습니다." & Environment.NewLine & ex.Message,
                            "TelraVik", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a server verdict only if no newer activation has started and the workbook that
    ''' started the check is still active, compared by full path, case-insensitively.
    ''' </summary>
    Private Sub ApplyServerValidation(workbookPath As String, requestVersion As Integer, valid As Boolean, errorMessage As String)
        Try
            Dim activeWorkbook = Application.ActiveWorkbook
            If requestVersion <> activationVersion OrElse
               activeWorkbook Is Nothing OrElse
               Not String.Equals(activeWorkbook.FullName, workbookPath, StringComparison.OrdinalIgnoreCase) Then
                ServiceSettings.RecordTestEvent("stale-authentication-ignored")
                Exit Sub
            End If

            ServiceSettings.RecordTestEvent("verified=" & valid.ToString())
            ' The license type is filled only on success; a failure leaves it empty.
            LicenseState.CurrentLicenseType = If(valid, LicenseValidator.GetCurrentLicenseType(), "")

            If myRibbon IsNot Nothing Then
                myRibbon.SetTabVisible(valid)
                myRibbon.InvalidateAllTab()
                ' The start screen is shown only after a successful check and only when the ribbon
                ' object exists.
                If valid Then ShowStartScreen(activeWorkbook)
            End If

            If Not valid Then
                MessageBox.Show("서버 검증 실패: " & errorMessage, "TelraVik 구독 오류", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            ' Errors here hide the tabs and are only logged, without a message box.
            LicenseState.CurrentLicenseType = ""
            If myRibbon IsNot Nothing Then myRibbon.SetTabVisible(False)
            ServiceSettings.RecordTestEvent("ribbon-error=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Both async subs return at their first await, so the start-sheet, update and ribbon work
    ''' overlap; update and ribbon checks run on every activation, with the update check limited by
    ''' its own flags.
    ''' </summary>
    Private Sub OnWorkbookActivate(wb As Microsoft.Office.Interop.Excel.Workbook)
        OnStartSheetActivate(wb.ActiveSheet)
        CheckStartupUpdate()
        UpdateRibbonVisibility()
    End Sub

    Public Function GetExcelHandle() As System.Windows.Forms.IWin32Window
        ' Hwnd is an Integer and is widened into an IntPtr for the wrapper.
        Return New ThisAddIn.Win32WindowWrapper(New IntPtr(Globals.ThisAddIn.Application.Hwnd))
    End Function


    Private Sub OnWeirHeightChange(sh As Object, target As Microsoft.Office.Interop.Excel.Range)
        ' While a height switch is queued or running the flag is set, so any Change raised then,
        ' including by the switch's own cell writes on this thread, returns here.
        If weirHeightQueued OrElse uiDispatcher Is Nothing OrElse uiDispatcher.IsDisposed Then Exit Sub
        Dim ws = TryCast(sh, Microsoft.Office.Interop.Excel.Worksheet)
        If ws Is Nothing Then Exit Sub

        Try
            Dim height As Double
            ' IsHeightEdit fills height only when the edited cell is a height input. Edits to
            ' other cells return here.
            If Not WeirLinkWorkflow.IsHeightEdit(ws, target, height) Then Exit Sub
            Dim wb = DirectCast(ws.Parent, Microsoft.Office.Interop.Excel.Workbook)

            weirHeightQueued = True
            ' Deferred so the switch edits the workbook after Excel's change event has returned.
            uiDispatcher.BeginInvoke(CType(Sub()
                                               Try
                                                   WeirLinkWorkflow.SwitchHeight(wb, height)
                                               Catch ex As Exception
                                                   MessageBox.Show(ex.Message, "보 높이 자동 전환", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                               Finally
                                                   weirHeightQueued = False
                                               End Try
                                           End Sub, MethodInvoker))
        Catch ex As Exception
            MessageBox.Show(ex.Message, "보 높이 자동 전환", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

#Region "VSTO 디자이너에서 생성한 코드입니다."

    Friend WithEvents CustomTaskPanes As Microsoft.Office.Tools.CustomTaskPaneCollection
    Friend WithEvents VstoSmartTags As Microsoft.Office.Tools.SmartTagCollection
    Friend WithEvents Application As Microsoft.Office.Interop.Excel.Application

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Sub New(ByVal factory As Microsoft.Office.Tools.Excel.ApplicationFactory, ByVal serviceProvider As System.IServiceProvider)
        MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
        ' The factory is stored before Initialize, because InitializeControls creates the task
        ' pane and smart tag collections through Globals.Factory.
        Globals.Factory = factory
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        ' Application is obtained before Globals.ThisAddIn is set and before any control or data
        ' step that may use it.
        Me.Application = Me.GetHostItem(Of Microsoft.Office.Interop.Excel.Application)(GetType(Microsoft.Office.Interop.Excel.Application), "Application")
        Globals.ThisAddIn = Me
        Global.System.Windows.Forms.Application.EnableVisualStyles()
        InitializeCachedData()
        InitializeControls()
        InitializeComponents()
        InitializeData()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub FinishInitialization()
        ' OnStartup runs only after all initialization steps of the base class have finished.
        Me.OnStartup()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub InitializeDataBindings()
        ' BeginInit and EndInit bracket data binding; EndInitialization ends them in reverse
        ' order.
        Me.BeginInitialization()
        BindToData()
        Me.EndInitialization()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeCachedData()
        ' Cached data is filled only when a data host exists and its cache is initialized.
        If Not (Me.DataHost Is Nothing) AndAlso Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeData()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BindToData()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StartCaching(ByVal MemberName As String)
        ' The caching helpers pass the member name straight to DataHost with this add-in as owner.
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BeginInitialization()
        Me.BeginInit()
        Me.CustomTaskPanes.BeginInit()
        Me.VstoSmartTags.BeginInit()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub EndInitialization()
        Me.VstoSmartTags.EndInit()
        Me.CustomTaskPanes.EndInit()
        Me.EndInit()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeControls()
        Me.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection(Nothing, Nothing, "CustomTaskPanes", "CustomTaskPanes", Me)
        Me.VstoSmartTags = Globals.Factory.CreateSmartTagCollection(Nothing, Nothing, "VstoSmartTags", "VstoSmartTags", Me)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeComponents()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    <System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub OnShutdown()
        ' The collections are disposed before the base shutdown runs.
        Me.VstoSmartTags.Dispose()
        Me.CustomTaskPanes.Dispose()
        MyBase.OnShutdown()
    End Sub

#End Region

End Class
