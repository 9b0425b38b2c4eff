' Stand-in for the VSTO add-in classes (Microsoft.Office.Tools, Microsoft.Office.Tools.Excel),
' which are not here: the base class of ThisAddIn and the factory the host hands it.
Imports Microsoft.VisualStudio.Tools.Applications.Runtime

Namespace Microsoft.Office.Tools
    ''' <summary>
    ''' Base of an application-level add-in. The host creates the add-in with a factory and a
    ''' service provider that gives the host objects (the Excel Application), then drives it through
    ''' IEntryPoint. OnStartup and OnShutdown raise Startup and Shutdown.
    ''' </summary>
    Public MustInherit Class AddInBase
        Implements IEntryPoint

        Private ReadOnly services As IServiceProvider

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Sub New(factory As Excel.ApplicationFactory, serviceProvider As IServiceProvider, primaryCookie As String, identifier As String)
            services = serviceProvider
        End Sub

        ''' <summary>The document cache; an add-in has none.</summary>
        Protected ReadOnly Property DataHost As ICachedDataProvider
            Get
                Return Nothing
            End Get
        End Property

        Protected Function GetHostItem(Of T)(type As Type, cookie As String) As T
            Dim item = services.GetService(type)
            If item Is Nothing Then Throw New InvalidOperationException("호스트 개체가 없습니다: " & cookie)
            Return CType(item, T)
        End Function

        Protected Overridable Sub Initialize()
        End Sub

        Protected Overridable Sub InitializeDataBindings()
        End Sub

        Protected Overridable Sub FinishInitialization()
        End Sub

        Protected Overridable Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
            Return Nothing
        End Function

        Protected Overridable Function RequestComAddInAutomationService() As Object
            Return Nothing
        End Function

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        Protected Sub BeginInit()
        End Sub

        Protected Sub EndInit()
        End Sub

        Private Sub EntryInitialize() Implements IEntryPoint.Initialize
            Initialize()
        End Sub

        Private Sub EntryInitializeDataBindings() Implements IEntryPoint.InitializeDataBindings
            InitializeDataBindings()
        End Sub

        Private Function EntryCreateRibbon() As Microsoft.Office.Core.IRibbonExtensibility Implements IEntryPoint.CreateRibbonExtensibilityObject
            Return CreateRibbonExtensibilityObject()
        End Function

        Private Function EntryAutomationService() As Object Implements IEntryPoint.RequestComAddInAutomationService
            Return RequestComAddInAutomationService()
        End Function

        Private Sub EntryFinishInitialization() Implements IEntryPoint.FinishInitialization
            FinishInitialization()
        End Sub

        Private Sub EntryOnShutdown() Implements IEntryPoint.OnShutdown
            OnShutdown()
        End Sub
    End Class

    ''' <summary>The add-in's task panes; the host shows none.</summary>
    Public Class CustomTaskPaneCollection
        Inherits ComponentModel.Component

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub
    End Class

    ''' <summary>The add-in's smart tags; the host shows none.</summary>
    Public Class SmartTagCollection
        Inherits ComponentModel.Component

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Tools.Excel
    ''' <summary>Makes the add-in's collections; the host creates one and passes it to the add-in.</summary>
    Public Class ApplicationFactory
        Public Function CreateCustomTaskPaneCollection(hostItemProvider As Object, serviceProvider As IServiceProvider, primaryCookie As String, identifier As String, container As Object) As CustomTaskPaneCollection
            Return New CustomTaskPaneCollection()
        End Function

        Public Function CreateSmartTagCollection(hostItemProvider As Object, serviceProvider As IServiceProvider, primaryCookie As String, identifier As String, container As Object) As SmartTagCollection
            Return New SmartTagCollection()
        End Function
    End Class
End Namespace
