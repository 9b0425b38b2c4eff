' Stand-in for the Office shared types (Microsoft.Office.Core), which are not here: the ribbon
' interfaces that the host program hands to the add-in, and the command bars of the Excel stand-in.
Namespace Microsoft.Office.Core
    ''' <summary>What the add-in gives the host for its ribbon: the ribbon XML.</summary>
    Public Interface IRibbonExtensibility
        Function GetCustomUI(RibbonID As String) As String
    End Interface

    ''' <summary>The host's ribbon, handed to the onLoad callback.</summary>
    Public Interface IRibbonUI
        Sub Invalidate()
        Sub ActivateTab(ControlID As String)
    End Interface

    ''' <summary>The ribbon control that a callback is called for.</summary>
    Public Interface IRibbonControl
        ReadOnly Property Id As String
        ReadOnly Property Tag As String
    End Interface

    ''' <summary>
    ''' The built-in commands of the application window. Only the ribbon's minimize toggle exists
    ''' here; any other command throws as an unknown one.
    ''' </summary>
    Public Class CommandBars
        Private ribbonMinimized As Boolean

        Public Sub ExecuteMso(idMso As String)
            If idMso <> "MinimizeRibbon" Then Throw New Global.System.Runtime.InteropServices.COMException("알 수 없는 명령입니다: " & idMso)
            ribbonMinimized = Not ribbonMinimized
        End Sub

        Public Function GetPressedMso(idMso As String) As Boolean
            If idMso <> "MinimizeRibbon" Then Throw New Global.System.Runtime.InteropServices.COMException("알 수 없는 명령입니다: " & idMso)
            Return ribbonMinimized
        End Function
    End Class
End Namespace
