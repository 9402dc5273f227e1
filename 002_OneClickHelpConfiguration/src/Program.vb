''' <summary>
''' The start of the project editor: the file named on the command line is opened, or the empty
''' form without one.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        If args.Length > 0 Then
            Application.Run(New frmPropertyGrid(args(0)))
        Else
            Application.Run(New frmPropertyGrid())
        End If
    End Sub
End Module
