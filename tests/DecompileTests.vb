Imports System.IO
Imports LanvaVel.HtmlHelp

''' <summary>Decompiling, merging a CHM into one page, Help 2 output, and their rules.</summary>
Public Class DecompileTests
    ''' <summary>
    ''' A fresh folder for each test, because xUnit makes a new instance per test.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()

    ''' <summary>Compiles a small site (default.htm, a.htm, b.htm) into folder\site\Guide.chm.</summary>
    Private Function CompiledChm(ByVal pageA As String, Optional ByVal home As String = "") As String
        Dim site As String = Path.Combine(folder, "site")
        Directory.CreateDirectory(site & "\topics")
        ' The home page declares UTF-8 and gets the home text after its paragraph, so a test can
        ' put a link there.
        System.IO.File.WriteAllText(site & "\default.htm", "<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=UTF-8""><title>Home</title></head><body><p>Home page</p>" & home & "</body></html>")
        System.IO.File.WriteAllText(site & "\topics\a.htm", "<html><head><title>Alpha</title></head><body>" & pageA & "</body></html>")
        ' Page b.htm always has the anchor "part", which the link tests use as a fragment.
        System.IO.File.WriteAllText(site & "\topics\b.htm", "<html><head><title>Beta</title></head><body><p>Beta text</p><a name=""part""></a><p>Part</p></body></html>")
        ChmTests.UseProgram(folder, "hhc.exe", Path.Combine(ChmTests.StubsBin(), "hhc.exe"))
        ' The chain configures nothing itself; UseProgram above must run first, or CompileChm has
        ' no hhc.exe to start.
        ChmTests.Build(site, New OneClickHelp.Configuration.PropertyGrid).CompileChm(site & "\Guide.hhp")
        Return site & "\Guide.chm"
    End Function

    <Fact>
    Public Sub DeCompileWritesThePagesAndContentsOfAChm()
        Dim chm As String = CompiledChm("<p>Alpha text</p>")
        Assert.True(HelpWare.DeCompile(chm, folder & "\out"))
        Assert.Contains("Alpha text", System.IO.File.ReadAllText(folder & "\out\topics\a.htm"))
        Assert.True(System.IO.File.Exists(folder & "\out\default.htm"))
        Assert.Contains("topics/b.htm", System.IO.File.ReadAllText(folder & "\out\Guide.hhc"))
        ' A missing CHM gives False instead of an exception.
        Assert.False(HelpWare.DeCompile(folder & "\missing.chm", folder & "\out2"))
    End Sub

    <Fact>
    Public Sub Chm2WordMergesTheTopicsInContentsOrderWithLinksAsAnchors()
        Dim chm As String = CompiledChm("<p>Colour text</p><a href=""b.htm"">to Beta</a>", "<a href=""topics/b.htm#part"">to the part</a>")
        HelpWare.DeCompile(chm, folder & "\out")
        Dim regexFile As String = Path.Combine(folder, "regex.txt")
        ' A regex line has the form pattern#replacement#option; here "colou?r" with IgnoreCase
        ' turns "Colour" into "COLOR" in the merged text.
        System.IO.File.WriteAllText(regexFile, "colou?r#COLOR#IgnoreCase" & vbCrLf)
        ' The topics are merged in contents order, Home, Alpha, then Beta, into one page named
        ' after the CHM (Guide.html).
        Dim merged As String = HelpWare.Chm2Word(chm, folder & "\out", regexFile)
        Dim text As String = System.IO.File.ReadAllText(merged)
        Assert.Equal("Guide.html", Path.GetFileName(merged))
        Assert.True(text.IndexOf("Home page") < text.IndexOf("COLOR text") AndAlso text.IndexOf("COLOR text") < text.IndexOf("Beta text"))
        ' A link to another topic becomes an in-page fragment named after the target file, and an
        ' <a name> with that file name marks the start of the target topic.
        Assert.Contains("<a href=""#b.htm"">to Beta</a>", text)
        ' A link that already has a fragment keeps only the fragment, so topics/b.htm#part becomes
        ' #part.
        Assert.Contains("<a href=""#part"">to the part</a>", text)
        Assert.Contains("<a name=""b.htm""></a>", text)
        Assert.DoesNotContain("Colour", text)
    End Sub

    <Fact>
    Public Sub ALinkLongerThanWordAllowsIsOnlyWarnedAbout()
        ' A 45-character fragment is over the link length the merge accepts.
        Dim longName As String = New String("x"c, 45)
        Dim chm As String = CompiledChm("<a href=""b.htm#" & longName & """>far</a>")
        HelpWare.DeCompile(chm, folder & "\out")
        Dim warnings As New StringWriter
        Dim oldError As TextWriter = Console.Error
        Console.SetError(warnings)
        Try
            ' AnswerNextDialog records each dialog that is shown and answers it with OK, so the
            ' merge does not wait.
            Dim shown = AnswerNextDialog(DialogResult.OK)
            ' An empty regex file path runs the merge with no replacements.
            Dim merged As String = HelpWare.Chm2Word(chm, folder & "\out", "")
            Assert.Single(shown)
            Assert.Contains("#" & longName & " - The link is too long", warnings.ToString)
            ' The long link is only warned about: one dialog, one line on stderr, and the link
            ' stays unchanged.
            Assert.Contains("<a href=""#" & longName & """>far</a>", System.IO.File.ReadAllText(merged))
        Finally
            Console.SetError(oldError)
        End Try
    End Sub

    <Fact>
    Public Sub Help2OutputConvertsTheChmProjectAndCompilesTheHxs()
        Dim site As String = Path.Combine(folder, "site")
        Directory.CreateDirectory(site & "\topics")
        System.IO.File.WriteAllText(site & "\default.htm", "<html><head><title>Home</title></head><body>Home</body></html>")
        System.IO.File.WriteAllText(site & "\topics\a.htm", "<html><head><title>Alpha</title></head><body>Alpha</body></html>")
        System.IO.File.WriteAllText(site & "\topics\b.htm", "<html><head><title>Гамма</title></head><body>Beta</body></html>")
        ' Both Help 2 programs are registered in the same settings file, because UseProgram
        ' appends.
        ChmTests.UseProgram(folder, "hxconv.exe", Path.Combine(ChmTests.StubsBin(), "hxconv.exe"))
        ChmTests.UseProgram(folder, "hxcomp.exe", Path.Combine(ChmTests.StubsBin(), "hxcomp.exe"))
        ' Passing 1 as chmHxs makes Build also convert to Help 2 and compile the HxS.
        Dim help As HelpWare = ChmTests.Build(site, New OneClickHelp.Configuration.PropertyGrid, 1)

        Assert.Contains("OutputFile=""Guide.HxS""", System.IO.File.ReadAllText(site & "\Guide.HxC"))
        Dim hxf As String = System.IO.File.ReadAllText(site & "\Guide.HxF")
        Assert.Contains("<File Url = ""topics\a.htm""/>", hxf)
        Assert.Contains("<File Url = ""default.htm""/>", hxf)
        Assert.Contains("<File Url = ""Guide.HxT""/>", hxf)
        Assert.Contains("<HelpIndex Name = ""K""", System.IO.File.ReadAllText(site & "\Guide.HxK"))
        Assert.Contains("Title=""Alpha"" Url=""topics/a.htm""", System.IO.File.ReadAllText(site & "\Guide.HxT"))
        ' A non-ASCII title must survive into the HxT unchanged.
        Assert.Contains("Title=""Гамма"" Url=""topics/b.htm""", System.IO.File.ReadAllText(site & "\Guide.HxT"))
        ' The compiled HxS is read as a zip archive whose entries use forward slashes.
        Using hxs = IO.Compression.ZipFile.OpenRead(site & "\Guide.HxS")
            Assert.Contains("topics/b.htm", hxs.Entries.Select(Function(e) e.FullName))
            Assert.Contains("default.htm", hxs.Entries.Select(Function(e) e.FullName))
        End Using

        System.IO.File.Delete(site & "\topics\b.htm")
        ' After a listed file is deleted, compiling again fails, and the message points to the
        ' compile log.
        Dim ex = Assert.Throws(Of Exception)(Function() help.CompileHxs(site & "\Guide.HxC", site))
        Assert.Contains("_compileLog.txt", ex.Message)
    End Sub
End Class
