' Rebuilds a form laid out with absolutely positioned controls into a resizable, scrollable
' two-column form with a button strip along the bottom. Prepare sorts the existing controls into
' reading order, moves the buttons into a right-to-left flow panel, and pairs each label with the
' combo box or check box on its row. The rows go into a table inside an auto-scrolling panel. A
' local applyLayout closure derives spacing and column widths from the font height, and it reruns
' when the host panel resizes, when the font changes, or on a DPI change where that event exists.
' Finally the window is sized to its owner's screen, shrunk to its content and centred.
Imports System.Drawing
Imports System.Windows.Forms

Friend NotInheritable Class QuantityDialogLayout

    ''' <summary>
    ''' Expects window to still hold its original controls as direct children; ownerHandle only
    ''' picks the screen used for the starting size and position.
    ''' </summary>
    Friend Shared Sub Prepare(window As Form, ownerHandle As Integer)
        window.SuspendLayout()
        ' Automatic scaling is off because applyLayout scales spacing itself from the font height.
        window.AutoScaleMode = AutoScaleMode.None
        window.FormBorderStyle = FormBorderStyle.Sizable
        window.MaximizeBox = True
        window.StartPosition = FormStartPosition.Manual

        ' Top-then-Left order gives reading order, which both the button sequence and the row
        ' pairing below rely on.
        Dim controls = window.Controls.Cast(Of Control)() _
            .OrderBy(Function(c) c.Top) _
            .ThenBy(Function(c) c.Left) _
            .ToList()
        Dim actionButtons = controls.OfType(Of Button)().ToList()
        ' For a non-button TryCast yields Nothing, so the test holds; for a button it compares c
        ' with itself and fails.
        Dim fieldControls = controls.Where(Function(c) c IsNot TryCast(c, Button)).ToList()

        window.Controls.Clear()

        Dim host = New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True}
        Dim layout = New TableLayoutPanel() With {
        .AutoSize = False,
        .ColumnCount = 2,
        .Location = New Point(0, 0)
    }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        Dim buttons = New FlowLayoutPanel() With {
        .Dock = DockStyle.Bottom,
        .AutoSize = True,
        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .FlowDirection = FlowDirection.RightToLeft,
        .WrapContents = True
    }
        ' In RightToLeft flow the first control added ends up rightmost, so adding in reverse
        ' keeps the buttons' original left-to-right order.
        For Each actionButton In actionButtons.AsEnumerable().Reverse()
            actionButton.AutoSize = True
            actionButton.AutoSizeMode = AutoSizeMode.GrowAndShrink
            buttons.Controls.Add(actionButton)
        Next

        While fieldControls.Count > 0
            Dim caption = fieldControls(0)
            Dim [input] As Control = Nothing
            fieldControls.RemoveAt(0)

            ' A combo box sorted ahead of its label, with the label up to 8 pixels lower, is
            ' swapped so the label still lands in the caption column.
            If TypeOf caption Is ComboBox Then
                [input] = fieldControls.FirstOrDefault(
                Function(c) TypeOf c Is Label AndAlso Math.Abs(c.Top - caption.Top) <= 8 AndAlso c.Left < caption.Left)
                If [input] IsNot Nothing Then
                    fieldControls.Remove([input])
                    Dim swap = caption
                    caption = [input]
                    [input] = swap
                End If
            ElseIf TypeOf caption Is Label Then
                [input] = fieldControls.FirstOrDefault(
                Function(c) (TypeOf c Is ComboBox OrElse TypeOf c Is CheckBox) AndAlso Math.Abs(c.Top - caption.Top) <= 8 AndAlso c.Left > caption.Left)
                If [input] IsNot Nothing Then fieldControls.Remove([input])
            End If

            ' Unpaired controls, such as a lone label, combo box or text box, span both columns.
            Dim row = layout.RowCount
            layout.RowCount += 1
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layout.Controls.Add(caption, 0, row)
            If [input] IsNot Nothing Then
                layout.Controls.Add([input], 1, row)
            Else
                layout.SetColumnSpan(caption, 2)
            End If
        End While

        For Each cell As Control In layout.Controls
            cell.Dock = DockStyle.Fill
            If TypeOf cell Is Label Then
                DirectCast(cell, Label).AutoSize = True
            ElseIf TypeOf cell Is CheckBox Then
                DirectCast(cell, CheckBox).AutoSize = True
            ElseIf TypeOf cell Is ComboBox Then
                DirectCast(cell, ComboBox).IntegralHeight = False
            ElseIf TypeOf cell Is CheckedListBox Then
                DirectCast(cell, CheckedListBox).IntegralHeight = False
            End If
        Next

        host.Controls.Add(layout)
        window.Controls.Add(host)
        window.Controls.Add(buttons)

        Dim layoutInProgress = False
        Dim applyLayout As Action = Sub()
                                        ' The flag stops re-entry, because resizing the panels
                                        ' below can raise the handlers that call this closure
                                        ' again.
                                        If layoutInProgress OrElse window.IsDisposed Then Return
                                        layoutInProgress = True
                                        Try
                                            ' Scale never drops below 1; a font 27 pixels high
                                            ' gives scale 1.5, gap ceil(12) = 12 and pad ceil(24)
                                            ' = 24.
                                            Dim scale = Math.Max(1.0R, window.Font.Height / 18.0R)
                                            Dim gap = CInt(Math.Ceiling(8.0R * scale))
                                            Dim pad = CInt(Math.Ceiling(16.0R * scale))
                                            buttons.Padding = New Padding(pad, gap, pad, gap)
                                            For Each actionButton In actionButtons
                                                actionButton.Margin = New Padding(gap, 0, 0, 0)
                                                actionButton.Padding = New Padding(gap, gap \ 2, gap, gap \ 2)
                                                actionButton.MinimumSize = New Size(0, window.Font.Height + 2 * gap)
                                            Next
                                            layout.SuspendLayout()
                                            layout.Padding = New Padding(pad)
                                            ' Reserving the scroll bar width up front means a
                                            ' vertical scroll bar appearing later doesn't force
                                            ' horizontal scrolling.
                                            layout.Width = Math.Max(100, host.ClientSize.Width - SystemInformation.VerticalScrollBarWidth)
                                            ' The caption column takes 34% of the width, capped at
                                            ' 135 pixels per scale unit; a 500-pixel table at
                                            ' scale 1.5 gives min(170, 202.5) = 170.
                                            Dim labelWidth = CInt(Math.Min(layout.Width * 0.34R, 135.0R * scale))
                                            layout.ColumnStyles(0).SizeType = SizeType.Absolute
                                            layout.ColumnStyles(0).Width = labelWidth
                                            For Each cell As Control In layout.Controls
                                                cell.Margin = New Padding(0, gap \ 2, gap, gap \ 2)
                                                ' With width 500, pad 24, gap 12 and caption 170,
                                                ' inputs get 500 - 170 - 48 - 12 = 270, captions
                                                ' 158, and spanning cells 428, never below 40.
                                                Dim controlWidth = Math.Max(40, If(layout.GetColumnSpan(cell) = 2, layout.Width - 2 * pad - gap, If(layout.GetColumn(cell) = 0, labelWidth - gap, layout.Width - labelWidth - 2 * pad - gap)))
                                                cell.Width = controlWidth
                                                ' A width-only maximum (height 0) makes auto-sized
                                                ' labels and check boxes wrap inside their cell
                                                ' instead of widening it.
                                                If TypeOf cell Is Label OrElse TypeOf cell Is CheckBox Then cell.MaximumSize = New Size(controlWidth, 0)
                                                If TypeOf cell Is CheckedListBox Then cell.Height = CInt(window.Font.Height * 7.5)
                                                If TypeOf cell Is ComboBox Then DirectCast(cell, ComboBox).DropDownHeight = window.Font.Height * 9
                                            Next
                                            layout.ResumeLayout(True)
                                            ' The table isn't docked, so its height is set to its
                                            ' preferred height at the fixed width, and the host's
                                            ' scroll minimum follows it.
                                            layout.Height = layout.GetPreferredSize(New Size(layout.Width, 0)).Height
                                            host.AutoScrollMinSize = New Size(0, layout.Height)
                                            ' AutoScrollPosition reads back negative offsets but
                                            ' is set with positive ones, so this restores the
                                            ' current offset after relayout.
                                            host.AutoScrollPosition = New Point(0, Math.Abs(host.AutoScrollPosition.Y))
                                            host.PerformLayout()
                                        Finally
                                            layoutInProgress = False
                                        End Try
                                    End Sub
        AddHandler host.SizeChanged, Sub() applyLayout()
        AddHandler window.FontChanged, Sub() applyLayout()
        ' After a DPI change, shrinks and moves the window back inside the current screen's
        ' working area. Mono's WinForms has no DpiChanged, so it is hooked only where it exists.
        Dim dpiChanged = GetType(Form).GetEvent("DpiChanged")
        Dim keepOnScreen As EventHandler = Sub()
                                          Dim screenBounds = Screen.FromControl(window).WorkingArea
                                          window.Size = New Size(Math.Min(window.Width, screenBounds.Width), Math.Min(window.Height, screenBounds.Height))
                                          window.Location = New Point(Math.Max(screenBounds.Left, Math.Min(window.Left, screenBounds.Right - window.Width)), Math.Max(screenBounds.Top, Math.Min(window.Top, screenBounds.Bottom - window.Height)))
                                          applyLayout()
                                      End Sub
        ' The closure is rebuilt as the event's own handler type, since an EventHandler can't be
        ' attached to it directly.
        If dpiChanged IsNot Nothing Then dpiChanged.AddEventHandler(window, [Delegate].CreateDelegate(dpiChanged.EventHandlerType, keepOnScreen.Target, keepOnScreen.Method))

        Dim workingArea = Screen.FromHandle(New IntPtr(ownerHandle)).WorkingArea
        Dim scale0 = Math.Max(1.0R, window.Font.Height / 18.0R)
        window.MinimumSize = New Size(Math.Min(380, workingArea.Width), Math.Min(220, workingArea.Height))
        ' The size scales 650 by 640 with the font but stays 40 and 80 pixels inside the working
        ' area; at scale 1 on 1366 by 728 that is min(650, 1326) by min(640, 648).
        window.ClientSize = New Size(Math.Min(CInt(650.0R * scale0), Math.Max(300, workingArea.Width - 40)), _
                                     Math.Min(CInt(640.0R * scale0), Math.Max(180, workingArea.Height - 80)))
        window.ResumeLayout(True)
        applyLayout()
        ' Height only shrinks here, to the table plus the button strip and 8 pixels, so short
        ' forms leave no empty space.
        window.ClientSize = New Size(window.ClientSize.Width, Math.Min(window.ClientSize.Height, layout.PreferredSize.Height + buttons.PreferredSize.Height + 8))
        ' Centres on the owner's screen, with the vertical offset kept non-negative so the top
        ' stays inside the working area.
        window.Location = New Point(workingArea.Left + (workingArea.Width - window.Width) \ 2, workingArea.Top + Math.Max(0, (workingArea.Height - window.Height) \ 2))
        ' Runs again for the final client size, since the height change above resizes the host.
        applyLayout()
    End Sub

End Class
