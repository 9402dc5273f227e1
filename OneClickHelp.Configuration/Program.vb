''' <summary>
''' The start of the project editor: the file named on the command line is opened, or the empty
''' form without one. A file that cannot be opened is reported and the empty form opens, from which
''' "..." picks another.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        Dim form As frmPropertyGrid = Nothing
        If args.Length > 0 Then
            Try
                form = New frmPropertyGrid(args(0))
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Project Editor", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
        Application.Run(If(form, New frmPropertyGrid()))
    End Sub
End Module
