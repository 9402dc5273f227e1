Imports System.IO
Imports LanvaVel.HtmlHelp

''' <summary>Web, ASP.NET and Help 3 outputs, and their rules.</summary>
Public Class WebTests
    ''' <summary>
    ''' Each test instance gets a fresh folder, and "proj" under it is the project every helper here
    ''' reads from.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()

    ''' <summary>
    ''' This is the Help 3 page template. varTitle, varId, varTocP, varTocO, varCss and varContent
    ''' are the placeholders the tests expect to be filled.
    ''' </summary>
    Private Const Help3Template As String = "<html><head><title>varTitle</title><meta name=""Microsoft.Help.Id"" content=""varId"" /><meta name=""Microsoft.Help.TocParent"" content=""varTocP"" /><meta name=""Microsoft.Help.TocOrder"" content=""varTocO"" />varCss</head><body>varContent</body></html>"

    ''' <summary>
    ''' Writes the export with the given body, sets the output type and template, and splits into
    ''' folder\proj. It returns the settings so a test can change more properties before calling
    ''' ChmTests.Build.
    ''' </summary>
    Private Function SplitAs(ByVal type As String, Optional ByVal template As String = "", Optional ByVal body As String = SplitTests.Body) As OneClickHelp.Configuration.PropertyGrid
        Dim export As String = SplitTests.WriteExport(folder, body)
        Dim settings = SplitTests.Settings(Path.Combine(folder, "proj"), export)
        settings.TypeCompiledHelp = type
        settings.HtmlTemplate = template
        SplitTests.Split(folder, settings, export)
        Return settings
    End Function

    Private Function Text(ByVal file As String) As String
        Return System.IO.File.ReadAllText(folder & "\proj\" & file)
    End Function

    <Fact>
    Public Sub HtmlOutputWritesTheIndexTheContentsPageAndTheTree()
        Dim settings = SplitAs("HTML")
        ChmTests.Build(Path.Combine(folder, "proj"), settings)
        ' The HTML index carries the 1ch_index meta marker and a frameset whose contents frame
        ' loads _contents.html.
        Assert.Contains("<meta content=OneClickHelpIndex name=1ch_index><title>Guide</title>", Text("index.html"))
        Assert.Contains("<frame src=""_contents.html"" name=""contents"">", Text("index.html"))
        Assert.Contains("src=""_css/_tree.js""", Text("_contents.html"))
        Assert.Contains("initializeDocument()", Text("_contents.html"))
        ' The tree script adds one line per heading. A node with children becomes a folder through
        ' insFld under an auxN variable, where N grows with depth (aux2 for h1, aux3 for h2). A
        ' leaf becomes an insDoc link. Advanced has a child, so it is a folder pointing at
        ' p2_advanced.htm while Logging is p1_logging.htm.
        Assert.Equal("USETEXTLINKS = 1" & vbCrLf & "foldersTree = gFld(""Guide"", """", 1)" & vbCrLf &
                     "aux2 = insFld(foldersTree, gFld(""Installation"", ""h1_a_INSTALLATI/p1_installation.htm"", 0))" & vbCrLf &
                     "insDoc(aux2, gLnk(""R"", ""Requirements"", ""h1_a_INSTALLATI/h2_a_REQUIREMEN/p1_requirements.htm""))" & vbCrLf &
                     "insDoc(aux2, gLnk(""R"", ""Steps"", ""h1_a_INSTALLATI/h2_b_STEPS/p1_steps.htm""))" & vbCrLf &
                     "aux2 = insFld(foldersTree, gFld(""Settings"", ""h1_b_SETTINGS/p1_settings.htm"", 0))" & vbCrLf &
                     "aux3 = insFld(aux2, gFld(""Advanced"", ""h1_b_SETTINGS/h2_a_ADVANCED/p2_advanced.htm"", 0))" & vbCrLf &
                     "insDoc(aux3, gLnk(""R"", ""Logging"", ""h1_b_SETTINGS/h2_a_ADVANCED/p1_logging.htm""))" & vbCrLf, Text("_css\_tree.js"))
        Assert.True(System.IO.File.Exists(folder & "\proj\_css\ftiens4.js"))
    End Sub

    <Fact>
    Public Sub AnIndexHtmlOfAnotherSiteIsLeftAloneForIndex1()
        Dim site As String = Path.Combine(folder, "site")
        Directory.CreateDirectory(site)
        ' The site holds a foreign index.html without the 1ch_index marker.
        System.IO.File.WriteAllText(site & "\default.htm", "<html><head><title>Home</title></head><body>Home</body></html>")
        System.IO.File.WriteAllText(site & "\index.html", "<html><head><title>Their index</title></head><body>Theirs</body></html>")
        ' Build is expected to leave that file untouched and write its own index as index1.html
        ' instead.
        ChmTests.Build(site, New OneClickHelp.Configuration.PropertyGrid With {.TypeCompiledHelp = "HTML"})
        Assert.Contains("Theirs", System.IO.File.ReadAllText(site & "\index.html"))
        Assert.Contains("name=1ch_index", System.IO.File.ReadAllText(site & "\index1.html"))
    End Sub

    <Fact>
    Public Sub AspxOutputWritesTheSiteMapTheMasterPageAndOneAspxPerPage()
        ' An ASPX template with a master-page directive, a CULTURE token and a content placeholder
        ' around varContent.
        Dim settings = SplitAs("ASPX", "<%@ Page Language=""C#"" MasterPageFile=""~/MasterPage.master"" CULTURE %><html><head><title>varTitle</title>varCss</head><body><asp:Content ContentPlaceHolderID=""ContentPlaceHolder1"" runat=""server"">varContent</asp:Content></body></html>")
        ChmTests.Build(Path.Combine(folder, "proj"), settings)

        Dim siteMap As New XmlDocument
        ' Web.SiteMap may begin with a byte order mark, so it is trimmed before parsing in the
        ' ASP.NET site-map namespace.
        siteMap.LoadXml(Text("Web.SiteMap").TrimStart(ChrW(&HFEFF)))
        Dim namespaces As New XmlNamespaceManager(siteMap.NameTable)
        namespaces.AddNamespace("s", "http://schemas.microsoft.com/AspNet/SiteMap-File-1.0")
        Dim root As XmlElement = CType(siteMap.SelectSingleNode("/s:siteMap/s:siteMapNode", namespaces), XmlElement)
        Assert.Equal("default.aspx", root.GetAttribute("url"))
        Dim settingsNode = siteMap.SelectSingleNode("//s:siteMapNode[@title='Settings']", namespaces)
        Assert.Same(root, settingsNode.ParentNode)
        ' ASPX output flattens folders into file names joined by hyphens. Logging sits under
        ' Advanced under Settings, and Settings is a direct child of the default.aspx root.
        Assert.Equal("h1_b_SETTINGS-h2_a_ADVANCED-p1_logging.aspx", settingsNode.SelectSingleNode("s:siteMapNode/s:siteMapNode", namespaces).Attributes("url").Value)
        Assert.Equal(2, siteMap.SelectNodes("//s:siteMapNode[@title='Installation']/s:siteMapNode", namespaces).Count)

        Dim page As String = Text("h1_a_INSTALLATI-p1_installation.aspx")
        Assert.StartsWith("<%@ Page Language=""C#"" MasterPageFile=""~/MasterPage.master""", page.TrimStart(ChrW(&HFEFF)))
        ' Links point at the flattened .aspx name, with the anchor kept.
        Assert.Contains("<a href=""h1_b_SETTINGS-p1_settings.aspx#_Toc3"">Settings</a>", page)
        ' The page has no head of its own, since the master page supplies the head and title.
        Assert.DoesNotContain("<head>", page)
        Assert.Contains("<title>Guide</title>", Text("MasterPage.master"))
        Assert.Contains("Page.Title = ""Guide"";", Text("MasterPage.master.cs"))
        Assert.True(System.IO.File.Exists(folder & "\proj\_css\_WebStyle.css"))
        ' No chapter folders and no default.htm remain for this output type.
        Assert.False(Directory.Exists(folder & "\proj\h1_a_INSTALLATI"))
        Assert.False(System.IO.File.Exists(folder & "\proj\default.htm"))
    End Sub

    <Fact>
    Public Sub GetValuePathNamesTheFoldersAboveAPage()
        Dim names As New Hashtable From {{"\", "Guide"}, {"\a", "Chapter"}, {"\a\b", "Section"}}
        Dim level As String = ""
        ' Keys are folder paths with a leading backslash, and "\" is the root. For a\b\page.htm
        ' the titles of \, \a and \a\b are joined with "/", and level is set to "2", the number of
        ' folders.
        Assert.Equal("Guide/Chapter/Section", New HelpWare().GetValuePath(names, "a\b\page.htm", level))
        Assert.Equal("2", level)
    End Sub

    <Fact>
    Public Sub Help3FillsTheIdsOfEachPageAndLinksThemByID()
        Dim settings = SplitAs("Help3", Help3Template)
        settings.SiteMap = "Guide"
        ChmTests.Build(Path.Combine(folder, "proj"), settings)

        Dim installation As String = Text("h1_a_INSTALLATI\p1_installation.htm")
        ' Ids read <SiteMap>-<project folder name>-<n>, where n counts pages in contents order.
        ' Installation is 1 with parent 0 and TocOrder 1.
        Assert.Contains("<meta name=""Microsoft.Help.Id"" content=""Guide-proj-1"" /><meta name=""Microsoft.Help.TocParent"" content=""Guide-proj-0"" /><meta name=""Microsoft.Help.TocOrder"" content=""1"" />", installation)
        Assert.Contains("<a href=""ms-xhelp:///?Id=Guide-proj-4"">Settings</a>", installation)
        ' The Replace turns the expected text into content="-1", which default.htm must contain.
        Assert.Contains("content=""Guide-proj--1""".Replace("Guide-proj--1", "-1"), Text("default.htm"))
        Dim logging As String = Text("h1_b_SETTINGS\h2_a_ADVANCED\p1_logging.htm")
        ' Advanced is 5 and Logging is 6, with Advanced as its parent.
        Assert.Contains("<meta name=""Microsoft.Help.Id"" content=""Guide-proj-6"" /><meta name=""Microsoft.Help.TocParent"" content=""Guide-proj-5"" />", logging)
    End Sub

    <Fact>
    Public Sub AHelp3PageAfterABooksSubtreeHangsUnderTheBooksParentAsInTheContents()
        ' An h2 Backup is appended after the Advanced/Logging subtree of Settings.
        Dim settings = SplitAs("Help3", Help3Template, SplitTests.Body & "<h2>Backup</h2>" & vbCrLf & "<p class=MsoNormal>Keep a copy.</p>" & vbCrLf)
        settings.SiteMap = "Guide"
        ChmTests.Build(Path.Combine(folder, "proj"), settings)
        ' Backup gets id 7 and hangs under Settings (4), not Advanced (5), matching its place in
        ' the contents.
        Assert.Contains("<meta name=""Microsoft.Help.Id"" content=""Guide-proj-7"" /><meta name=""Microsoft.Help.TocParent"" content=""Guide-proj-4"" />", Text("h1_b_SETTINGS\h2_b_BACKUP\p1_backup.htm"))
    End Sub
End Class
