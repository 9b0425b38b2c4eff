Imports System.Xml.Linq
Imports Microsoft.Office.Core
Imports TelraVik.Common.TelraVik.Common
Imports TelraVik.RibbonAddIn

<Collection("process")>
Public Class RibbonTests
    Private Shared ReadOnly CustomUi As XNamespace = "http://schemas.microsoft.com/office/2009/07/customui"

    <Fact>
    Public Sub RibbonXmlLabelsEveryControlAndNamesKnownFeatures()
        ' GetCustomUI is called with an empty ribbon id and must still return parseable XML.
        Dim ui = XDocument.Parse(New CustomRibbon().GetCustomUI(""))
        Dim tabs = ui.Descendants(CustomUi + "tab").ToList()
        Assert.Single(tabs)
        ' Every tab, group and button must be in the 2009/07 customUI namespace and have a
        ' non-blank label. The control's id is used as the failure message.
        For Each element In ui.Descendants().Where(Function(e) {"tab", "group", "button"}.Contains(e.Name.LocalName))
            Assert.Equal(CustomUi, element.Name.Namespace)
            Assert.False(String.IsNullOrWhiteSpace(CStr(element.Attribute("label"))), CStr(element.Attribute("id")))
        Next
        Dim ids = ui.Descendants(CustomUi + "button").Select(Function(b) CStr(b.Attribute("id"))).ToList()
        ' There must be exactly 20 distinct button ids, and the next line checks there are no
        ' duplicates.
        Assert.Equal(20, ids.Distinct().Count())
        Assert.Equal(ids.Count, ids.Distinct().Count())
        ' Each button must be a known feature, listed in either DefaultBlocked or HelpFeatures.
        Assert.All(ids, Sub(id) Assert.True(FeatureCatalogGenerated.DefaultBlocked.Contains(id) OrElse FeatureCatalogGenerated.HelpFeatures.Contains(id), id))
    End Sub

    <Fact>
    Public Sub ButtonsFollowTheLicenceAndTheTabFollowsSetTabVisible()
        ' LicenseState.CurrentLicenseType is shared static state, so it is restored in Finally for
        ' the other tests in the process collection.
        Dim saved = LicenseState.CurrentLicenseType
        Try
            Dim ribbon As New CustomRibbon()
            Dim host As New HostRibbon()
            ribbon.Ribbon_Load(host)
            ' An empty licence type disables licensed buttons such as MASS but leaves the manual
            ' available.
            LicenseState.CurrentLicenseType = ""
            Assert.False(ribbon.GetEnabled(Button("MASS")))
            Assert.True(ribbon.GetEnabled(Button("OPENMANUAL")))
            ' A disabled job does not run: the add-in is not even asked for.
            ribbon.OnAction(Button("RESERVOIRINPUT"))

            ' The tab stays hidden until SetTabVisible(True), which must invalidate the host
            ' ribbon exactly once.
            Assert.False(ribbon.GetTabVisible(Button("TelraVikTab")))
            ribbon.SetTabVisible(True)
            Assert.True(ribbon.GetTabVisible(Button("TelraVikTab")))
            Assert.Equal(1, host.Invalidated)
        Finally
            LicenseState.CurrentLicenseType = saved
        End Try
    End Sub

    Private Shared Function Button(id As String) As ExcelHost.RibbonControl
        ' An XML literal builds the button element that the RibbonControl wraps.
        Return New ExcelHost.RibbonControl(<button id=<%= id %>/>)
    End Function

    ''' <summary>
    ''' HostRibbon only counts Invalidate calls; ActivateTab does nothing.
    ''' </summary>
    Private NotInheritable Class HostRibbon
        Implements IRibbonUI

        Public Invalidated As Integer

        Public Sub Invalidate() Implements IRibbonUI.Invalidate
            Invalidated += 1
        End Sub

        Public Sub ActivateTab(ControlID As String) Implements IRibbonUI.ActivateTab
        End Sub
    End Class
End Class
