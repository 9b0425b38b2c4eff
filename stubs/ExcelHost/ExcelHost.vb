' Stands in for Excel's main window and the VSTO runtime's loader, which are not here: it finds the
' add-in registered for Excel (or named on the command line), starts it as VSTO does, and shows its
' ribbon and the open workbooks in one window.
Imports System.IO
Imports System.Reflection
Imports Microsoft.Office.Core
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The host window. Its handle is Excel's Hwnd. The ribbon shows the tabs, groups and buttons
''' that the ribbon's callbacks allow; the tree lists the open workbooks and their sheets, and a
''' click activates one.
''' </summary>
Public NotInheritable Class ExcelHost
    Inherits Form
    Implements IRibbonUI

    ''' <summary>Where Excel finds the add-in: the value Manifest, a file path or URI before "|".</summary>
    Public Const AddInKey As String = "Software\Microsoft\Office\Excel\Addins\TelraVik.RibbonAddIn"

    Public ReadOnly App As New Excel.Application()
    Public ReadOnly AddIn As IEntryPoint
    Public ReadOnly Ribbon As IRibbonExtensibility
    ''' <summary>What COM callers get as the add-in's Object.</summary>
    Public ReadOnly AutomationObject As Object
    Public ReadOnly Tabs As New TabControl With {.Dock = DockStyle.Top, .Height = 170}
    Private ReadOnly books As New TreeView With {.Dock = DockStyle.Fill}
    ''' <summary>The books, sheets and active sheet that the list shows.</summary>
    Private listed As String
    Private ReadOnly ui As XElement

    <STAThread>
    Public Shared Sub Main(args As String())
        Dim addInPath As String
        If args.Length > 0 AndAlso (Directory.Exists(args(0)) OrElse args(0).EndsWith(".dll", StringComparison.OrdinalIgnoreCase)) Then
            addInPath = Register(args(0))
            args = args.Skip(1).ToArray()
        Else
            addInPath = RegisteredAddIn()
        End If
        If addInPath Is Nothing OrElse Not File.Exists(addInPath) Then
            MessageBox.Show("등록된 추가 기능이 없습니다. 추가 기능 폴더를 지정해 주세요.", "Excel")
            Return
        End If
        Application.Run(New ExcelHost(addInPath, args))
    End Sub

    ''' <summary>Registers the add-in in a folder (or the given .dll) for the current user, and returns its path.</summary>
    Public Shared Function Register(folderOrFile As String) As String
        Dim path = IO.Path.GetFullPath(folderOrFile)
        If Directory.Exists(path) Then path = IO.Path.Combine(path, "TelraVik.RibbonAddIn.dll")
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(AddInKey)
            key.SetValue("Manifest", New Uri(path).AbsoluteUri & "|vstolocal")
            key.SetValue("LoadBehavior", 3)
        End Using
        Return path
    End Function

    Public Shared Function RegisteredAddIn() As String
        Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(AddInKey)
            Dim manifest = TryCast(key?.GetValue("Manifest"), String)
            If String.IsNullOrEmpty(manifest) Then Return Nothing
            Dim location = manifest.Split("|"c)(0)
            Dim uri As Uri = Nothing
            Return If(Uri.TryCreate(location, UriKind.Absolute, uri) AndAlso uri.IsFile, uri.LocalPath, location)
        End Using
    End Function

    ''' <summary>Loads the add-in and starts it; the workbooks open once the window is shown.</summary>
    Public Sub New(addInPath As String, workbookFiles As IEnumerable(Of String))
        Text = "Excel"
        Size = New Drawing.Size(1040, 640)
        Controls.Add(books)
        Controls.Add(Tabs)
        App.Hwnd = Handle.ToInt32()
        AddHandler books.NodeMouseClick, Sub(sender, e) e.Node.Tag.Activate()
        ' Excel's window follows its workbooks and the active sheet, also while the add-in has events off.
        Dim watch As New Timer With {.Interval = 100}
        AddHandler watch.Tick, Sub() ShowBooks()
        AddHandler FormClosed, Sub() watch.Dispose()
        watch.Start()

        ' VSTO creates the class marked StartupObject with a factory and the host's services.
        Dim addInType = Assembly.LoadFrom(addInPath).GetTypes().First(Function(t) t.IsDefined(GetType(StartupObjectAttribute), False))
        AddIn = CType(Activator.CreateInstance(addInType, New Microsoft.Office.Tools.Excel.ApplicationFactory(), New HostServices(App)), IEntryPoint)
        AddIn.Initialize()
        AddIn.InitializeDataBindings()
        Ribbon = AddIn.CreateRibbonExtensibilityObject()
        AutomationObject = AddIn.RequestComAddInAutomationService()
        If Ribbon IsNot Nothing Then
            ui = XElement.Parse(Ribbon.GetCustomUI("Microsoft.Excel.Workbook"))
            If ui.@onLoad IsNot Nothing Then CallByName(Ribbon, ui.@onLoad, CallType.Method, Me)
        End If
        AddIn.FinishInitialization()
        ShowRibbon()

        AddHandler Shown, Sub()
                              For Each file In workbookFiles
                                  Try
                                      App.Workbooks.Open(file)
                                  Catch ex As Exception
                                      MessageBox.Show(Me, ex.Message, "Excel")
                                  End Try
                              Next
                          End Sub
        AddHandler FormClosed, Sub() AddIn.OnShutdown()
    End Sub

    ''' <summary>Asks the ribbon's callbacks again for every control.</summary>
    Public Sub InvalidateRibbon() Implements IRibbonUI.Invalidate
        Dim selected = Tabs.SelectedTab?.Name
        ShowRibbon()
        If selected IsNot Nothing Then ActivateTab(selected)
    End Sub

    Public Sub ActivateTab(ControlID As String) Implements IRibbonUI.ActivateTab
        Dim page = Tabs.TabPages.Cast(Of TabPage)().FirstOrDefault(Function(p) p.Name = ControlID)
        If page IsNot Nothing Then Tabs.SelectedTab = page
    End Sub

    Private Sub ShowRibbon()
        Tabs.TabPages.Clear()
        If ui Is Nothing Then Return
        Dim ns = ui.Name.Namespace
        For Each tabXml In ui.Descendants(ns + "tab").Where(AddressOf IsVisible)
            Dim page As New TabPage(tabXml.@label) With {.Name = tabXml.@id}
            Dim groups As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True}
            For Each groupXml In tabXml.Elements(ns + "group").Where(AddressOf IsVisible)
                Dim buttons As New FlowLayoutPanel With {.Location = New Drawing.Point(4, 18), .AutoSize = True, .WrapContents = False}
                For Each buttonXml In groupXml.Elements(ns + "button").Where(AddressOf IsVisible)
                    Dim control = buttonXml
                    Dim button As New Button With {.Text = control.@label, .Name = control.@id, .AutoSize = True, .Enabled = IsEnabled(control)}
                    ' A disabled button raises no Click, so onAction runs only for an enabled control.
                    AddHandler button.Click, Sub() Callback(control, "onAction")
                    buttons.Controls.Add(button)
                Next
                Dim box As New GroupBox With {.Text = groupXml.@label, .Size = buttons.PreferredSize + New Drawing.Size(8, 24)}
                box.Controls.Add(buttons)
                groups.Controls.Add(box)
            Next
            page.Controls.Add(groups)
            Tabs.TabPages.Add(page)
        Next
    End Sub

    Private Function IsVisible(control As XElement) As Boolean
        If control.@getVisible IsNot Nothing Then Return CBool(Callback(control, "getVisible"))
        Return control.@visible <> "false"
    End Function

    Private Function IsEnabled(control As XElement) As Boolean
        If control.@getEnabled IsNot Nothing Then Return CBool(Callback(control, "getEnabled"))
        Return control.@enabled <> "false"
    End Function

    ''' <summary>Calls the ribbon method that the control's attribute names, with the control.</summary>
    Private Function Callback(control As XElement, attribute As String) As Object
        Return CallByName(Ribbon, control.Attribute(attribute).Value, CallType.Method, New RibbonControl(control))
    End Function

    Private Sub ShowBooks()
        Dim current = String.Join(vbLf, App.Workbooks.Cast(Of Excel.Workbook)().Select(Function(b) b.Name & vbTab & String.Join(vbTab, b.Worksheets.Cast(Of Object)().Select(Function(s) s.Name)))) &
            vbLf & App.ActiveWorkbook?.Name & vbTab & App.ActiveWorkbook?.ActiveSheet?.Name
        If current = listed Then Return
        listed = current
        books.BeginUpdate()
        books.Nodes.Clear()
        For Each book As Excel.Workbook In App.Workbooks
            Dim bookNode = books.Nodes.Add(book.Name)
            bookNode.Tag = book
            For Each sheet In book.Worksheets
                Dim sheetNode = bookNode.Nodes.Add(sheet.Name)
                sheetNode.Tag = sheet
                If book Is App.ActiveWorkbook AndAlso sheet Is book.ActiveSheet Then sheetNode.NodeFont = New Drawing.Font(books.Font, Drawing.FontStyle.Bold)
            Next
        Next
        books.ExpandAll()
        books.EndUpdate()
        Text = If(App.ActiveWorkbook Is Nothing, "Excel", App.ActiveWorkbook.Name & " - Excel")
    End Sub

    ''' <summary>A ribbon control as the callbacks see it: its id and tag from the ribbon XML.</summary>
    Public NotInheritable Class RibbonControl
        Implements IRibbonControl

        Public Sub New(control As XElement)
            Id = control.@id
            Tag = control.@tag
        End Sub

        Public ReadOnly Property Id As String Implements IRibbonControl.Id
        Public ReadOnly Property Tag As String Implements IRibbonControl.Tag
    End Class

    ''' <summary>The host objects VSTO hands the add-in: here only the Excel application.</summary>
    Private NotInheritable Class HostServices
        Implements IServiceProvider

        Private ReadOnly app As Excel.Application

        Public Sub New(app As Excel.Application)
            Me.app = app
        End Sub

        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return If(serviceType Is GetType(Excel.Application), app, Nothing)
        End Function
    End Class
End Class
