''' <summary>The update runner program, which the build puts beside the add-in.</summary>
Friend NotInheritable Class UpdateRunnerFiles
    Friend Shared Function ResolveExecutable(addIn As Reflection.Assembly) As String
        Dim runner = IO.Path.Combine(IO.Path.GetDirectoryName(addIn.Location), "TelraVik.Updater.exe")
        If Not IO.File.Exists(runner) Then Throw New IO.FileNotFoundException("업데이트 실행 파일이 없습니다.", runner)
        Return runner
    End Function
End Class
