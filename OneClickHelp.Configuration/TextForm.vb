''' <summary>
''' The template editor behind TextEdit: it shows InputText in a multi-line box; OK leaves the
''' edited text in InputText, Cancel leaves InputText as it was.
''' </summary>
Public Class TextForm
    Inherits Form

    Public Shared InputText As String

    Private ReadOnly txtInput As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Both, .WordWrap = False,
                                                   .AcceptsReturn = True, .AcceptsTab = True, .Dock = DockStyle.Fill}
    Private WithEvents btnOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right}
    Private ReadOnly btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}

    Public Sub New()
        Text = "HtmlTemplate"
        ClientSize = New Size(600, 400)
        StartPosition = FormStartPosition.CenterParent
        Dim buttons As New Panel With {.Dock = DockStyle.Bottom, .Height = 28}
        buttons.Controls.Add(btnOk)
        buttons.Controls.Add(btnCancel)
        Controls.Add(txtInput)
        Controls.Add(buttons)
        CancelButton = btnCancel
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        txtInput.Text = InputText
        MyBase.OnLoad(e)
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOk.Click
        InputText = txtInput.Text
    End Sub
End Class
