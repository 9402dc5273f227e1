Imports EvlevikRetail.Common
Imports Constants = EvlevikRetail.Common.Logger.Constants

Public Class LineFromFile


    Friend Structure booksPages
        ''' <summary>
        ''' uroven
        ''' </summary>
        ''' <remarks></remarks>
        Dim level As Integer
        ''' <summary>
        ''' book or page
        ''' </summary>
        ''' <remarks></remarks>
        Dim type As String
        ''' <summary>
        ''' name of page
        ''' </summary>
        ''' <remarks></remarks>
        Dim name As String
        ''' <summary>
        ''' url of page (from contents file)
        ''' </summary>
        ''' <remarks></remarks>
        Dim url As String
        ''' <summary>
        ''' path of page (from contents file)
        ''' </summary>
        ''' <remarks></remarks>
        Dim path As String
    End Structure
    Public arrBooksPages As ArrayList
    Dim html As String = ""
    Dim arr As String()
    ''' <summary>
    ''' Starts at -1 so the first advance shows file 0.
    ''' </summary>
    Dim i As Integer = -1
    Public m_projectPath As String
    Private Sub LineFromFile_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Shows the first file on open, so arrBooksPages and m_projectPath must be set before the
        ' form loads.
        btnNextFile_Click("", Nothing)
        ToolTip1.SetToolTip(txtLineNumber, "Press ENTER to show line")
    End Sub

    Private Sub btnNextFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNextFile.Click
        i += 1
        ' Wraps round to the first file after the last.
        If i >= arrBooksPages.Count Then
            i = 0
        End If
        arr = EvlevikRetail.Common.IO.FilesAndDir.FileToArray(m_projectPath & "\" & arrBooksPages(i).url, vbCrLf, EvlevikRetail.Common.IO.FilesAndDir.Codes.UTF8)
        ' The line number is 1-based and stays the same across files, so a shorter file is
        ' reported here and the line box keeps its text.
        Try
            txtLine.Text = arr(CInt(txtLineNumber.Text) - 1)
        Catch ex As Exception
            Logger.Wrapper.ShowError(ex.ToString, Constants.MessageType.Error, True, False, True)
        End Try
        lblFile.Text = System.IO.Path.GetFileName(arrBooksPages(i).url)
        btnShowChar_Click("", Nothing)
    End Sub

    Private Sub btnNextLine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNextLine.Click
        ' The text is added to numerically, so "5" becomes "6".
        txtLineNumber.Text += 1
        Try
            txtLine.Text = arr(CInt(txtLineNumber.Text) - 1)
            btnShowChar_Click("", Nothing)
        Catch ex As Exception
            Logger.Wrapper.ShowError(ex.ToString, Constants.MessageType.Error, True, False, True)
        End Try

    End Sub

    Private Sub btnShowChar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShowChar.Click
        Try
            ' The column is 1-based: "80" shows from the 80th character. A column past the end
            ' shows "Err".
            txtChar.Text = txtLine.Text.Substring(txtCharNumber.Text - 1)
        Catch ex As Exception
            txtChar.Text = "Err"
        End Try
    End Sub

    Private Sub txtLineNumber_Enter(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtLineNumber.KeyDown
        ' Shows the line when the Enter key is pressed in the box, as its tooltip says.
        If e.KeyCode <> Keys.Enter Then Exit Sub
        Try
            txtLine.Text = arr(CInt(txtLineNumber.Text) - 1)
            btnShowChar_Click("", Nothing)
        Catch ex As Exception
            Logger.Wrapper.ShowError(ex.ToString, Constants.MessageType.Error, True, False, True)
        End Try
    End Sub

End Class
