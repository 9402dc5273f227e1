' Lets a property grid edit a property through a modal file-selection step on Files, and returns
' the shared FileName as the new value.
Imports System.Drawing.Design

Public Class FilesEditor
    Inherits UITypeEditor
    Dim filesForm As Files
    Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
        If context IsNot Nothing AndAlso context.Instance IsNot Nothing Then
            Return UITypeEditorEditStyle.Modal
        End If
        Return MyBase.GetEditStyle(context)
    End Function
    Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
        filesForm = New Files
        Files.Filter = ""
        Files.FilesDialogOpen()
        ' The incoming value is ignored, and the result is whatever FileName holds after the
        ' dialog.
        Return Files.FileName
    End Function
End Class
