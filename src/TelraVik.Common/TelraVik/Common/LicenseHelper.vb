Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Namespace TelraVik.Common
Public NotInheritable Class LicenseHelper
    ''' <summary>
    ''' The licence file's key. Only decryption lives here; licences are issued by the server.
    ''' </summary>
    Private Shared ReadOnly LicenseKey As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("TelraVik.Common.License"))

    ''' <summary>
    ''' A hash of the operating system's own machine ID (Windows MachineGuid, else
    ''' /etc/machine-id), so it is the same on every call. WMI is not used: Mono does not
    ''' implement it.
    ''' </summary>
    Public Shared Function GetHardwareId$()
        Dim raw$ = Nothing
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Cryptography")
                If key IsNot Nothing Then raw = CStr(key.GetValue("MachineGuid"))
            End Using
        ElseIf File.Exists("/etc/machine-id") Then
            raw = File.ReadAllText("/etc/machine-id").Trim()
        End If
        If String.IsNullOrWhiteSpace(raw) Then raw = Environment.MachineName
        Using algorithm = SHA256.Create()
            Return BitConverter.ToString(algorithm.ComputeHash(Encoding.UTF8.GetBytes(raw.ToUpperInvariant()))).Replace("-", "").Substring(0, 32)
        End Using
    End Function

    ''' <summary>
    ''' The real licence folder is CommonApplicationData\TelraVik; test mode uses its own root.
    ''' </summary>
    Public Shared Function GetLicenseFilePath$()
        Dim folder = If(ServiceSettings.IsTestMode, ServiceSettings.GetTestDirectory(), Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TelraVik"))
        Return Path.Combine(folder, "license.dat")
    End Function

    ''' <summary>
    ''' Base64 of a 16-byte IV followed by the AES-CBC cipher text. Any bad input throws.
    ''' </summary>
    Public Shared Function AESDecrypt$(cipherText$)
        Dim data = Convert.FromBase64String(cipherText.Trim())
        If data.Length < 32 Then Throw New CryptographicException("라이선스 데이터가 너무 짧습니다.")
        Using algorithm = Aes.Create()
            algorithm.Key = LicenseKey
            algorithm.IV = data.Take(16).ToArray()
            Using decryptor = algorithm.CreateDecryptor()
                Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 16, data.Length - 16))
            End Using
        End Using
    End Function
End Class

Public NotInheritable Class LicenseWriter
    ''' <summary>
    ''' Stores the server's token unchanged as the licence file's text.
    ''' </summary>
    Public Shared Sub SaveTrialLicenseToken(token$)
        Dim target = LicenseHelper.GetLicenseFilePath()
        Directory.CreateDirectory(Path.GetDirectoryName(target))
        File.WriteAllText(target, token.Trim(), New UTF8Encoding(False))
    End Sub
End Class
End Namespace
