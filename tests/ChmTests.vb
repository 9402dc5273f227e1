Imports System.IO
Imports LanvaVel.HtmlHelp

''' <summary>CHM projects (L2), their compilation (L3) and CHM collections (L10), and their rules.</summary>
Public Class ChmTests
    Private ReadOnly folder As String = NewFolder()

    ''' <summary>The repository's stubs\bin folder, found above the test assembly.</summary>
    Friend Shared Function StubsBin() As String
        Dim dir As String = AppContext.BaseDirectory
        Do Until System.IO.File.Exists(Path.Combine(dir, "stubs", "bin", "hhc.exe"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return Path.Combine(dir, "stubs", "bin")
    End Function

    ''' <summary>Points Common.ConfigFile at a settings file naming the program for key.</summary>
    Friend Shared Sub UseProgram(ByVal folder As String, ByVal key As String, ByVal program As String)
        Dim config As String = Path.Combine(folder, "settings.config")
        If Not System.IO.File.Exists(config) Then System.IO.File.WriteAllText(config, "<configuration><appSettings/></configuration>")
        Dim doc As New XmlDocument
        doc.Load(config)
        Dim add As XmlElement = doc.CreateElement("add")
        add.SetAttribute("key", key)
        add.SetAttribute("value", program)
        doc.SelectSingleNode("configuration/appSettings").AppendChild(add)
        doc.Save(config)
        Common.ConfigFile = config
    End Sub

    Private Sub Page(ByVal file As String, ByVal title As String, Optional ByVal body As String = "")
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        System.IO.File.WriteAllText(file, "<html><head><title>" & title & "</title></head><body><p>" & title & "</p>" & body & "</body></html>")
    End Sub

    Friend Shared Function Build(ByVal project As String, ByVal settings As OneClickHelp.Configuration.PropertyGrid, Optional ByVal chmHxs As Byte = 0,
                                 Optional ByVal startPages As String = "default.htm") As HelpWare
        Dim help As New HelpWare(project, "Guide", "default.htm", "", "Guide", "0x409 English (United States)", "*.htm*", startPages, settings)
        help.BuildChmFiles(chmHxs)
        Return help
    End Function

    Private Function Entries(ByVal hhc As String) As String
        Dim doc As New Text.StringBuilder
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(System.IO.File.ReadAllText(hhc), "<UL>|</UL>|name=""Name"" value=""([^""]*)"">\s*<param name=""Local"" value=""([^""]*)""")
            doc.Append(If(m.Groups(1).Success, m.Groups(1).Value & "=" & m.Groups(2).Value & ";", m.Value & ";"))
        Next
        Return doc.ToString
    End Function

    <Fact>
    Public Sub L2_BuildChmFilesWritesTheProjectContentsAndIndexOfAPageTree()
        Dim export As String = SplitTests.WriteExport(folder, SplitTests.Body)
        Dim settings = SplitTests.Settings(folder & "\proj", export)
        Dim project As String = SplitTests.Split(folder, settings, export)
        settings.Jump1Url = "http://example.org/"
        settings.Jump1Text = "Site"
        Build(project, settings)

        Dim hhp As String = System.IO.File.ReadAllText(project & "\Guide.hhp")
        Assert.Contains("Compiled file=Guide.chm", hhp)
        Assert.Contains("Contents file=Guide.hhc", hhp)
        Assert.Contains("Main=""Guide"",""Guide.hhc"",""Guide.hhk"",""default.htm"",""default.htm"",""http://example.org/"",""Site"",,,0x63520,,0x4307e,[0,0,800,600],,,,,,,0", hhp)
        Dim files As String = hhp.Substring(hhp.IndexOf("[FILES]"))
        For Each entry As String In {"h1_a_INSTALLATI\p1_installation.htm", "h1_a_INSTALLATI\h2_a_REQUIREMEN\p1_requirements.htm",
                                     "export_files\image001.gif", "h1_a_INSTALLATI\h2_b_STEPS\plus.gif", "_css\_style.css", "[ALIAS]", "[MAP]"}
            Assert.Contains(entry, files)
        Next
        Assert.Equal("<UL>;Guide=default.htm;<UL>;Installation=h1_a_INSTALLATI\p1_installation.htm;<UL>;" &
                     "Requirements=h1_a_INSTALLATI\h2_a_REQUIREMEN\p1_requirements.htm;Steps=h1_a_INSTALLATI\h2_b_STEPS\p1_steps.htm;</UL>;" &
                     "Settings=h1_b_SETTINGS\p1_settings.htm;<UL>;Advanced=h1_b_SETTINGS\h2_a_ADVANCED\p2_advanced.htm;<UL>;" &
                     "Logging=h1_b_SETTINGS\h2_a_ADVANCED\p1_logging.htm;</UL>;</UL>;</UL>;</UL>;", Entries(project & "\Guide.hhc"))
        Dim hhk As String = System.IO.File.ReadAllText(project & "\Guide.hhk")
        Assert.Contains("value=""Logging""", hhk)
        Assert.True(System.IO.File.Exists(project & "\_css\ftiens4.js"))
        Assert.True(System.IO.File.Exists(project & "\_css\vsplitter.gif"))
    End Sub

    <Fact>
    Public Sub L3_CompileChmWritesTheChmThroughTheSettingsCompiler()
        Page(folder & "\site\default.htm", "Home")
        Page(folder & "\site\guide\a.htm", "Alpha")
        Page(folder & "\site\guide\b.htm", "Beta")
        Dim help As HelpWare = Build(folder & "\site", New OneClickHelp.Configuration.PropertyGrid)
        UseProgram(folder, "hhc.exe", Path.Combine(StubsBin(), "hhc.exe"))
        help.CompileChm(folder & "\site\Guide.hhp")
        Assert.True(New FileInfo(folder & "\site\Guide.chm").Length > 0)
    End Sub
End Class
