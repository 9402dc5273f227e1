''' <summary>
''' The file picker behind FilesEditor: FilesDialogOpen asks for a file and leaves its path in
''' FileName; a cancelled dialog leaves FileName as it was.
''' </summary>
Public Class Files
    Inherits Form

    Public Shared Filter As String = ""
    Public Shared FileName As String

    Public Shared Sub FilesDialogOpen()
        Using dialog As New OpenFileDialog()
            If Filter <> "" Then dialog.Filter = Filter
            If FileName <> "" Then dialog.FileName = FileName
            If dialog.ShowDialog() = DialogResult.OK Then FileName = dialog.FileName
        End Using
    End Sub
End Class
