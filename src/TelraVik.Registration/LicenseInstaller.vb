' Gates setup on a dialog returning OK and, on uninstall, deletes a TelraVik folder under Program
' Files (x86) after the base uninstall runs.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO

<RunInstaller(True)>
Public Class LicenseInstaller
    Inherits Installer

    Public Sub New()
    End Sub

    Public Overrides Sub Install(ByVal stateSaver As IDictionary)
        Using form As New Form1()
            ' Any result other than OK, such as closing the dialog, aborts setup before
            ' MyBase.Install runs.
            If form.ShowDialog() <> DialogResult.OK Then
                Throw New InstallException("설치가 취소되었습니다. 유효한 라이선스를 입력해 주세요.")
            End If
        End Using
        MyBase.Install(stateSaver)
    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As IDictionary)
        MyBase.Uninstall(savedState)
        Dim installFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "TelraVik")

        ' Deletion errors are swallowed, so a locked folder cannot fail the uninstall.
        Try
            If Directory.Exists(installFolder) Then
                Directory.Delete(installFolder, True)
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
