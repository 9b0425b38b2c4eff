' Fixes the current product version as a three-part dotted string constant.
Namespace TelraVik.Common
Public Module ProductVersion
    Public Const Current As String = "3.2.4"
End Module

End Namespace
