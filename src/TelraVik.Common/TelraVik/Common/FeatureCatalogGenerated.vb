' Holds the built-in feature catalog: names blocked by default, names treated as help features,
' and a mapping from alias names to canonical ones. Both sets compare case-insensitively.
' CanonicalFeature trims and upper-cases its input, treating Nothing as an empty string, and then
' rewrites three aliases.
Imports System.Collections.Generic

Namespace TelraVik.Common
Public NotInheritable Class FeatureCatalogGenerated
    Public Const Revision As String = "683a72e2eb28026529e427601d96e47731bf24ab443de289439d57f901ac7b83"

    ''' <summary>
    ''' This is the starting block list. TrialFeaturePolicy uses it until a policy loads, and
    ''' TryParse adds back any entry that a loaded policy's labels do not name.
    ''' </summary>
    Public Shared ReadOnly DefaultBlocked As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "METEOROLOGICAL",
        "CREATEHEC1TEMPLATE",
        "OUTPUTDATAHEC1",
        "D_CROSS",
        "CHANNELPLANING",
        "CADLANDLOT",
        "LANDLOT",
        "INPUTDATADESIGNFTP",
        "DESIGNFTP",
        "EMBANKMENTQUANTITY",
        "TABLETOEXCEL",
        "MASS",
        "SERVICEROADQUANTITY",
        "REVETMENTQUANTITY",
        "CULVERTQUANTITY",
        "WEIRQUANTITY",
        "ANCILLARYQUANTITY",
        "COMMONANCILLARYQUANTITY",
        "SEDIMENTINPUT",
        "SEDIMENTCALCULATE",
        "RESERVOIRINPUT",
        "RESERVOIRCALCULATE",
        "EXCELTOPLINE",
        "PLINETOEXCEL",
        "HEC1SUMMARY",
        "WSFREQUENCYWORKBOOK",
        "SEDIMENTRESULTS",
        "RESERVOIRIMPORT"
    }

    Public Shared ReadOnly HelpFeatures As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "OPENMANUAL",
        "OPENTRAININGVIDEOS",
        "TOGGLERIBBON",
        "GOTOMAIN"
    }

    ''' <summary>
    ''' For example, " wsDesignRun " becomes "WSDESIGNRUN" and then "DESIGNFTP", while names without
    ''' an alias come back only normalized.
    ''' </summary>
    Public Shared Function CanonicalFeature(value As String) As String
        Select Case (If(value, "")).Trim().ToUpperInvariant()
            Case "HECBUILDTEMPLATE" : Return "CREATEHEC1TEMPLATE"
            Case "WSDESIGNRUN" : Return "DESIGNFTP"
            Case "WSFREQUENCYIMPORT" : Return "WSFREQUENCYWORKBOOK"
            Case Else : Return (If(value, "")).Trim().ToUpperInvariant()
        End Select
    End Function
End Class
End Namespace
