' Part of the Excel stand-in: Excel's window, plainly. The active sheet in a grid under a menu built
' from the "Worksheet Menu Bar" controls; after each button the grid shows the row last activated.
Namespace Microsoft.Office.Interop.Excel

    Friend Class Window
        Inherits Form

        Dim _workbook As Workbook
        ''' <summary>
        ''' The grid is read-only, unlike Excel, where the user can edit cells.
        ''' </summary>
        Dim _grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}

        Public Sub New(ByVal aApplication As Application, ByVal aWorkbook As Workbook)
            _workbook = aWorkbook
            Dim vMenu As New MenuStrip
            ' The menu is built once, when the window is created, so controls added or changed
            ' later don't appear; Excel shows command bar changes at once.
            For Each vControl As Office.Core.CommandBarControl In aApplication.CommandBars("Worksheet Menu Bar").Controls
                vMenu.Items.Add(MenuItem(vControl))
            Next
            Text = "Excel"
            Size = New Drawing.Size(900, 500)
            Controls.Add(_grid)
            Controls.Add(vMenu)
            MainMenuStrip = vMenu
            ShowSheet()
        End Sub

        Private Function MenuItem(ByVal aControl As Office.Core.CommandBarControl) As ToolStripMenuItem
            Dim vItem As New ToolStripMenuItem(aControl.Caption) With {.Available = aControl.Visible}
            If TypeOf aControl Is Office.Core.CommandBarPopup Then
                For Each vChild As Office.Core.CommandBarControl In CType(aControl, Office.Core.CommandBarPopup).Controls
                    vItem.DropDownItems.Add(MenuItem(vChild))
                Next
            Else
                AddHandler vItem.Click, Sub()
                                            CType(aControl, Office.Core.CommandBarButton).Execute()
                                            ShowSheet()
                                        End Sub
            End If
            Return vItem
        End Function

        Private Sub ShowSheet()
            Dim vSheet As Worksheet = _workbook.ActiveSheet
            Dim vColumns As Integer = 1
            For Each vRow As Object() In vSheet._rows
                vColumns = Math.Max(vColumns, Array.FindLastIndex(vRow, Function(v) v IsNot Nothing) + 1)
            Next
            _grid.Rows.Clear()
            _grid.ColumnCount = vColumns
            For c As Integer = 1 To vColumns
                _grid.Columns(c - 1).HeaderText = If(c > 26, Chr(64 + (c - 1) \ 26), "") & Chr(65 + (c - 1) Mod 26)
            Next
            For r As Integer = 1 To vSheet._rows.Count
                Dim vCells(vColumns - 1) As Object
                For c As Integer = 1 To vColumns
                    vCells(c - 1) = vSheet.Cells(r, c).Text
                Next
                _grid.Rows(_grid.Rows.Add(vCells)).HeaderCell.Value = CStr(r)
            Next
            If vSheet.ActiveRow <= _grid.RowCount Then _grid.CurrentCell = _grid(0, vSheet.ActiveRow - 1)
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            e.Cancel = Not _workbook.Close()
            MyBase.OnFormClosing(e)
        End Sub
    End Class

End Namespace
