''' <summary>
''' The folder picker behind FoldersEditor: FoldersDialogOpen asks for a folder and leaves its path
''' in folderName; a cancelled dialog leaves folderName as it was.
''' </summary>
Public Class Folders
    Inherits Form

    Public Shared folderName As String

    Public Shared Sub FoldersDialogOpen()
        Using dialog As New FolderBrowserDialog()
            If folderName <> "" Then dialog.SelectedPath = folderName
            If dialog.ShowDialog() = DialogResult.OK Then folderName = dialog.SelectedPath
        End Using
    End Sub
End Class
