Imports System.IO
Imports LanvaVel.HtmlHelp

''' <summary>CHM projects, their compilation and CHM collections, and their rules.</summary>
Public Class ChmTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test gets its own folder
    ''' from NewFolder, and files written by one test do not meet another's.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()

    ''' <summary>The repository's stubs\bin folder, found above the test assembly.</summary>
    Friend Shared Function StubsBin() As String
        ' The search starts at the test output directory and moves up one parent at a time until a
        ' directory holds stubs\bin\hhc.exe.
        Dim dir As String = AppContext.BaseDirectory
        Do Until System.IO.File.Exists(Path.Combine(dir, "stubs", "bin", "hhc.exe"))
            ' TrimEnd drops a trailing "/" so that GetDirectoryName gives the parent and not the
            ' same directory; for example "/repo/tests/bin/" becomes "/repo/tests/bin", then
            ' "/repo/tests". If no ancestor holds the file, the walk reaches the root,
            ' GetDirectoryName returns Nothing, and the next Path.Combine throws.
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return Path.Combine(dir, "stubs", "bin")
    End Function

    ''' <summary>Points Common.ConfigFile at a settings file naming the program for key.</summary>
    Friend Shared Sub UseProgram(ByVal folder As String, ByVal key As String, ByVal program As String)
        Dim config As String = Path.Combine(folder, "settings.config")
        ' Only the first call in a folder creates the file with an empty appSettings. Later calls
        ' append to that file, so the hxconv.exe and hxcomp.exe entries added in turn both stay in
        ' it.
        If Not System.IO.File.Exists(config) Then System.IO.File.WriteAllText(config, "<configuration><appSettings/></configuration>")
        Dim doc As New XmlDocument
        doc.Load(config)
        Dim add As XmlElement = doc.CreateElement("add")
        add.SetAttribute("key", key)
        add.SetAttribute("value", program)
        ' Each call appends a new add element and replaces nothing, so keys that differ
        ' accumulate.
        doc.SelectSingleNode("configuration/appSettings").AppendChild(add)
        doc.Save(config)
        ' This is set only after Save, so the file it names already holds the new entry when a
        ' compile reads the program path.
        Common.ConfigFile = config
    End Sub

    ''' <summary>
    ''' The title is written both as the title and as the first paragraph, so contents entries named
    ''' after a page can be checked against it; body goes after that paragraph.
    ''' </summary>
    Private Sub Page(ByVal file As String, ByVal title As String, Optional ByVal body As String = "")
        ' WriteAllText does not create folders, so the parent is made first; this lets callers
        ' write pages such as site\guide\a.htm directly.
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        System.IO.File.WriteAllText(file, "<html><head><title>" & title & "</title></head><body><p>" & title & "</p>" & body & "</body></html>")
    End Sub

    Friend Shared Function Build(ByVal project As String, ByVal settings As OneClickHelp.Configuration.PropertyGrid, Optional ByVal chmHxs As Byte = 0,
                                 Optional ByVal startPages As String = "default.htm") As HelpWare
        ' Every build uses the caption "Guide", so the outputs are named Guide.hhp, Guide.hhc and
        ' Guide.hhk (and Guide.HxC and so on for Help 2). The default page is always default.htm,
        ' and only files matching *.htm* are taken.
        Dim help As New HelpWare(project, "Guide", "default.htm", "", "Guide", "0x409 English (United States)", "*.htm*", startPages, settings)
        ' The other tests show what chmHxs selects: with 0 only the CHM project files are written,
        ' and with 1 the Help 2 files are also written and the HxS is compiled.
        help.BuildChmFiles(chmHxs)
        Return help
    End Function

    Private Function Entries(ByVal hhc As String) As String
        Dim doc As New Text.StringBuilder
        ' The pattern matches either a bare <UL> or </UL>, or a Name param followed, after
        ' whitespace only, by its Local param. Group 1 succeeds only for that pair.
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(System.IO.File.ReadAllText(hhc), "<UL>|</UL>|name=""Name"" value=""([^""]*)"">\s*<param name=""Local"" value=""([^""]*)""")
            ' A pair becomes "Name=Local;" and a tag becomes itself plus ";". For example, <UL>,
            ' then Name "Guide" with Local "default.htm", gives "<UL>;Guide=default.htm;", so
            ' nesting shows as <UL> and </UL> tokens.
            doc.Append(If(m.Groups(1).Success, m.Groups(1).Value & "=" & m.Groups(2).Value & ";", m.Value & ";"))
        Next
        Return doc.ToString
    End Function

    <Fact>
    Public Sub BuildChmFilesWritesTheProjectContentsAndIndexOfAPageTree()
        Dim export As String = SplitTests.WriteExport(folder, SplitTests.Body)
        Dim settings = SplitTests.Settings(Path.Combine(folder, "proj"), export)
        Dim project As String = SplitTests.Split(folder, settings, export)
        ' The jump settings are changed after the split and before Build, so they must reach the
        ' Main window line of the .hhp.
        settings.Jump1Url = "http://example.org/"
        settings.Jump1Text = "Site"
        Build(project, settings)

        Dim hhp As String = System.IO.File.ReadAllText(project & "\Guide.hhp")
        Assert.Contains("Compiled file=Guide.chm", hhp)
        Assert.Contains("Contents file=Guide.hhc", hhp)
        ' In this line the caption comes first, then the .hhc and .hhk names, the default page
        ' twice, and the jump URL and text set above; the remaining fields are checked verbatim.
        Assert.Contains("Main=""Guide"",""Guide.hhc"",""Guide.hhk"",""default.htm"",""default.htm"",""http://example.org/"",""Site"",,,0x63520,,0x4307e,[0,0,800,600],,,,,,,0", hhp)
        ' The search is cut at [FILES], so each listed entry, [ALIAS] and [MAP] included, must
        ' appear after that heading.
        Dim files As String = hhp.Substring(hhp.IndexOf("[FILES]"))
        For Each entry As String In {"h1_a_INSTALLATI\p1_installation.htm", "h1_a_INSTALLATI\h2_a_REQUIREMEN\p1_requirements.htm",
                                     "export_files\image001.gif", "h1_a_INSTALLATI\h2_b_STEPS\plus.gif", "_css\_style.css", "[ALIAS]", "[MAP]"}
            Assert.Contains(entry, files)
        Next
        ' The start page "Guide" is the root. Installation holds Requirements and Steps, and
        ' Settings holds Advanced, which holds Logging; every book opens its own <UL> before its
        ' children and closes it after them.
        Assert.Equal("<UL>;Guide=default.htm;<UL>;Installation=h1_a_INSTALLATI\p1_installation.htm;<UL>;" &
                     "Requirements=h1_a_INSTALLATI\h2_a_REQUIREMEN\p1_requirements.htm;Steps=h1_a_INSTALLATI\h2_b_STEPS\p1_steps.htm;</UL>;" &
                     "Settings=h1_b_SETTINGS\p1_settings.htm;<UL>;Advanced=h1_b_SETTINGS\h2_a_ADVANCED\p2_advanced.htm;<UL>;" &
                     "Logging=h1_b_SETTINGS\h2_a_ADVANCED\p1_logging.htm;</UL>;</UL>;</UL>;</UL>;", Entries(project & "\Guide.hhc"))
        Dim hhk As String = System.IO.File.ReadAllText(project & "\Guide.hhk")
        Assert.Contains("value=""Logging""", hhk)
        ' Besides the pages, the build copies the tree's script and image support files into _css.
        Assert.True(System.IO.File.Exists(project & "\_css\ftiens4.js"))
        Assert.True(System.IO.File.Exists(project & "\_css\vsplitter.gif"))
    End Sub

    <Fact>
    Public Sub CompileChmWritesTheChmThroughTheSettingsCompiler()
        Page(folder & "\site\default.htm", "Home")
        Page(folder & "\site\guide\a.htm", "Alpha")
        Page(folder & "\site\guide\b.htm", "Beta")
        ' Build runs before UseProgram, which shows that writing the project needs no compiler
        ' setting; only CompileChm reads it.
        Dim help As HelpWare = Build(Path.Combine(folder, "site"), New OneClickHelp.Configuration.PropertyGrid)
        UseProgram(folder, "hhc.exe", Path.Combine(StubsBin(), "hhc.exe"))
        ' This is a different path from the one Build returns; CompileChm gets the .hhp file
        ' explicitly.
        help.CompileChm(folder & "\site\Guide.hhp")
        Assert.True(New FileInfo(folder & "\site\Guide.chm").Length > 0)
    End Sub

    <Fact>
    Public Sub AProjectWithAHiddenChapterCompiles()
        Dim export As String = SplitTests.WriteExport(folder, SplitTests.Body)
        Dim names As String = Path.Combine(folder, "names.txt")
        ' A names line is a name, a quote, and a marker; "?" hides the h1_b_SETTINGS chapter, as
        ' the contents check below shows.
        System.IO.File.WriteAllText(names, "h1_b_SETTINGS""?")
        Dim settings = SplitTests.Settings(Path.Combine(folder, "proj"), export)
        Dim project As String = SplitTests.Split(folder, settings, export, names)
        Dim help As HelpWare = Build(project, settings)
        ' The hidden chapter's page leaves the contents, yet the project must still compile with
        ' that gap.
        Assert.DoesNotContain("p1_settings.htm", System.IO.File.ReadAllText(project & "\Guide.hhc"))
        UseProgram(folder, "hhc.exe", Path.Combine(StubsBin(), "hhc.exe"))
        help.CompileChm(project & "\Guide.hhp")
        Assert.True(System.IO.File.Exists(project & "\Guide.chm"))
    End Sub

    <Fact>
    Public Sub CreateChmCollectionMergesTheChmFilesInSortedOrder()
        Page(folder & "\site\default.htm", "Home")
        Build(Path.Combine(folder, "site"), New OneClickHelp.Configuration.PropertyGrid)
        UseProgram(folder, "hhc.exe", Path.Combine(StubsBin(), "hhc.exe"))
        ' A HelpWare built with no arguments compiles the .hhp, so compiling does not depend on
        ' the instance that wrote the project.
        Call New HelpWare().CompileChm(folder & "\site\Guide.hhp")
        Directory.CreateDirectory(folder & "\books")
        System.IO.File.Copy(folder & "\site\Guide.chm", folder & "\books\alpha.chm")
        System.IO.File.Copy(folder & "\site\Guide.chm", folder & "\books\beta.chm")

        ' The sort list gives the order of the books in the collection's contents, beta before
        ' alpha.
        Dim settings As New OneClickHelp.Configuration.PropertyGrid With {.ChmCollectionSortList = "beta, alpha"}
        Dim books As New Collection(folder & "\books", "Books", "0x409 English (United States)", settings)
        Dim hhp As String = books.CreateChmCollection(folder & "\books")

        ' [MERGE FILES] still lists alpha before beta, so the sort list does not reorder the merge
        ' list.
        Assert.Contains("[MERGE FILES]" & Environment.NewLine & "alpha.chm" & Environment.NewLine & "beta.chm", hhp)
        Assert.Contains("Default topic=CollectionMaster.htm", hhp)
        Dim hhc As String = System.IO.File.ReadAllText(folder & "\books\CollectionMaster.hhc")
        ' The second check makes sure "beta.chm::" is present at all; IndexOf gives -1 when a
        ' string is missing, and -1 would pass the first comparison.
        Assert.True(hhc.IndexOf("beta.chm::\beta.hhc") < hhc.IndexOf("alpha.chm::\alpha.hhc") AndAlso hhc.IndexOf("beta.chm::") > 0)
        Assert.Contains("value=""CollectionMaster.htm""", System.IO.File.ReadAllText(folder & "\books\CollectionMaster.hhk"))
        ' The generated CollectionMaster.htm lists each book name followed by CRLF and <br>.
        Assert.Contains("alpha" & vbCrLf & "<br>", System.IO.File.ReadAllText(folder & "\books\CollectionMaster.htm"))
        Assert.True(System.IO.File.Exists(folder & "\books\CollectionMaster.chm"))

        ' The same instance builds another folder from its own files.
        Directory.CreateDirectory(folder & "\more")
        System.IO.File.Copy(folder & "\site\Guide.chm", folder & "\more\gamma.chm")
        Page(folder & "\more\start.htm", "Start")
        Common.Project = settings
        ' The same Collection, built for \books, now takes \more; the result lists only gamma.chm,
        ' so the merge list comes from the folder passed here and not from the constructor.
        hhp = books.CreateChmCollection(folder & "\more")
        Assert.Contains("[MERGE FILES]" & Environment.NewLine & "gamma.chm" & Environment.NewLine, hhp)
        Assert.DoesNotContain("alpha.chm", hhp)
        ' When the folder holds a page, that page becomes the default topic instead of the
        ' generated CollectionMaster.htm.
        Assert.Contains("Default topic=start.htm", hhp)
    End Sub

    <Fact>
    Public Sub ACollectionNeedsAnExistingFolderWithChmFiles()
        Directory.CreateDirectory(folder & "\empty")
        Dim settings As New OneClickHelp.Configuration.PropertyGrid
        ' Assert.Throws in xUnit requires exactly System.Exception, so a derived exception type
        ' would fail the test. An existing folder with no CHM files gives a message that includes
        ' the projectPath.
        Dim empty = Assert.Throws(Of Exception)(Function() New Collection(folder & "\empty", "Books", "0x409", settings).CreateChmCollection(folder & "\empty"))
        Assert.Contains("No files to create a collection", empty.Message)
        Assert.Contains("projectPath = " & folder & "\empty", empty.Message)
        Dim missing = Assert.Throws(Of Exception)(Function() New Collection(folder & "\none", "Books", "0x409", settings).CreateChmCollection(folder & "\none"))
        ' A missing folder gives this exact message, with no other text.
        Assert.Equal(folder & "\none - Directory not exists!", missing.Message)
    End Sub

    <Fact>
    Public Sub FolderNamesHideOrLeaveOutPagesAndStartPagesChooseABooksLink()
        Page(folder & "\site\default.htm", "Home", "<script src=""_css/shared.js""></script>")
        Page(folder & "\site\hidden.htm", "Hidden")
        Page(folder & "\site\extra.htm", "Extra")
        Page(folder & "\site\single\only.htm", "Only")
        Page(folder & "\site\book\one.htm", "One", "<A NAME=""TTsetup""></A>")
        Page(folder & "\site\book\start.htm", "Start")
        Page(folder & "\site\deep\sub\inner.htm", "Inner")
        ' A quote then "?" hides a page from both the contents and the file list, and "-" leaves
        ' it out of the contents only. Any other text after the quote renames the folder or names
        ' the anchor.
        System.IO.File.WriteAllText(folder & "\site\_FolderName.txt", "hidden.htm""?" & vbCrLf & "extra.htm""-" & vbCrLf & "book""Chapter" & vbCrLf & "TTsetup""Setting up" & vbCrLf)
        ' "start.htm" as the start page makes each book link to its own start.htm when it has one.
        Build(Path.Combine(folder, "site"), New OneClickHelp.Configuration.PropertyGrid, 0, "start.htm")

        Dim contents As String = Entries(folder & "\site\Guide.hhc")
        ' The renamed book "Chapter" links to its start.htm, and its other page sits under it.
        Assert.Contains("Chapter=book\start.htm;<UL>;One=book\one.htm;</UL>;", contents)
        ' A folder with one page becomes a plain entry linking to that page, with no nested <UL>.
        Assert.Contains("single=single\only.htm;", contents)
        ' A folder holding only a subfolder links straight to the nested page.
        Assert.Contains("deep=deep\sub\inner.htm;", contents)
        Assert.DoesNotContain("single=single\only.htm;<UL>", contents)
        Assert.DoesNotContain("hidden.htm", contents)
        Assert.DoesNotContain("extra.htm", contents)
        Dim files As String = System.IO.File.ReadAllText(folder & "\site\Guide.hhp")
        Assert.Contains("extra.htm", files)
        Assert.DoesNotContain("hidden.htm", files)
        ' The tree image has to be on a line of its own in the .hhp; \r? lets the line end in
        ' CRLF.
        Assert.Matches("(?m)^minusHot\.gif\r?$", files)
        ' The index entry for anchor TTsetup takes the name "Setting up" from _FolderName.txt and
        ' links to the page that holds the anchor.
        Assert.Matches("value=""Setting up"">\s*<param name=""Local"" value=""book\\one\.htm#TTsetup""", System.IO.File.ReadAllText(folder & "\site\Guide.hhk"))
    End Sub

    <Fact>
    Public Sub AFolderWithASpaceIsRenamedAndTheLinksToItRewritten()
        ' The link spells the space as %20; the build must still find this link and rewrite it.
        Page(folder & "\site\default.htm", "Home", "<a href=""My%20Docs/a.htm"">A</a>")
        Page(folder & "\site\My Docs\a.htm", "Alpha")
        Page(folder & "\site\My Docs\b.htm", "Beta")
        Build(Path.Combine(folder, "site"), New OneClickHelp.Configuration.PropertyGrid)
        ' Build renames the folder, replacing the space with "_", and the old name must be gone.
        Assert.True(Directory.Exists(folder & "\site\My_Docs"))
        Assert.False(Directory.Exists(folder & "\site\My Docs"))
        ' Links in other pages are rewritten to the new folder name.
        Assert.Contains("href=""My_Docs/a.htm""", System.IO.File.ReadAllText(folder & "\site\default.htm"))
        Assert.Contains("My_Docs\b.htm", System.IO.File.ReadAllText(folder & "\site\Guide.hhp"))
    End Sub

    <Theory>
    <InlineData("echo Compilation failed", False)>
    <InlineData("echo broken >&2", True)>
    Public Sub TheCompilersReportFailsTheCompilationOnlyThroughErrorOutput(ByVal script As String, ByVal throws As Boolean)
        Dim compiler As String = Path.Combine(folder, "hhc.exe")
        ' This writes a shell script named hhc.exe. It ignores its arguments, so the missing p.hhp
        ' below does not matter.
        System.IO.File.WriteAllText(compiler, "#!/bin/sh" & vbLf & script & vbLf)
        ' The execute bit lets the script be started as a process on Unix.
        Process.Start("chmod", "+x " & compiler).WaitForExit()
        UseProgram(folder, "hhc.exe", compiler)
        Dim reported As New IO.StringWriter
        Dim oldError As IO.TextWriter = Console.Error
        ' Console.Error is captured because the compile reports there as well as through any
        ' exception.
        Console.SetError(reported)
        Try
            ' Record.Exception returns Nothing when the call does not throw.
            Dim ex As Exception = Record.Exception(Sub() Call New HelpWare().CompileChm(folder & "\p.hhp"))
            Assert.Equal(throws, ex IsNot Nothing)
            If throws Then Assert.Contains("broken", ex.Message)
            ' Output on stdout, even "Compilation failed", only writes "Errors found" to the error
            ' stream, while output on stderr throws and is also reported there.
            Assert.Contains(If(throws, "broken", "Errors found"), reported.ToString)
        Finally
            ' Restoring the stream in Finally keeps a failed assertion from leaving later tests
            ' writing into this StringWriter.
            Console.SetError(oldError)
        End Try
    End Sub
End Class
