''' <summary>
''' Holds the product version as a constant three-part dotted string.
''' </summary>
Public Module ProductVersion

    Public Const Current As String = "3.2.4"

End Module
