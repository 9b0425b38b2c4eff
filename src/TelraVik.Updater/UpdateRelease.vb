''' <summary>A newer release as the update server announces it.</summary>
Public NotInheritable Class UpdateRelease
    Public Property Version As String
    Public Property Summary As String
    Public Property DownloadUri As Uri
    Public Property Sha256 As String
End Class
