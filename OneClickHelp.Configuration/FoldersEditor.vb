' Lets a property grid edit a property through a modal folder-selection step on Folders, and
' returns the shared folderName as the new value.
Imports System.Drawing.Design

Public Class FoldersEditor
    Inherits UITypeEditor
    Dim foldersForm As Folders
    Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
        If context IsNot Nothing AndAlso context.Instance IsNot Nothing Then
            Return UITypeEditorEditStyle.Modal
        End If
        Return MyBase.GetEditStyle(context)
    End Function
    Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
        foldersForm = New Folders
        Folders.FoldersDialogOpen()
        ' The incoming value is ignored, and folderName after the dialog becomes the result.
        Return Folders.folderName
    End Function
End Class
