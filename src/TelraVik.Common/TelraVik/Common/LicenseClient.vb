Namespace TelraVik.Licensing
''' <summary>
''' The licence kind as text (PAID, TRIAL, ...). A String converts to it, so "" means no licence.
''' BasicEngineering is the state before any check has run.
''' </summary>
Public Structure LicenseType
    Private ReadOnly name As String
    Private ReadOnly basic As Boolean

    Private Sub New(name As String, basic As Boolean)
        Me.name = name
        Me.basic = basic
    End Sub

    Public Shared ReadOnly Property BasicEngineering As LicenseType
        Get
            Return New LicenseType("", True)
        End Get
    End Property

    Public Shared Widening Operator CType(value As String) As LicenseType
        Return New LicenseType(If(value, "").Trim().ToUpperInvariant(), False)
    End Operator

    Public Overrides Function ToString() As String
        Return If(basic, "BasicEngineering", If(name, ""))
    End Function

    Friend ReadOnly Property IsBasic As Boolean
        Get
            Return basic
        End Get
    End Property
End Structure

Public NotInheritable Class LicenseClient
    Public Shared Function CanUseFeature(featureName As String, licenseType As LicenseType) As Boolean
        ' Help features never depend on a licence.
        If Common.TrialFeaturePolicy.IsHelpFeature(featureName) Then Return True
        If licenseType.IsBasic Then Return Not Common.FeatureCatalogGenerated.DefaultBlocked.Contains(Common.FeatureCatalogGenerated.CanonicalFeature(featureName))
        Select Case licenseType.ToString()
            Case "PAID", "PAID_MONTHLY", "PAID_YEARLY", "FREE_USER" : Return True
            Case "TRIAL" : Return Not Common.TrialFeaturePolicy.IsBlocked(featureName)
            Case Else : Return False
        End Select
    End Function
End Class
End Namespace
