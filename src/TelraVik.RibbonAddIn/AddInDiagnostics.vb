' Exposes read-only diagnostics through a COM-visible class: a fixed import revision string, the
' path and file version of the executing assembly, and license and trial-policy lookups. The
' license and trial-policy lookups are passed straight through to LicenseState and
' TrialFeaturePolicy.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports TelraVik.Common.TelraVik.Common

<ComVisible(True)>
<Guid("B81280B4-5268-449B-AB9A-EC94BB26BCB3")>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class AddInDiagnostics
    Public Function CadTableImportRevision() As String
        Return "CAD-Quantity-CADian-20261009.4"
    End Function

    Public Function LoadedAssemblyPath() As String
        Return Assembly.GetExecutingAssembly().Location
    End Function

    Public Function FileVersion() As String
        Return FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion
    End Function

    ''' <summary>
    ''' The check uses whatever LicenseState.CurrentLicenseType holds at call time, so the answer
    ''' can differ before and after the ribbon sets the license type.
    ''' </summary>
    Public Function CanUseFeature(featureName As String) As Boolean
        Return LicenseState.CanUseFeature(featureName, LicenseState.CurrentLicenseType)
    End Function

    Public Function TrialPolicyRevision() As String
        Return TrialFeaturePolicy.Revision
    End Function

    Public Function TrialPolicySource() As String
        Return TrialFeaturePolicy.Source
    End Function

End Class
