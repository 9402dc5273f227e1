Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers of the tests: a fresh temporary folder, a private handler called as the form calls it,
''' and a dialog answered by a timer so that no test waits on it.
''' </summary>
Friend Module TestSupport
    Friend Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "1ch-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Friend Function CallPrivate(ByVal target As Object, ByVal name As String, ParamArray args As Object()) As Object
        Dim method As MethodInfo = target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        Try
            Return method.Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Answers the next modal dialog with result and returns its text through the list.</summary>
    Friend Function AnswerNextDialog(ByVal result As DialogResult) As List(Of String)
        Dim seen As New List(Of String)
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each open As Form In Application.OpenForms
                                       If open.Modal Then
                                           timer.Stop()
                                           seen.Add(open.Text & "|" & String.Join("|", open.Controls.Cast(Of Control).Select(Function(c) c.Text)))
                                           open.DialogResult = result
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Return seen
    End Function
End Module
