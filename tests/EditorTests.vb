Imports System.IO
Imports System.ComponentModel
Imports OneClickHelp.Configuration

''' <summary>The project editor and the rules of its load and save.</summary>
Public Class EditorTests
    ''' <summary>
    ''' Each test gets its own folder, so p.1ch is never shared between tests.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()

    ''' <summary>A project file in the current layout, with extra lines before &lt;/configuration&gt;.</summary>
    Private Function ProjectFile(Optional ByVal extra As String = "") As String
        ' The same name p.1ch is used on every call, so calling again within a test overwrites the
        ' earlier project.
        Dim file As String = Path.Combine(folder, "p.1ch")
        Dim text As String = System.IO.File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "sample.1ch"))
        ' The extra lines go just before the closing tag, which makes them the last section in
        ' document order.
        System.IO.File.WriteAllText(file, text.Replace("</configuration>", extra & "</configuration>"))
        Return file
    End Function

    Private Function Value(ByVal file As String, ByVal section As String, ByVal key As String) As String
        Dim doc As New XmlDocument
        doc.Load(file)
        ' The key goes into the XPath unescaped, and the lookup takes the first add element with
        ' that key in the section.
        Dim node = doc.SelectSingleNode("configuration/" & section & "/add[@key='" & key & "']")
        ' A missing key gives Nothing, not an empty string.
        Return If(node Is Nothing, Nothing, node.Attributes("value").Value)
    End Function

    <Fact>
    Public Sub OpeningAnOldProjectUpgradesItAndShowsItsValues()
        Dim file As String = ProjectFile()
        ' The old layout stored the template under the key Body, with its markup XML-escaped.
        Dim old As String = System.IO.File.ReadAllText(file).Replace("<add key=""HtmlTemplate"" value=""""", "<add key=""Body"" value=""&lt;p&gt;varContent""")
        old = old.Replace("    <add key=""SpanTag"" value=""True"" />" & vbLf, "")
        ' The cut runs from Chm2Word up to ProjectSettings, which needs the sample to hold both,
        ' in that order; if either is missing, IndexOf gives -1 and Substring throws.
        old = old.Substring(0, old.IndexOf("  <Chm2Word>")) & old.Substring(old.IndexOf("  <ProjectSettings>"))
        System.IO.File.WriteAllText(file, old)

        Using form As New frmPropertyGrid(file)
            form.Show()
            Assert.Equal("Guide", form.Project.ChmCaption)
            Assert.Equal("1033 English (USA)", form.Project.LangId)
            Assert.Equal(20, form.Project.LengthFileName)
            Assert.Equal("<p>varContent", form.Project.HtmlTemplate)
            ' The upgrade rewrites the file on load, yet the project does not count as changed.
            Assert.False(form.Project.IsDirty)
            Assert.Equal(file, form.Controls("txtConfigFile").Text)
        End Using
        Dim upgraded As String = System.IO.File.ReadAllText(file)
        ' Opening alone upgrades the file on disk: Body becomes HtmlTemplate, and the missing keys
        ' are written as False.
        Assert.DoesNotContain("key=""Body""", upgraded)
        Assert.Equal("<p>varContent", Value(file, "WordHtmlToHtmls", "HtmlTemplate"))
        Assert.Equal("False", Value(file, "Chm2Word", "IsOpenWordFile"))
        Assert.Equal("False", Value(file, "WordHtmlToHtmls", "SpanTag"))
        Assert.Equal("False", Value(file, "Help3", "Branding"))
    End Sub

    <Fact>
    Public Sub AProjectFileTheStartCannotOpenIsReportedAndTheEmptyEditorOpens()
        ' Main is found by reflection on the editor's assembly and called like a start with one
        ' argument.
        Dim main = GetType(frmPropertyGrid).Assembly.GetType("OneClickHelp.Configuration.Program").GetMethod("Main", Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public)
        Dim shown = AnswerNextDialog(DialogResult.OK)
        Dim opened As String = "none"
        ' Main runs its own message loop and returns only when the editor closes. This timer ticks
        ' on that loop every 200 ms, waits for the editor to appear, records its file and closes
        ' it, so the test can continue.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim editor = Application.OpenForms.OfType(Of frmPropertyGrid).FirstOrDefault()
                                   If editor Is Nothing Then Exit Sub
                                   timer.Stop()
                                   opened = editor.ConfigurationFile
                                   editor.Close()
                               End Sub
        timer.Start()
        main.Invoke(Nothing, {New String() {Path.Combine(folder, "missing.1ch")}})
        ' Each recorded dialog reads as its caption followed by its buttons; exactly one error,
        ' from "Project Editor", is expected.
        Assert.Equal("Project Editor|OK", shown.Single())
        ' The editor that opens after the error has no file.
        Assert.Null(opened)
    End Sub

    <Fact>
    Public Sub EditingInTheGridMarksTheProjectDirty()
        Using form As New frmPropertyGrid(ProjectFile())
            form.Show()
            Dim properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(form.Project)
            Dim langId As PropertyDescriptor = properties("LangId")
            ' The language list is a fixed set offered by the converter, and only its values are
            ' allowed.
            Assert.Contains("1049 Russian (Russian Federation)", langId.Converter.GetStandardValues().Cast(Of String))
            Assert.Contains("1031 German (Germany)", langId.Converter.GetStandardValues().Cast(Of String))
            Assert.True(langId.Converter.GetStandardValuesExclusive())
            Assert.IsType(Of FoldersEditor)(properties("ProjectPath").GetEditor(GetType(Drawing.Design.UITypeEditor)))
            Assert.IsType(Of FilesEditor)(properties("RegexFile").GetEditor(GetType(Drawing.Design.UITypeEditor)))

            Dim grid As System.Windows.Forms.PropertyGrid = CType(form.Controls("PropertyGrid1"), System.Windows.Forms.PropertyGrid)
            Assert.Same(form.Project, grid.SelectedObject)
            ' Setting the value through the PropertyDescriptor goes the way the grid does, and it
            ' must mark the project changed.
            properties("HtmlTemplate").SetValue(form.Project, "<html>varContent</html>")
            Assert.True(form.Project.IsDirty)
            ' The template is also copied into the shared TextEdit.HtmlTemplate.
            Assert.Equal("<html>varContent</html>", TextEdit.HtmlTemplate)
        End Using
    End Sub

    <Fact>
    Public Sub SaveWritesEveryValueToItsSectionAndSaysSo()
        Dim file As String = ProjectFile()
        Using form As New frmPropertyGrid(file)
            form.Show()
            form.Project.ChmCaption = "Manual"
            form.Project.SpanTag = False
            form.Project.Version = "2.0"
            ' AnswerNextDialog is armed before each action, and each action shows exactly one
            ' dialog.
            Dim shown = AnswerNextDialog(DialogResult.OK)
            ' The button handler is private, so it is called by reflection; after a save the
            ' project is no longer changed.
            CallPrivate(form, "btnSave_Click", form, EventArgs.Empty)
            Assert.Equal("Application Configuration|OK", shown.Single())
            Assert.False(form.Project.IsDirty)

            form.Project.ChmCaption = "Manual 2"
            shown = AnswerNextDialog(DialogResult.OK)
            ' Ctrl+S on KeyUp saves too, with its own confirmation dialog.
            CallPrivate(form, "frmPropertyGrid_KeyUp", form, New KeyEventArgs(Keys.Control Or Keys.S))
            Assert.Single(shown)
        End Using
        ' Each value is written to its own section: the caption to ProjectSettings, SpanTag to
        ' WordHtmlToHtmls, and Version to Help3.
        Assert.Equal("Manual 2", Value(file, "ProjectSettings", "ChmCaption"))
        Assert.Equal("False", Value(file, "WordHtmlToHtmls", "SpanTag"))
        Assert.Equal("2.0", Value(file, "Help3", "Version"))
    End Sub

    <Theory>
    <InlineData(DialogResult.Yes, "Saved", False)>
    <InlineData(DialogResult.No, "Guide", False)>
    <InlineData(DialogResult.Cancel, "Guide", True)>
    Public Sub ExitOnAChangedProjectAsksToSave(ByVal answer As DialogResult, ByVal caption As String, ByVal staysOpen As Boolean)
        Dim file As String = ProjectFile()
        Using form As New frmPropertyGrid(file)
            form.Show()
            form.Project.ChmCaption = "Saved"
            Dim shown = AnswerNextDialog(answer)
            CallPrivate(form, "btnClose_Click", form, EventArgs.Empty)
            ' Closing a changed project asks once, with Yes, No and Cancel.
            Assert.Equal("Application Configuration|Yes|No|Cancel", shown.Single())
            ' Yes saves then closes, No closes without saving, and only Cancel leaves the form
            ' open; the file is checked after Using has disposed it.
            Assert.Equal(staysOpen, form.Visible)
        End Using
        Assert.Equal(caption, Value(file, "ProjectSettings", "ChmCaption"))
    End Sub

    <Fact>
    Public Sub DoubleClickOnThePathOpensTheFileInTheViewer()
        Dim file As String = ProjectFile()
        Dim bin As String = Path.Combine(folder, "bin")
        Directory.CreateDirectory(bin)
        Dim opened As String = Path.Combine(folder, "opened.txt")
        ' A shell script named notepad writes its first argument to opened.txt.
        System.IO.File.WriteAllText(Path.Combine(bin, "notepad"), "#!/bin/sh" & vbLf & "echo ""$1"" > '" & opened & "'" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(bin, "notepad")).WaitForExit()
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        ' Putting bin first on PATH, with Unix's ":" separator, makes that script the one started.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & oldPath)
        Try
            Using form As New frmPropertyGrid(file)
                form.Show()
                CallPrivate(form, "txtConfigFile_DoubleClick", form, EventArgs.Empty)
            End Using
            ' The viewer starts asynchronously, so the test waits up to 50 × 100 ms = 5 s for the
            ' file to appear.
            For i As Integer = 1 To 50
                If System.IO.File.Exists(opened) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal(file, System.IO.File.ReadAllText(opened).Trim())
        Finally
            ' PATH is restored in Finally so that a failure does not leak the change into later
            ' tests.
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
    End Sub

    <Fact>
    Public Sub ProgramAfterBackHomeNextMapsToProgramAfterBackHomeAndBack()
        Dim file As String = ProjectFile()
        Dim text As String = System.IO.File.ReadAllText(file).Replace("key=""ProgramAfterBackHomeNext"" value=""""", "key=""ProgramAfterBackHomeNext"" value=""after.sh""")
        System.IO.File.WriteAllText(file, text)
        Dim form As New frmPropertyGrid(file)
        ' The file key ProgramAfterBackHomeNext feeds the property ProgramAfterBackHome, and
        ' saving writes the property back under that key in Word2Help.
        Assert.Equal("after.sh", form.Project.ProgramAfterBackHome)
        form.Project.ProgramAfterBackHome = "next.sh"
        form.SaveConfiguration(file)
        Assert.Equal("next.sh", Value(file, "Word2Help", "ProgramAfterBackHomeNext"))
        ' SaveConfiguration called directly also clears the changed flag.
        Assert.False(form.Project.IsDirty)
    End Sub

    <Fact>
    Public Sub OfHtmlTemplatePathAndHtmlTemplateTheLaterWins()
        Dim file As String = ProjectFile("  <Extra>" & vbLf & "    <add key=""HtmlTemplatePath"" value=""later"" />" & vbLf & "  </Extra>" & vbLf)
        Dim text As String = System.IO.File.ReadAllText(file).Replace("key=""HtmlTemplate"" value=""""", "key=""HtmlTemplate"" value=""earlier""")
        System.IO.File.WriteAllText(file, text)
        ' HtmlTemplatePath comes after HtmlTemplate in the file and overrides it, so the value
        ' read last wins.
        Assert.Equal("later", New frmPropertyGrid(file).Project.HtmlTemplate)
    End Sub

    <Fact>
    Public Sub AValueCBoolCannotReadFailsTheLoadNamingTheFile()
        Dim file As String = ProjectFile()
        System.IO.File.WriteAllText(file, System.IO.File.ReadAllText(file).Replace("key=""OpenHelp"" value=""False""", "key=""OpenHelp"" value=""maybe"""))
        ' CBool cannot read "maybe"; the constructor throws and its message names the project
        ' file.
        Dim ex = Assert.Throws(Of Exception)(Function() New frmPropertyGrid(file))
        Assert.Contains("configurationFile = " & file, ex.Message)
    End Sub

    <Fact>
    Public Sub AKeyWithoutFallbackMissingStopsTheSaveAndKeepsItDirty()
        Dim file As String = ProjectFile()
        Dim form As New frmPropertyGrid(file)
        ' Filter is removed after the load, so only the save meets the missing key.
        System.IO.File.WriteAllText(file, System.IO.File.ReadAllText(file).Replace("    <add key=""Filter"" value=""*.htm*"" />" & vbLf, ""))
        form.Project.ChmCaption = "Lost"
        Assert.Throws(Of Exception)(Sub() form.SaveConfiguration(file))
        ' A failed save keeps the project changed, and the caption on disk stays "Guide".
        Assert.True(form.Project.IsDirty)
        Assert.Equal("Guide", Value(file, "ProjectSettings", "ChmCaption"))
    End Sub
End Class
