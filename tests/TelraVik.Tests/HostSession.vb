Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading.Tasks
Imports System.Windows.Forms

''' <summary>
''' Runs the Excel host stand-in in this process on the add-in of the test folder, as a user
''' starts it: registers the folder, opens the workbooks, answers every message box (keeping its
''' text) and runs the script once the workbooks are open, then closes the host.
''' </summary>
Public NotInheritable Class HostSession
    Public Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>The button to press on a message box whose text starts with the key; others are closed.</summary>
    Public ReadOnly Buttons As New Dictionary(Of String, String)

    ''' <summary>A copy of the shipped TelraVik.xlsm (or another name) in the folder.</summary>
    Public Shared Function MainWorkbook(folder As String, Optional name As String = "TelraVik.xlsm") As String
        Dim copy = Path.Combine(folder, name)
        File.Copy(Path.Combine(HostSession.Folder, "TelraVik.xlsm"), copy)
        Return copy
    End Function

    Public Sub Run(workbooks As String(), script As Func(Of ExcelHost, Task))
        Dim saved = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(ExcelHost.AddInKey).GetValue("Manifest")
        ' A user's desktop exists. Mono's file dialogs fall back to it when the folder they remember
        ' is gone, and refuse every file name while it is missing too.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
        Dim failure As ExceptionDispatchInfo = Nothing
        Try
            Using host As New ExcelHost(ExcelHost.Register(Folder), workbooks), closer As New Timer() With {.Interval = 20}
                AddHandler closer.Tick, Sub() AnswerMessages()
                closer.Start()
                AddHandler host.Shown, Async Sub()
                                           Try
                                               Await script(host)
                                           Catch ex As Exception
                                               failure = ExceptionDispatchInfo.Capture(ex)
                                           Finally
                                               host.Close()
                                           End Try
                                       End Sub
                host.ShowDialog()
            End Using
        Finally
            Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(ExcelHost.AddInKey)
                If saved Is Nothing Then key.DeleteValue("Manifest", False) Else key.SetValue("Manifest", saved)
            End Using
        End Try
        failure?.Throw()
    End Sub

    ''' <summary>Completes with the test log once it holds the text; fails after a minute.</summary>
    Public Shared Function Logged(root As String, text As String) As Task(Of String)
        Dim log = Path.Combine(root, "excel-validation.log")
        Return Until(Function() If(File.Exists(log) AndAlso File.ReadAllText(log).Contains(text), File.ReadAllText(log), Nothing), Function() text & " not logged: " & If(File.Exists(log), File.ReadAllText(log), ""))
    End Function

    ''' <summary>Completes with the probe's first answer other than Nothing; fails after a minute.</summary>
    Public Shared Function Until(Of T As Class)(probe As Func(Of T), Optional failure As Func(Of String) = Nothing) As Task(Of T)
        Dim done As New TaskCompletionSource(Of T)()
        Dim deadline = Date.Now.AddMinutes(1)
        Dim poll As New Timer() With {.Interval = 50}
        AddHandler poll.Tick, Sub()
                                  Dim found = probe()
                                  If found IsNot Nothing Then
                                      done.TrySetResult(found)
                                  ElseIf Date.Now > deadline Then
                                      done.TrySetException(New TimeoutException(failure?.Invoke()))
                                  Else
                                      Return
                                  End If
                                  poll.Dispose()
                              End Sub
        poll.Start()
        Return done.Task
    End Function

    ''' <summary>Completes with the first visible window that matches; fails after a minute.</summary>
    Public Shared Function Shown(match As Func(Of Form, Boolean), Optional failure As Func(Of String) = Nothing) As Task(Of Form)
        Return Until(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso match(f)), failure)
    End Function

    ''' <summary>Every control inside the parent, depth first.</summary>
    Public Shared Iterator Function Descendants(parent As Control) As IEnumerable(Of Control)
        For Each child As Control In parent.Controls
            Yield child
            For Each inner In Descendants(child) : Yield inner : Next
        Next
    End Function

    ''' <summary>Types a full path into Mono's file dialog and presses its Save/Open button.</summary>
    Public Shared Sub TypeFileName(dialog As Form, file As String)
        Descendants(dialog).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown AndAlso c.GetType() Is GetType(ComboBox)).Text = file
        dialog.AcceptButton.PerformClick()
    End Sub

    Private Sub AnswerMessages()
        ' Mono's message box is a form that keeps its text in a private field.
        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso f.GetType().Name = "MessageBoxForm").ToList()
            Dim text = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
            Messages.Add(text)
            Dim answer = Buttons.FirstOrDefault(Function(b) text.StartsWith(b.Key)).Value
            If answer Is Nothing Then box.Close() Else box.Controls.OfType(Of Button)().First(Function(b) b.Text = answer).PerformClick()
        Next
    End Sub
End Class
