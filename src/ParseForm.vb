Namespace DraneRel.RegCell
Public Class ParseForm
    Inherits Form

    Friend tbText As New TextBox With {.Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}
    ''' <summary>
    ''' When the form is shown with ShowDialog, this button's DialogResult closes it and becomes the
    ''' returned value; tbText keeps its text for the caller to read.
    ''' </summary>
    Friend btnOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
    Friend btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Dim vButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
        vButtons.Controls.AddRange({btnCancel, btnOk})
        Text = "Parse"
        Size = New Drawing.Size(500, 400)
        Controls.Add(tbText)
        Controls.Add(vButtons)
        ' Esc clicks Cancel. There is no AcceptButton, so Enter adds a new line in tbText.
        CancelButton = btnCancel
    End Sub

End Class
End Namespace
