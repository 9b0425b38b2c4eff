' Stand-in for COM's running object table, which Mono does not have: Marshal.GetActiveObject
' throws NotImplementedException there. VB binds the add-in's "Marshal." (CadRunningConnection)
' to this class of the add-in's own namespace before System.Runtime.InteropServices.Marshal, so
' the add-in reaches the running CAD stand-in unchanged.
Imports System.Runtime.InteropServices

Namespace TelraVik.RibbonAddIn
    ''' <summary>The running-object calls that the add-in makes to find a running CAD program.</summary>
    Public NotInheritable Class Marshal
        Private Const MK_E_UNAVAILABLE As Integer = &H800401E3

        ''' <summary>The running CAD stand-in for AutoCAD.Application; any other ProgId is not running.</summary>
        Public Shared Function GetActiveObject(progID As String) As Object
            Dim running = If(String.Equals(progID, "AutoCAD.Application", StringComparison.OrdinalIgnoreCase), CadStandIn.CadApplication.Running(), Nothing)
            If running Is Nothing Then Throw New COMException("작업을 사용할 수 없습니다: " & progID, MK_E_UNAVAILABLE)
            Return running
        End Function

        Public Shared Function GetIUnknownForObject(o As Object) As IntPtr
            Return System.Runtime.InteropServices.Marshal.GetIUnknownForObject(o)
        End Function

        Public Shared Function Release(pUnk As IntPtr) As Integer
            Return System.Runtime.InteropServices.Marshal.Release(pUnk)
        End Function
    End Class
End Namespace
