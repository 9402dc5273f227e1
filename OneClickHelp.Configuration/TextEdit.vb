' Property-grid editor that seeds TextForm's shared InputText from HtmlTemplate, shows TextForm
' modally and returns whatever InputText holds after it closes.
#Region " Imports "


Imports System.Drawing.Design

#End Region

Public Class TextEdit
    Inherits UITypeEditor

#Region " "

    ''' <summary>
    ''' Set this before editing starts: the incoming property value is ignored, and the dialog
    ''' starts from this text.
    ''' </summary>
    Public Shared HtmlTemplate As String
    Dim txtForm As TextForm

#End Region

    Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
        If context IsNot Nothing AndAlso context.Instance IsNot Nothing Then
            Return UITypeEditorEditStyle.Modal
        End If
        Return MyBase.GetEditStyle(context)
    End Function
    Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
        txtForm = New TextForm
        TextForm.InputText = HtmlTemplate
        txtForm.ShowDialog()
        txtForm.Dispose()
        Return TextForm.InputText
    End Function
End Class
