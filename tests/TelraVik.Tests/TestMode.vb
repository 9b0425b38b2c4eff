''' <summary>
''' Sets the programs' own test-mode variables to a fresh absolute root for one test, and
''' restores them after.
''' </summary>
Public NotInheritable Class TestMode
    Implements IDisposable

    Private ReadOnly saved As New Dictionary(Of String, String)
    Public ReadOnly Root As String

    Public Sub New(Optional server As String = "http://127.0.0.1:9/")
        Root = Path.Combine(Path.GetTempPath(), "telravik-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Root)
        SetVariable("TELRAVIK_TEST_MODE", "1")
        SetVariable("TELRAVIK_TEST_ROOT", Root)
        SetVariable("TELRAVIK_TEST_SERVER", server)
    End Sub

    Public Sub SetVariable(name As String, value As String)
        If Not saved.ContainsKey(name) Then saved(name) = Environment.GetEnvironmentVariable(name)
        Environment.SetEnvironmentVariable(name, value)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each pair In saved
            Environment.SetEnvironmentVariable(pair.Key, pair.Value)
        Next
        Try
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>Tests that change process-wide variables run one at a time.</summary>
<CollectionDefinition("process", DisableParallelization:=True)>
Public Class ProcessCollection
End Class
