' Exposes a dual-interface COM class whose one method returns a fixed test string.
Imports System.Runtime.InteropServices

<ComVisible(True)>
<Guid("1D6E4DB0-403F-4F79-BF33-B0FBA2C5E234")>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class WsFacade
    Public Function Test() As String
        Return "COM 동작 확인"
    End Function
End Class
