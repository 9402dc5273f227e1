Imports System.IO
Imports LanvaVel.HtmlHelp

''' <summary>Splitting a word-processor HTML export into a page tree and its rules.</summary>
Public Class SplitTests
    ''' <summary>
    ''' Each test gets its own class instance and so its own fresh temporary folder. The export, the
    ''' names file and the "proj" project folder of one test never share a directory with another
    ''' test's.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()

    ''' <summary>
    ''' The shared body holds two h1 chapters. Installation has the h2 sections Requirements and
    ''' Steps, and Settings has the h2 Advanced with the h3 Logging. The _Toc anchors, the link to
    ''' #_Toc3, the picture, the expandToggle/expandBegin/expandEnd trio and the note paragraph are
    ''' each checked below. Other tests edit this text with Replace, which silently does nothing if
    ''' the phrase it looks for changes here.
    ''' </summary>
    Friend Const Body As String = "<p class=MsoNormal>Welcome to the guide.</p>" & vbCrLf &
        "<h1><a name=""_Toc1""></a>Installation</h1>" & vbCrLf &
        "<p class=MsoNormal>See <a href=""#_Toc3"">Settings</a> for the options.</p>" & vbCrLf &
        "<h2>Requirements</h2>" & vbCrLf &
        "<p class=MsoNormal><span lang=EN-US>You need Mono.</span></p>" & vbCrLf &
        "<p class=MsoNormal><img width=1 height=1 src=""export_files/image001.gif""></p>" & vbCrLf &
        "<h2>Steps</h2>" & vbCrLf &
        "<p class=expandToggle>Show the steps</p>" & vbCrLf & "<p class=expandBegin>&nbsp;</p>" & vbCrLf &
        "<p class=MsoNormal>Run the installer.</p>" & vbCrLf & "<p class=expandEnd>&nbsp;</p>" & vbCrLf &
        "<h1><a name=""_Toc3""></a>Settings</h1>" & vbCrLf &
        "<p class=note>Change them with care.</p>" & vbCrLf &
        "<h2>Advanced</h2>" & vbCrLf & "<h3>Logging</h3>" & vbCrLf & "<p class=MsoNormal>Logs go to the console.</p>" & vbCrLf

    ''' <summary>Writes an export (with a picture in export_files) and returns its path.</summary>
    Friend Shared Function WriteExport(ByVal folder As String, ByVal body As String) As String
        ' The export is written into a "source" subfolder, so the "proj" project folder created
        ' beside it stays apart from the input files.
        Dim source As String = Path.Combine(folder, "source")
        Directory.CreateDirectory(Path.Combine(source, "export_files"))
        ' The picture is written from fixed bytes so that the body's relative src
        ' "export_files/image001.gif" points at a real file. Tests expect the project to get a
        ' copy of it, and a thumbnail made from it in the slide-show test.
        System.IO.File.WriteAllBytes(Path.Combine(source, "export_files", "image001.gif"), Convert.FromBase64String("R0lGODlhAQABAIAAAAAAAP///yH5BAEAAAAALAAAAAABAAEAAAICRAEAOw=="))
        Dim export As String = Path.Combine(source, "export.htm")
        ' Wraps the body in a minimal export page with a utf-8 meta, the title "Guide", a style
        ' block and a Section1 div. The length test later rewrites this exact
        ' "<title>Guide</title>" text, so it must stay as written.
        System.IO.File.WriteAllText(export, "<html>" & vbCrLf & "<head>" & vbCrLf & "<meta http-equiv=Content-Type content=""text/html; charset=utf-8"">" & vbCrLf &
            "<title>Guide</title>" & vbCrLf & "<style>" & vbCrLf & "<!--" & vbCrLf & "p.MsoNormal {margin:0cm;}" & vbCrLf & "-->" & vbCrLf & "</style>" & vbCrLf &
            "</head>" & vbCrLf & "<body lang=EN-US>" & vbCrLf & "<div class=Section1>" & vbCrLf & body & "</div>" & vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
        Return export
    End Function

    ''' <summary>
    ''' These are the baseline settings both test classes start from. Tests change single properties
    ''' on the returned object before splitting. LengthNodeName 10 cuts heading names in folder
    ''' names, for example INSTALLATION becomes INSTALLATI and REQUIREMENTS becomes REQUIREMEN.
    ''' </summary>
    Friend Shared Function Settings(ByVal project As String, ByVal export As String) As OneClickHelp.Configuration.PropertyGrid
        Return New OneClickHelp.Configuration.PropertyGrid With {
            .ProjectPath = project, .FileFolder = Path.ChangeExtension(export, ".doc"), .ChmCaption = "Guide",
            .LangId = "1033 English (USA)", .TypeCompiledHelp = "CHM", .SpaceReplace = "_", .LengthFileName = 20,
            .LengthNodeName = 10, .AliasHhp = True, .BookType = True, .startPages = "default.htm"}
    End Function

    ''' <summary>
    ''' Splits the export into the project folder of the settings. The splitter takes the part
    ''' after the last "\" as the folder's name, so it gets parent\name.
    ''' </summary>
    Friend Shared Function Split(ByVal folder As String, ByVal settings As OneClickHelp.Configuration.PropertyGrid, ByVal export As String,
                                 Optional ByVal names As String = "") As String
        Dim project As String = settings.ProjectPath
        ' The path is rebuilt as directory, a literal backslash and file name. All helpers here
        ' join project paths with backslashes.
        Dim splitter As New WordHtmlToHtmls(Path.GetDirectoryName(project) & "\" & Path.GetFileName(project), "", settings)
        ' The names argument is either empty or the path of a names file whose entries are name,
        ' title and page separated by double quotes (see the slide-show test).
        splitter.Split(export, 2, names)
        ' Returns the configured ProjectPath rather than the rebuilt string, so callers read
        ' outputs under the path they set.
        Return project
    End Function

    Private Function Text(ByVal project As String, ByVal file As String) As String
        Return System.IO.File.ReadAllText(project & "\" & file)
    End Function

    <Fact>
    Public Sub SplitWritesThePageTreeWithItsSectionsAndResolvedLinks()
        ' The welcome text gets the named entity &eacute; so the last assertion can check that
        ' default.htm carries it as the numeric reference &#233;.
        Dim export As String = WriteExport(folder, Body.Replace("Welcome to the guide.", "Welcome to the caf&eacute; guide."))
        Dim project As String = Split(folder, Settings(Path.Combine(folder, "proj"), export), export)

        ' Bugs is read from the type rather than an instance, so it is state shared across tests.
        ' That is why the assembly disables test parallelization. An empty string here means the
        ' split reported no problem.
        Assert.Equal("", WordHtmlToHtmls.Bugs)
        ' Text before the first h1 goes to default.htm. Each heading folder is named
        ' h<level>_<letter>_<upper-cased, cut name>, where the letter a, b orders siblings, and
        ' the page inside it is p1_<lower-cased heading>. Logging, an h3, lands as p1_logging.htm
        ' inside the Advanced folder rather than in a folder of its own.
        For Each page As String In {"default.htm", "h1_a_INSTALLATI\p1_installation.htm", "h1_a_INSTALLATI\h2_a_REQUIREMEN\p1_requirements.htm",
                                    "h1_a_INSTALLATI\h2_b_STEPS\p1_steps.htm", "h1_b_SETTINGS\p1_settings.htm",
                                    "h1_b_SETTINGS\h2_a_ADVANCED\p1_logging.htm", "_css\_style.css", "export_files\image001.gif"}
            Assert.True(System.IO.File.Exists(project & "\" & page), page)
        Next
        Dim names As String = Text(project, "_FolderName.txt")
        ' The names file may begin with a byte order mark, hence the TrimStart of U+FEFF. Each
        ' entry is folder, title and page separated by double quotes, and the _css entry comes
        ' first with "?" after it.
        Assert.StartsWith("_css""?", names.TrimStart(ChrW(&HFEFF)))
        Assert.Contains("h1_a_INSTALLATI""Installation""h1_a_INSTALLATI\p1_installation.htm", names)
        Assert.Contains("h1_a_INSTALLATI\h2_b_STEPS\p1_steps.htm""Steps", names)
        ' The alias file lists a numeric id and a page path under [ALIAS]. In the map file each
        ' #define repeats the same number twice, as the back-reference \1 checks.
        Assert.Matches("\[ALIAS\]\s+\d+=h1_a_INSTALLATI\\h2_a_REQUIREMEN\\p1_requirements\.htm", Text(project, "_aliasSection.txt"))
        Assert.Matches("\[MAP\]\s+#define (\d+) \1", Text(project, "_mapSection.txt"))

        Dim installation As String = Text(project, "h1_a_INSTALLATI\p1_installation.htm")
        Assert.Contains("<title>Installation</title>", installation)
        ' The #_Toc3 link is rewritten to the page that holds that anchor, with the anchor kept.
        ' The path climbs one level out of h1_a_INSTALLATI and enters h1_b_SETTINGS, using forward
        ' slashes.
        Assert.Contains("<a href=""../h1_b_SETTINGS/p1_settings.htm#_Toc3"">Settings</a>", installation)
        Assert.Contains("href=""../_css/_style.css""", installation)
        ' The Requirements page lies two folders deep, so its picture link climbs two levels to
        ' export_files at the project root.
        Assert.Contains("src=""../../export_files/image001.gif""", Text(project, "h1_a_INSTALLATI\h2_a_REQUIREMEN\p1_requirements.htm"))
        Dim steps As String = Text(project, "h1_a_INSTALLATI\h2_b_STEPS\p1_steps.htm")
        ' The expand trio becomes a toggle whose onclick names block sc0, and the paragraph
        ' between begin and end is wrapped in a div with that id. The page also links
        ' _css/expand.js, and plus.gif is copied beside the page.
        Assert.Contains("onclick=""expandcontent(this, 'sc0')""", steps)
        Assert.Matches("<div id=""sc0""[^>]*><p>Run the installer.</p></div>", steps)
        Assert.Contains("_css/expand.js", steps)
        Assert.True(System.IO.File.Exists(project & "\h1_a_INSTALLATI\h2_b_STEPS\plus.gif"))
        Assert.Contains("Welcome to the caf&#233; guide.", Text(project, "default.htm"))
    End Sub

    <Fact>
    Public Sub ADocumentWithoutH1WritesNoPageAndSaysSoInBugs()
        ' A body with no h1 at all, only an h2.
        Dim export As String = WriteExport(folder, "<h2>Only a second level</h2><p>Text</p>")
        Dim project As String = Split(folder, Settings(Path.Combine(folder, "proj"), export), export)
        ' Bugs is expected to be exactly the export path followed by the Split_1 message, and no
        ' .htm file is written anywhere in the project.
        Assert.Equal(export & StringsEn.Split_1, WordHtmlToHtmls.Bugs)
        Assert.Empty(Directory.GetFiles(project, "*.htm", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub ASlideShowAndALetterSpacingSpanTheNamesFileNamesAreConvertedInAChapter()
        ' The note paragraph in Settings is swapped for a letter-spacing span around "Glossary"
        ' and a SlideStart/SlideEnd block holding a one-picture table.
        Dim export As String = WriteExport(folder, Body.Replace("<p class=note>Change them with care.</p>",
            "<p class=MsoNormal>See the <span style='letter-spacing:.1pt'>Glossary</span>.</p>" & vbCrLf &
            "<p class=SlideStart>&nbsp;</p>" & vbCrLf & "<table><tr><td><img src=""export_files/image001.gif""></td></tr>" & vbCrLf &
            "<tr><td><p class=MsoNormal>The first slide</p></td></tr></table>" & vbCrLf & "<p class=SlideEnd>&nbsp;</p>"))
        Dim names As String = Path.Combine(folder, "names.txt")
        ' The single entry maps the name Glossary to a page, h1_c_REFERENCE\p1_reference.htm, that
        ' the export itself never creates.
        System.IO.File.WriteAllText(names, "Glossary""Glossary""h1_c_REFERENCE\p1_reference.htm")
        Dim settings = SplitTests.Settings(Path.Combine(folder, "proj"), export)
        ' Setting ThumbHeight makes the slide picture get a thumbnail image001Small.jpg in
        ' export_files. The Settings page links it one level up.
        settings.ThumbHeight = "80"
        Dim project As String = Split(folder, settings, export, names)

        Dim page As String = Text(project, "h1_b_SETTINGS\p1_settings.htm")
        ' The span is dropped and "Glossary" becomes a link to the names-file page. The
        ' backslashes are turned into slashes, and no "../" is added even though the page sits one
        ' folder deep.
        Assert.Contains("<a href=""h1_c_REFERENCE/p1_reference.htm"">Glossary</a>", page)
        Assert.Contains("The first slide", page)
        Assert.Contains("../export_files/image001Small.jpg", page)
        Assert.True(System.IO.File.Exists(project & "\export_files\image001Small.jpg"))
    End Sub

    <Fact>
    Public Sub LengthNodeNameAndLengthFileNameCutNames()
        Dim export As String = WriteExport(folder, Body)
        ' The export's title is made longer, yet default.htm is still expected with its fixed
        ' name.
        System.IO.File.WriteAllText(export, System.IO.File.ReadAllText(export).Replace("<title>Guide</title>", "<title>A guide to the program</title>"))
        Dim settings = SplitTests.Settings(Path.Combine(folder, "proj"), export)
        ' LengthNodeName 4 gives INST, SETT and ADVA. LengthFileName 8 cuts only the heading part
        ' of the page name, so installation becomes installa and the file is p1_installa.htm.
        settings.LengthNodeName = 4
        settings.LengthFileName = 8
        Dim project As String = Split(folder, settings, export)
        Assert.True(System.IO.File.Exists(project & "\h1_a_INST\p1_installa.htm"))
        Assert.True(Directory.Exists(project & "\h1_b_SETT\h2_a_ADVA"))
        Assert.True(System.IO.File.Exists(project & "\default.htm"))
        ' LengthFileName 0 means no cut, so the second split into the same project writes
        ' p1_installation.htm while folders stay cut to four letters.
        settings.LengthFileName = 0
        Split(folder, settings, export)
        Assert.True(System.IO.File.Exists(project & "\h1_a_INST\p1_installation.htm"))
    End Sub

    <Fact>
    Public Sub PagesOfOneNameInTwoFoldersGetAnAliasAndAMapLineEach()
        ' Two chapters each hold an h2 named Notes, so two pages named p1_notes.htm end up in
        ' different folders.
        Dim export As String = WriteExport(folder, "<h1>One</h1>" & vbCrLf & "<h2>Notes</h2>" & vbCrLf & "<p class=MsoNormal>First.</p>" & vbCrLf &
                                                   "<h1>Two</h1>" & vbCrLf & "<h2>Notes</h2>" & vbCrLf & "<p class=MsoNormal>Second.</p>" & vbCrLf)
        Dim project As String = Split(folder, Settings(Path.Combine(folder, "proj"), export), export)
        Dim aliases As String = Text(project, "_aliasSection.txt")
        Assert.Matches("\d+=h1_a_ONE\\h2_a_NOTES\\p1_notes\.htm", aliases)
        Assert.Matches("\d+=h1_b_TWO\\h2_a_NOTES\\p1_notes\.htm", aliases)
        ' Counts the lines that start with a number and "=" against the #define lines, expecting
        ' exactly one map line per alias.
        Assert.Equal(System.Text.RegularExpressions.Regex.Matches(aliases, "(?m)^\d+=").Count, System.Text.RegularExpressions.Regex.Matches(Text(project, "_mapSection.txt"), "#define").Count)
    End Sub

    <Fact>
    Public Sub SpanTagRemovesSpanLangAndStyleReplacementRenamesTheParagraph()
        Dim export As String = WriteExport(folder, Body)
        Dim settings = SplitTests.Settings(Path.Combine(folder, "proj"), export)
        ' With SpanTag, spans are removed but their text is kept.
        settings.SpanTag = True
        ' The value "note-blockquote" is expected to turn paragraphs of class note into blockquote
        ' elements.
        settings.StyleReplacement = "note-blockquote"
        Dim project As String = Split(folder, settings, export)
        Dim requirements As String = Text(project, "h1_a_INSTALLATI\h2_a_REQUIREMEN\p1_requirements.htm")
        Assert.Contains("You need Mono.", requirements)
        Assert.DoesNotContain("<span", requirements)
        Assert.Contains("<blockquote>Change them with care.</blockquote>", Text(project, "h1_b_SETTINGS\p1_settings.htm"))
    End Sub
End Class
