Namespace DraneRel.RegCell
''' <summary>
''' Must be set before Parse is clicked, because btnParse_Click calls it for each unparsed row with
''' no check for Nothing.
''' </summary>
Public Class ParseFilesForm
    Inherits Form

    Public _parser As Parser

    Friend lvFiles As New ListView With {.View = View.Details, .FullRowSelect = True, .Dock = DockStyle.Fill}
    Friend WithEvents btnAdd As New Button With {.Text = "Add..."}
    Friend WithEvents btnParse As New Button With {.Text = "Parse"}
    Friend btnClose As New Button With {.Text = "Close", .DialogResult = DialogResult.Cancel}

    Dim _openDialog As New OpenFileDialog With {.Multiselect = True, .Filter = "Text files|*.txt|All files|*.*"}

    Public Sub New()
        Dim vButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
        vButtons.Controls.AddRange({btnClose, btnParse, btnAdd})
        lvFiles.Columns.Add("File", 380)
        lvFiles.Columns.Add("Result", 80)
        Text = "Parse Files"
        Size = New Drawing.Size(500, 400)
        ' The list fills the form and is added before the bottom panel, so docking places the
        ' panel first and the list takes only the space above it.
        Controls.Add(lvFiles)
        Controls.Add(vButtons)
        CancelButton = btnClose
    End Sub

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdd.Click
        If _openDialog.ShowDialog(Me) = DialogResult.OK Then
            For Each vFile As String In _openDialog.FileNames
                ' The empty Result cell gives each row the SubItems(1) that btnParse_Click reads,
                ' and it marks the file as not yet parsed. A file picked twice gets two rows.
                lvFiles.Items.Add(vFile).SubItems.Add("")
            Next
        End If
    End Sub

    Private Sub btnParse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnParse.Click
        ' The list stays between openings: a file that has its result already is not imported again.
        For Each vItem As ListViewItem In lvFiles.Items
            If vItem.SubItems(1).Text = "" Then
                ' A file that can't be read throws out of the handler, and the rows after it stay
                ' unparsed.
                vItem.SubItems(1).Text = If(_parser.Parse(File.ReadAllText(vItem.Text)), "OK", "fails")
            End If
        Next
    End Sub

End Class
End Namespace
