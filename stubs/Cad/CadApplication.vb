' Stand-in for the CAD program (AutoCAD/CADian), which is not here: no CAD system, only an
' application whose one drawing is read from the JSON file named by CAD_STANDIN_DRAWING, and whose
' prompts are answered by the user in plain windows (CadPickWindow). Members are those the add-in
' calls, late-bound.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace CadStandIn

    ''' <summary>The CAD application with its active drawing.</summary>
    <ComVisible(True), ProgId("AutoCAD.Application")>
    Public Class CadApplication
        Public Const DrawingVariable As String = "CAD_STANDIN_DRAWING"
        Private Shared current As CadApplication
        Private Shared currentKey As String
        Private window As Form

        Public Property ActiveDocument As CadDocument
        Public Property Visible As Boolean = True

        ''' <summary>Opens the drawing named by CAD_STANDIN_DRAWING, if any.</summary>
        Public Sub New()
            Dim path = Environment.GetEnvironmentVariable(DrawingVariable)
            If Not String.IsNullOrEmpty(path) Then ActiveDocument = New CadDocument(Me, path)
        End Sub

        ''' <summary>
        ''' The running instance: none while no drawing is named; a new one when the named file
        ''' changes, as when CAD is started again on another drawing.
        ''' </summary>
        Friend Shared Function Running() As CadApplication
            Dim path = Environment.GetEnvironmentVariable(DrawingVariable)
            If String.IsNullOrEmpty(path) Then Return Nothing
            Dim key = IO.Path.GetFullPath(path) & "|" & File.GetLastWriteTimeUtc(path).Ticks
            If key <> currentKey Then
                current = New CadApplication()
                currentKey = key
            End If
            Return current
        End Function

        ''' <summary>The handle of the program's (hidden) main window.</summary>
        Public ReadOnly Property HWND As Long
            Get
                If window Is Nothing Then window = New Form With {.Text = "CAD"}
                Return window.Handle.ToInt64()
            End Get
        End Property
    End Class

    ''' <summary>The drawing: model space, block definitions, system variables, selection sets.</summary>
    Public Class CadDocument
        Private ReadOnly app As CadApplication
        Private ReadOnly variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"CMDACTIVE", 0}}
        Friend LastPrompt As String = ""

        Public ReadOnly Property FullName As String
        Public ReadOnly Property ModelSpace As CadBlock
        Public ReadOnly Property Blocks As New CadBlocks()
        Public ReadOnly Property SelectionSets As CadSelectionSets
        Public ReadOnly Property Utility As CadUtility

        Friend Sub New(application As CadApplication, path As String)
            app = application
            FullName = IO.Path.GetFullPath(path)
            SelectionSets = New CadSelectionSets(Me)
            Utility = New CadUtility(Me)
            ModelSpace = CadDrawingFile.Read(FullName, Blocks, variables)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Path.GetFileName(FullName)
            End Get
        End Property

        Public Sub Activate()
            app.ActiveDocument = Me
        End Sub

        Public Function GetVariable(Name As String) As Object
            If Not variables.ContainsKey(Name) Then Throw New COMException("시스템 변수 이름이 잘못되었습니다: " & Name, &H80070057)
            Return variables(Name)
        End Function
    End Class

    ''' <summary>The command-line prompts: text and points.</summary>
    Public Class CadUtility
        Implements Autodesk.AutoCAD.Interop.IAcadUtility

        Private ReadOnly document As CadDocument

        Friend Sub New(document As CadDocument)
            Me.document = document
        End Sub

        ''' <summary>Shows the text on the command line, which here heads the next pick window.</summary>
        Public Sub Prompt(Message As String)
            document.LastPrompt = Message.Trim()
        End Sub

        ''' <summary>The point the user gives, as X, Y, Z; Esc is an error, as in CAD.</summary>
        Public Function GetPoint(Point As Object, Prompt As Object) As Object Implements Autodesk.AutoCAD.Interop.IAcadUtility.GetPoint
            Dim basePoint = If(Point Is Nothing, Nothing, CType(Point, Array).Cast(Of Object)().Select(Function(v) CDbl(v)).ToArray())
            Dim answer = CadPickWindow.PickPoint(document.FullName, CStr(Prompt).Trim(), basePoint)
            If answer Is Nothing Then Throw New COMException("사용자 입력이 취소되었습니다.", &H80004004)
            Return answer
        End Function
    End Class

    Public Class CadSelectionSets
        Private ReadOnly document As CadDocument
        Private ReadOnly names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(document As CadDocument)
            Me.document = document
        End Sub

        Public Function Add(Name As String) As CadSelectionSet
            If Not names.Add(Name) Then Throw New COMException("중복된 선택 세트 이름입니다: " & Name, &H80070057)
            Return New CadSelectionSet(document, Name, Sub() names.Remove(Name))
        End Function
    End Class

    ''' <summary>A named selection of model-space entities.</summary>
    Public Class CadSelectionSet
        Inherits CadEntityList

        Private ReadOnly document As CadDocument
        Private ReadOnly remove As Action

        Public ReadOnly Property Name As String

        Friend Sub New(document As CadDocument, name As String, remove As Action)
            Me.document = document
            Me.Name = name
            Me.remove = remove
        End Sub

        ''' <summary>The user picks entities in the drawing's list; Esc leaves the set empty.</summary>
        Public Sub SelectOnScreen()
            Entities.Clear()
            Entities.AddRange(CadPickWindow.PickEntities(document.FullName, document.LastPrompt, document.ModelSpace.Entities))
        End Sub

        Public Sub Delete()
            remove()
        End Sub
    End Class

    ''' <summary>The block definitions by name.</summary>
    Public Class CadBlocks
        Friend ReadOnly Definitions As New Dictionary(Of String, CadBlock)(StringComparer.OrdinalIgnoreCase)

        Public Function Item(Index As Object) As CadBlock
            If Not Definitions.ContainsKey(CStr(Index)) Then Throw New COMException("블록이 없습니다: " & CStr(Index), &H80020006)
            Return Definitions(CStr(Index))
        End Function
    End Class

    ''' <summary>Model space or a block definition: its entities and base point.</summary>
    Public Class CadBlock
        Inherits CadEntityList

        Public Property Name As String
        Public Property IsXRef As Boolean
        Public Property Origin As Double() = {0, 0, 0}
    End Class

    ''' <summary>Entities in drawing order, by index or enumerated.</summary>
    Public Class CadEntityList
        Implements IEnumerable

        Friend ReadOnly Entities As New List(Of CadEntity)

        Public ReadOnly Property Count As Integer
            Get
                Return Entities.Count
            End Get
        End Property

        Public Function Item(Index As Object) As CadEntity
            Return Entities(CInt(Index))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entities.GetEnumerator()
        End Function
    End Class

End Namespace
