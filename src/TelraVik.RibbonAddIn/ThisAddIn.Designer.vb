Imports System.Threading
Imports System.Windows.Forms

Partial Public NotInheritable Class ThisAddIn
    Private myRibbon As CustomRibbon
    ''' <summary>Created on the UI thread at startup; work queued on it runs on that thread.</summary>
    Private uiDispatcher As Control
    Private activationVersion As Integer
    Private ribbonCollapsedByStart As Boolean
    Private fittingMain As Boolean
    Private startShownFor As String
    Private updatePending As Boolean
    Private updateChecked As Boolean
    Private ReadOnly updateCancellation As New CancellationTokenSource()
    Private ReadOnly runtimeDiagnostics As New AddInDiagnostics()
    Private cadQuantityQueued As Boolean
    Private cadLandLotQueued As Boolean
    Private landLotReportQueued As Boolean
    Private quantityTemplateQueued As Boolean
    Private sedimentWorkflowQueued As Boolean
    Private weirHeightQueued As Boolean

    Private Sub ThisAddIn_Startup() Handles Me.Startup
        uiDispatcher = New Control()
        uiDispatcher.CreateControl()
        AddHandler Application.WorkbookActivate, AddressOf OnWorkbookActivate
        AddHandler Application.SheetActivate, AddressOf OnStartSheetActivate
        AddHandler Application.WindowResize, AddressOf OnMainWindowResize
        AddHandler Application.SheetChange, AddressOf OnWeirHeightChange
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssembly
    End Sub

    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        updateCancellation.Cancel()
        RemoveHandler Application.WorkbookActivate, AddressOf OnWorkbookActivate
        RemoveHandler Application.SheetActivate, AddressOf OnStartSheetActivate
        RemoveHandler Application.WindowResize, AddressOf OnMainWindowResize
        RemoveHandler Application.SheetChange, AddressOf OnWeirHeightChange
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssembly
        uiDispatcher.Dispose()
    End Sub
End Class

''' <summary>The add-in's shared objects, set while it initializes.</summary>
Friend NotInheritable Class Globals
    Private Sub New()
    End Sub

    Friend Shared Property Factory As Microsoft.Office.Tools.Excel.ApplicationFactory

    Friend Shared Property ThisAddIn As ThisAddIn
End Class
