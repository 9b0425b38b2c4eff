Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Runs the built licence and update server stand-in with mono on a free loopback port, serving
''' the given package folder, until disposed.
''' </summary>
Public NotInheritable Class StandInServer
    Implements IDisposable

    Private ReadOnly server As Process
    Public ReadOnly BaseUrl As String

    Public Sub New(Optional packageFolder As String = Nothing)
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LicenseServer.StandIn.exe")
        Dim arguments = """" & exe & """ " & port & If(packageFolder Is Nothing, "", " """ & packageFolder & """")
        server = Process.Start(New ProcessStartInfo("mono", arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        ' The stand-in prints its address once it listens.
        BaseUrl = server.StandardOutput.ReadLine()
        If BaseUrl Is Nothing Then Throw New InvalidOperationException(server.StandardError.ReadToEnd())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not server.HasExited Then server.Kill()
        server.WaitForExit()
        server.Dispose()
    End Sub
End Class
