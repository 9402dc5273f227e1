Imports LanvaVel.HtmlHelp

''' <summary>
''' Splits a word-processor HTML export into a page tree, builds the CHM project of the tree and
''' compiles it: Example.exe [export.htm] [project folder].
''' </summary>
Module Example
    Sub Main(ByVal args As String())
        Dim export As String = IO.Path.GetFullPath(If(args.Length > 0, args(0), "examples/guide.htm"))
        Dim folder As String = IO.Path.GetFullPath(If(args.Length > 1, args(1), "examples/out/guide"))
        Dim settings As New OneClickHelp.Configuration.PropertyGrid With {
            .ProjectPath = folder, .FileFolder = export, .ChmCaption = "Guide", .LangId = "1033 English (USA)",
            .TypeCompiledHelp = "CHM", .SpaceReplace = "_", .LengthFileName = 20, .LengthNodeName = 10,
            .SpanTag = True, .AliasHhp = True, .BookType = True, .startPages = "default.htm"}

        ' The splitter takes the part after the last "\" as the folder's name (MONO_IOMAP=all maps "\").
        Dim splitter As New WordHtmlToHtmls(IO.Path.GetDirectoryName(folder) & "\" & IO.Path.GetFileName(folder), "", settings)
        splitter.Split(export, 2, "")
        If WordHtmlToHtmls.Bugs <> "" Then
            Console.WriteLine(WordHtmlToHtmls.Bugs)
            Return
        End If
        Console.WriteLine("Pages written to " & folder)

        Dim help As New HelpWare(folder, "Guide", "default.htm", "", "Guide", "0x409 English (United States)", "*.htm*", "default.htm", settings)
        help.BuildChmFiles(0)
        help.CompileChm(IO.Path.Combine(folder, "Guide.hhp"))
        Console.WriteLine("Compiled " & IO.Path.Combine(folder, "Guide.chm"))
    End Sub
End Module
