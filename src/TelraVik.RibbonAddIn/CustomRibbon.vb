Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Office = Microsoft.Office.Core

''' <summary>
''' The add-in's ribbon: one tab whose buttons are the jobs, each named by its feature. The tab is
''' shown only while ThisAddIn says so, and a button works only while the licence allows its feature.
''' </summary>
<ComVisible(True)>
Public Class CustomRibbon
    Implements Office.IRibbonExtensibility

    Private Const TabId As String = "TelraVikTab"
    Private ribbon As Office.IRibbonUI
    Private tabVisible As Boolean

    Public Function GetCustomUI(ribbonID As String) As String Implements Office.IRibbonExtensibility.GetCustomUI
        Using stream = GetType(CustomRibbon).Assembly.GetManifestResourceStream("CustomRibbon.xml"),
              reader As New IO.StreamReader(stream)
            Return reader.ReadToEnd()
        End Using
    End Function

    Public Sub Ribbon_Load(ribbonUI As Office.IRibbonUI)
        ribbon = ribbonUI
    End Sub

    Public Sub SetTabVisible(visible As Boolean)
        tabVisible = visible
        If ribbon IsNot Nothing Then ribbon.Invalidate()
    End Sub

    ''' <summary>Asks the host again for every control's state, after the licence has changed.</summary>
    Public Sub InvalidateAllTab()
        If ribbon IsNot Nothing Then ribbon.Invalidate()
    End Sub

    Public Sub ActivateStartTab()
        If ribbon IsNot Nothing Then ribbon.ActivateTab(TabId)
    End Sub

    Public Function GetTabVisible(control As Office.IRibbonControl) As Boolean
        Return tabVisible
    End Function

    Public Function GetEnabled(control As Office.IRibbonControl) As Boolean
        Return LicenseState.CanUseFeature(control.Id)
    End Function

    ''' <summary>Runs the button's job. A quantity button's tag is its facility.</summary>
    Public Sub OnAction(control As Office.IRibbonControl)
        ' The licence may have changed since the host last asked GetEnabled.
        If Not LicenseState.CanUseFeature(control.Id) Then Exit Sub
        Dim addIn = Globals.ThisAddIn
        Dim app = addIn.Application
        Try
            Select Case control.Id
                Case "TABLETOEXCEL" : addIn.StartCadQuantityTable()
                Case "MASS" : EarthworkWorkbook.Run(app)
                Case "CADLANDLOT" : addIn.StartCadLandLot()
                Case "LANDLOT" : addIn.StartLandLotReport()
                Case "RESERVOIRINPUT" : ReservoirWorkbook.Create(app)
                Case "RESERVOIRCALCULATE"
                    Dim source = ReservoirWorkbook.PickInput(app)
                    If source IsNot Nothing Then ReservoirWorkbook.CalculateActive(app, source)
                Case "RESERVOIRIMPORT" : ReservoirWorkbook.ImportCurve(app)
                Case "SEDIMENTINPUT" : addIn.StartSediment("input")
                Case "SEDIMENTCALCULATE" : addIn.StartSediment("calculate")
                Case "SEDIMENTRESULTS" : addIn.StartSediment("results")
                Case "OPENMANUAL" : addIn.OpenUserManual()
                Case "GOTOMAIN" : addIn.GoToMainScreen()
                Case "TOGGLERIBBON" : addIn.ToggleUserRibbon()
                Case Else : addIn.StartQuantityTemplate(control.Tag)
            End Select
        Catch ex As Exception
            MessageBox.Show(addIn.GetExcelHandle(), "작업을 마치지 못했습니다." & Environment.NewLine & ex.Message,
                            "TelraVik", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
