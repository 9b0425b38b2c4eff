' Stand-in for the VSTO runtime (Microsoft.VisualStudio.Tools.Applications.Runtime), which is not
' here: the attribute that marks the add-in's entry class, and the calls the host makes on it.
Namespace Microsoft.VisualStudio.Tools.Applications.Runtime
    ''' <summary>Marks the class the host creates when it loads the add-in.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute

        Public Sub New(number As Integer)
            Me.Number = number
        End Sub

        Public ReadOnly Property Number As Integer
    End Class

    ''' <summary>The calls the host makes, in this order, after it has created the add-in.</summary>
    Public Interface IEntryPoint
        Sub Initialize()
        Sub InitializeDataBindings()
        Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        Function RequestComAddInAutomationService() As Object
        Sub FinishInitialization()
        Sub OnShutdown()
    End Interface

    ''' <summary>A document's cached data. An add-in has none, so nothing here provides one.</summary>
    Public Interface ICachedDataProvider
        ReadOnly Property IsCacheInitialized As Boolean
        Sub FillCachedData(hostItem As Object)
        Sub StartCaching(hostItem As Object, memberName As String)
        Sub StopCaching(hostItem As Object, memberName As String)
        Function IsCached(hostItem As Object, memberName As String) As Boolean
        Function NeedsFill(hostItem As Object, memberName As String) As Boolean
    End Interface
End Namespace
