' Stand-in for picking on the CAD program's screen (no CAD system here): the user chooses entities
' from a list of the drawing's model space, or types a point's X and Y.
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms

Namespace CadStandIn

    Friend NotInheritable Class CadPickWindow
        Friend Const EntityTitle As String = "CAD 객체 선택"
        Friend Const PointTitle As String = "CAD 점 지정"

        ''' <summary>The chosen entities, in drawing order; none when the user presses Esc.</summary>
        Friend Shared Function PickEntities(drawing As String, prompt As String, entities As List(Of CadEntity)) As List(Of CadEntity)
            Using window = Frame(EntityTitle, drawing, prompt)
                Dim list As New ListBox With {.Dock = DockStyle.Fill, .SelectionMode = SelectionMode.MultiExtended, .HorizontalScrollbar = True, .IntegralHeight = False}
                list.Items.AddRange(entities.ToArray())
                Dim all As New Button With {.Text = "전체 선택", .AutoSize = True}
                AddHandler all.Click, Sub()
                                          For i = 0 To list.Items.Count - 1
                                              list.SetSelected(i, True)
                                          Next
                                      End Sub
                window.Controls.Add(list)
                list.BringToFront()
                CType(window.AcceptButton, Button).Parent.Controls.Add(all)
                If window.ShowDialog() <> DialogResult.OK Then Return New List(Of CadEntity)
                Return list.SelectedItems.Cast(Of CadEntity)().ToList()
            End Using
        End Function

        ''' <summary>The point typed by the user (Z of the base point), or Nothing on Esc.</summary>
        Friend Shared Function PickPoint(drawing As String, prompt As String, basePoint As Double()) As Double()
            Using window = Frame(PointTitle, drawing, prompt & If(basePoint Is Nothing, "", "  (기준점 " & basePoint(0).ToString(CultureInfo.InvariantCulture) & ", " & basePoint(1).ToString(CultureInfo.InvariantCulture) & ")"))
                Dim fields As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(8)}
                Dim x As New TextBox With {.Name = "X", .Width = 150}, y As New TextBox With {.Name = "Y", .Width = 150}
                fields.Controls.AddRange({New Label With {.Text = "X", .AutoSize = True}, x, New Label With {.Text = "Y", .AutoSize = True}, y})
                window.Controls.Add(fields)
                fields.BringToFront()
                Dim point(2) As Double
                point(2) = If(basePoint Is Nothing OrElse basePoint.Length < 3, 0, basePoint(2))
                AddHandler window.FormClosing, Sub(sender, e)
                                                   ' A point that is not two numbers keeps the window open.
                                                   If window.DialogResult = DialogResult.OK AndAlso Not (Double.TryParse(x.Text, NumberStyles.Float, CultureInfo.InvariantCulture, point(0)) AndAlso
                                                       Double.TryParse(y.Text, NumberStyles.Float, CultureInfo.InvariantCulture, point(1))) Then e.Cancel = True
                                               End Sub
                If window.ShowDialog() <> DialogResult.OK Then Return Nothing
                Return point
            End Using
        End Function

        ''' <summary>A window with the drawing's name, the prompt on top and OK (Enter) / Esc below.</summary>
        Private Shared Function Frame(title As String, drawing As String, prompt As String) As Form
            Dim window As New Form With {.Text = title & " - " & IO.Path.GetFileName(drawing), .Width = 720, .Height = 460, .StartPosition = FormStartPosition.CenterScreen, .TopMost = True}
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
            Dim cancel As New Button With {.Text = "취소(Esc)", .DialogResult = DialogResult.Cancel, .AutoSize = True}
            Dim ok As New Button With {.Text = "확인(Enter)", .DialogResult = DialogResult.OK, .AutoSize = True}
            buttons.Controls.AddRange({cancel, ok})
            window.Controls.Add(New Label With {.Text = prompt, .Dock = DockStyle.Top, .Height = 40, .Font = New Font(Control.DefaultFont, FontStyle.Bold)})
            window.Controls.Add(buttons)
            window.AcceptButton = ok
            window.CancelButton = cancel
            Return window
        End Function
    End Class

End Namespace
