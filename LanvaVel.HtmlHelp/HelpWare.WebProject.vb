' Prepares the output folder of a web help project. One method copies script, style and image
' assets embedded in the running assembly into the project's _css folder, skipping any file
' already there. The other writes the titled index page, then builds the contents page from an
' ordered list of book and page entries. It relies on state held elsewhere in the class and in
' Common: the index template, title, project path, contents templates and output file name. Option
' Compare Text makes the = string tests here case-insensitive, so an entry whose type is "B" is
' handled as a book just like "b".
Option Compare Text

Imports System.Drawing.Imaging
Imports System.IO
Imports EvlevikRetail.Common.IO

Partial Public Class HelpWare
#Region "Properties"
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns False without writing anything when projectPath is Nothing or is not an existing
    ''' directory. Each asset is written only if no file of that name exists yet in the _css folder,
    ''' so a rerun keeps edited copies and only restores missing ones. Text assets (.css, .js) are
    ''' converted to strings and written with WriteFile, while image assets are saved through the
    ''' returned object's Save method.
    ''' </summary>
    Protected Overridable Function PutResorcesToCss(ByVal projectPath As String) As Boolean
        'Procedure PutResorcesToCss
        ' To put resorces to css folder in web project

        'Checks
        If projectPath Is Nothing OrElse Not Directory.Exists(projectPath) Then Return False
        Try
            Dim res As Object
            ' With projectPath "C:\Help" this gives "C:\Help\_css\", and each asset file name is
            ' appended directly to it.
            Dim cssPath As String = projectPath & "\_css\"
            'Put _tree.css
            If Not File.Exists(cssPath & "_tree.css") Then
                ' Each resource is looked up, inside the assembly file that contains this code, by
                ' the same bare name used for the output file; the returned object is converted
                ' with ToString before it is written as text.
                res = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "_tree.css", Nothing)
                FilesAndDir.WriteFile(cssPath & "_tree.css", res.ToString, "")
            End If
            'Put _tree.js
            If Not File.Exists(cssPath & "_tree.js") Then
                res = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "_tree.js", Nothing)
                FilesAndDir.WriteFile(cssPath & "_tree.js", res.ToString, "")
            End If
            'Put VwdCmsSplitterBar.js
            If Not File.Exists(cssPath & "VwdCmsSplitterBar.js") Then
                res = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "VwdCmsSplitterBar.js", Nothing)
                FilesAndDir.WriteFile(cssPath & "VwdCmsSplitterBar.js", res.ToString, "")
            End If
            'Put vsplitter.gif
            If Not File.Exists(cssPath & "vsplitter.gif") Then
                res = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "vsplitter.gif", Nothing)
                ' res is declared As Object, so Save is resolved at run time against whatever
                ' GetEmbeddedResource returned for an image name; every image block below uses the
                ' same late-bound call.
                res.Save(cssPath & "vsplitter.gif", ImageFormat.Gif)

            End If
            'Put _treenodedot.gif
            If Not File.Exists(cssPath & "_treenodedot.gif") Then
                ' Each If block declares its own myImage, so the repeated name does not clash
                ' between blocks.
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "_treenodedot.gif", Nothing)
                myImage.Save(cssPath & "_treenodedot.gif", ImageFormat.Gif)
            End If
            'Put _treenodeminus.gif
            If Not File.Exists(cssPath & "_treenodeminus.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "_treenodeminus.gif", Nothing)
                myImage.Save(cssPath & "_treenodeminus.gif", ImageFormat.Gif)
            End If
            'Put _treenodeplus.gif
            If Not File.Exists(cssPath & "_treenodeplus.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "_treenodeplus.gif", Nothing)
                myImage.Save(cssPath & "_treenodeplus.gif", ImageFormat.Gif)
            End If
            'Put ftiens4.js
            If Not File.Exists(cssPath & "ftiens4.js") Then
                res = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "ftiens4.js", Nothing)
                FilesAndDir.WriteFile(cssPath & "ftiens4.js", res.ToString, "")
            End If
            'Put ua.js
            If Not File.Exists(cssPath & "ua.js") Then
                res = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "ua.js", Nothing)
                FilesAndDir.WriteFile(cssPath & "ua.js", res.ToString, "")
            End If
            'Put ftv2blank.gif
            If Not File.Exists(cssPath & "ftv2blank.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "ftv2blank.gif", Nothing)
                myImage.Save(cssPath & "ftv2blank.gif", ImageFormat.Gif)
            End If
            'Put ftv2mnode.gif
            If Not File.Exists(cssPath & "ftv2mnode.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "ftv2mnode.gif", Nothing)
                myImage.Save(cssPath & "ftv2mnode.gif", ImageFormat.Gif)
            End If
            'Put ftv2node.gif
            If Not File.Exists(cssPath & "ftv2node.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "ftv2node.gif", Nothing)
                myImage.Save(cssPath & "ftv2node.gif", ImageFormat.Gif)
            End If
            'Put ftv2lastnode.gif
            If Not File.Exists(cssPath & "ftv2lastnode.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "ftv2lastnode.gif", Nothing)
                myImage.Save(cssPath & "ftv2lastnode.gif", ImageFormat.Gif)
            End If
            'Put ftv2mlastnode.gif
            If Not File.Exists(cssPath & "ftv2mlastnode.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "ftv2mlastnode.gif", Nothing)
                myImage.Save(cssPath & "ftv2mlastnode.gif", ImageFormat.Gif)
            End If
            'Put ftv2plastnode.gif
            If Not File.Exists(cssPath & "ftv2plastnode.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "ftv2plastnode.gif", Nothing)
                myImage.Save(cssPath & "ftv2plastnode.gif", ImageFormat.Gif)
            End If
            'Put ftv2pnode.gif
            If Not File.Exists(cssPath & "ftv2pnode.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "ftv2pnode.gif", Nothing)
                myImage.Save(cssPath & "ftv2pnode.gif", ImageFormat.Gif)
            End If
            'Put ftv2vertline.gif
            If Not File.Exists(cssPath & "ftv2vertline.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "ftv2vertline.gif", Nothing)
                myImage.Save(cssPath & "ftv2vertline.gif", ImageFormat.Gif)
            End If
            'Put hxsBook.gif
            If Not File.Exists(cssPath & "hxsBook.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "hxsBook.gif", Nothing)
                myImage.Save(cssPath & "hxsBook.gif", ImageFormat.Gif)
            End If
            'Put hxsOpenBook.gif
            If Not File.Exists(cssPath & "hxsOpenBook.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "hxsOpenBook.gif", Nothing)
                myImage.Save(cssPath & "hxsOpenBook.gif", ImageFormat.Gif)
            End If
            'Put hxsPage.gif
            If Not File.Exists(cssPath & "hxsPage.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "hxsPage.gif", Nothing)
                myImage.Save(cssPath & "hxsPage.gif", ImageFormat.Gif)
            End If
            'Put copy.gif
            If Not File.Exists(cssPath & "copy.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "copy.gif", Nothing)
                myImage.Save(cssPath & "copy.gif", ImageFormat.Gif)
            End If
            'Put copyOn.png
            If Not File.Exists(cssPath & "copyOn.png") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "copyOn.png", Nothing)
                ' Only the two .png assets are saved with ImageFormat.Png; every other image uses
                ' ImageFormat.Gif.
                myImage.Save(cssPath & "copyOn.png", ImageFormat.Png)
            End If
            'Put expand.js
            If Not File.Exists(cssPath & "expand.js") Then
                res = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "expand.js", Nothing)
                FilesAndDir.WriteFile(cssPath & "expand.js", res.ToString, "")
            End If
            'Put slideshow.js
            If Not File.Exists(cssPath & "slideshow.js") Then
                res = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "slideshow.js", Nothing)
                FilesAndDir.WriteFile(cssPath & "slideshow.js", res.ToString, "")
            End If
            'Put slide-compressed.js
            If Not File.Exists(cssPath & "slide-compressed.js") Then
                res = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "slide-compressed.js", Nothing)
                FilesAndDir.WriteFile(cssPath & "slide-compressed.js", res.ToString, "")
            End If
            'Put slide-left.gif
            If Not File.Exists(cssPath & "slide-left.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "slide-left.gif", Nothing)
                myImage.Save(cssPath & "slide-left.gif", ImageFormat.Gif)
            End If
            'Put slide-right.gif
            If Not File.Exists(cssPath & "slide-right.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "slide-right.gif", Nothing)
                myImage.Save(cssPath & "slide-right.gif", ImageFormat.Gif)
            End If
            'Put slide-scroll-left.gif
            If Not File.Exists(cssPath & "slide-scroll-left.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "slide-scroll-left.gif", Nothing)
                myImage.Save(cssPath & "slide-scroll-left.gif", ImageFormat.Gif)
            End If
            'Put slide-scroll-right.gif
            If Not File.Exists(cssPath & "slide-scroll-right.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "slide-scroll-right.gif", Nothing)
                myImage.Save(cssPath & "slide-scroll-right.gif", ImageFormat.Gif)
            End If
            'Put slide-link.gif
            If Not File.Exists(cssPath & "slide-link.gif") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "slide-link.gif", Nothing)
                myImage.Save(cssPath & "slide-link.gif", ImageFormat.Gif)
            End If
            'Put PostQuote.png
            If Not File.Exists(cssPath & "PostQuote.png") Then
                Dim myImage = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly.Location, "PostQuote.png", Nothing)
                myImage.Save(cssPath & "PostQuote.png", ImageFormat.Png)
            End If
            'Success
            Return True
        Catch ex As Exception
            ' A failure at any step stops the remaining assets, leaves the ones already written on
            ' disk, and is rethrown with projectPath and the original error details in the
            ' message.
            Throw New Exception("Error in " & "HelpWare.PutResorcesToCss" & " " & ControlChars.NewLine & _
                "details : " & ControlChars.NewLine & _
                "projectPath = " & projectPath.ToString & ControlChars.NewLine & _
                EvlevikRetail.Common.Logger.FixIt.ErrorDetails(ex))
        End Try
    End Function
    ''' <summary>
    ''' Entries are read in display order, each carrying type, url, name and level; returns False
    ''' when the list is Nothing or empty. It first writes the titled index page, then builds the
    ''' contents markup from one template per entry and writes it to contentsFile, both in ASCII.
    ''' </summary>
    Protected Overridable Function BuildWebProject(ByVal arrBooksPages As ArrayList) As Boolean
        'Checks
        If arrBooksPages Is Nothing OrElse arrBooksPages.Count = 0 Then Return False
        ' i serves both the numbered index-file search and the entry loop further down.
        Dim i As Integer
        'Init
        Dim streams As EvlevikRetail.Common.IO.Streams = Nothing
        'Checks
        If arrBooksPages Is Nothing OrElse arrBooksPages.Count = 0 Then Return False
        Try
            ' The title placeholder is replaced in the index field itself, so once a call has run
            ' the stored template no longer holds |TITLE| and a later call keeps the first title.
            streams = New EvlevikRetail.Common.IO.Streams
            'Set the project title
            'Update the index file
            index = index.Replace("|TITLE|", m_title)
            'Put the index-file to project folder
            Dim sb As New Text.StringBuilder(index)
            'We update separately indexes in case the files are open
            'and also to avoid disk access error
            If File.Exists(Common.m_projectPath & "\index.html") Then
                ' An existing index.html is overwritten only when the marker meta tag is found
                ' past its second character. IndexOf returns -1 when the marker is absent, so a
                ' file without it, or with it at position 0 or 1, is left alone and the numbered
                ' files are tried instead. A missing index.html is written directly.
                If FilesAndDir.FileToString(Common.m_projectPath & "\index.html", 2, "") _
                .IndexOf("<meta content=OneClickHelpIndex name=1ch_index>") <= 1 Then GoTo NextIndexFile
            End If
            streams.StringBuilderToFile(sb, Common.m_projectPath & "\index.html", EvlevikRetail.Common.Coding.Encode.ASCII, Nothing)
            ' Skips the numbered search, so each call writes at most one index file.
            GoTo EndOfUpdate
NextIndexFile:
            ' Tries index1.html to index1000.html in order and writes the first that is missing or
            ' carries the marker past position 1. For example, with index.html and index1.html
            ' both lacking the marker and index2.html absent, index2.html is created. If all 1000
            ' lack the marker, no index file is written and the method carries on.
            For i = 1 To 1000
                If File.Exists(Common.m_projectPath & "\index" & CStr(i) & ".html") Then
                    If FilesAndDir.FileToString(Common.m_projectPath & "\index" & CStr(i) & ".html", 2, "") _
                    .IndexOf("<meta content=OneClickHelpIndex name=1ch_index>") <= 1 Then Continue For
                End If
                streams.StringBuilderToFile(sb, Common.m_projectPath & "\index" & CStr(i) & ".html", EvlevikRetail.Common.Coding.Encode.ASCII, Nothing)
                Exit For
            Next
EndOfUpdate:
            streams = Nothing
            'Parse the tree and update contents fiels
            Dim headerTempl As String = Common.contentsHeader
            ' The contents markup starts from the shared header template, and each entry's
            ' fragment is appended in list order.
            Dim s As New Text.StringBuilder(headerTempl)
            Dim diffLevels As Integer
            For i = 0 To arrBooksPages.Count - 1
                ' Type and url are read late-bound from the ArrayList element, while name and
                ' level go through CType to booksPages; any type other than "b" is handled as a
                ' page.
                If arrBooksPages(i).type = "b" Then
                    ' A book at position 0 is rendered with the page template instead of the book
                    ' template unless bookTypeHtml is set.
                    If i = 0 AndAlso Not bookTypeHtml Then
                        ' The inner Replace inserts the url, then every backslash in the result
                        ' becomes a slash, and only after that is the name inserted, so names keep
                        ' their backslashes; a url of "topics\intro.htm" ends up as
                        ' "topics/intro.htm". The book and page branches use the same order.
                        s = s.Append(Replace(Replace(Common.webPage, "|ListUrl|", arrBooksPages(i).url).Replace("\", "/"), "|ListName|", CType(arrBooksPages(i), booksPages).name))
                    Else
                        s = s.Append(Replace(Replace(Common.webBook, "|NodeUrl|", arrBooksPages(i).url).Replace("\", "/"), "|NodeName|", CType(arrBooksPages(i), booksPages).name))
                    End If
                Else
                    s = s.Append(Replace(Replace(Common.webPage, "|ListUrl|", CType(arrBooksPages(i), booksPages).url).Replace("\", "/"), "|ListName|", CType(arrBooksPages(i), booksPages).name))
                    If i <> arrBooksPages.Count - 1 Then
                        ' Only pages close nesting: the number of "</div></div>" pairs equals how
                        ' many levels the next entry rises above this page. A page at level 3
                        ' followed by an entry at level 1 closes 2 pairs, while a next entry at
                        ' the same or a deeper level gives 0 or less and closes none.
                        diffLevels = CType(arrBooksPages(i), booksPages).level - CType(arrBooksPages(i + 1), booksPages).level
                    Else
                        ' The last page unwinds the outline to level 1, so a final page at level 3
                        ' closes 2 pairs and one at level 1 closes none.
                        diffLevels = CType(arrBooksPages(i), booksPages).level - 1
                    End If
                    For l As Int16 = 0 To diffLevels - 1
                        s = s.Append("</div></div>")
                    Next
                End If
            Next
            'Put contents file
            streams = New EvlevikRetail.Common.IO.Streams
            ' contentsFile receives the full markup in ASCII encoding.
            streams.StringBuilderToFile(s, contentsFile, EvlevikRetail.Common.Coding.Encode.ASCII, Nothing)
            'Success
            Return True
        Catch ex As Exception
            ' Failures are rethrown with the method name and the original error details; the list
            ' contents are not included in the message.
            Throw New Exception("Error in " & "HelpWare.BuildWebProject" & " " & ControlChars.NewLine & _
                "details : " & ControlChars.NewLine & _
                "arrBooksPages " & ControlChars.NewLine & _
                EvlevikRetail.Common.Logger.FixIt.ErrorDetails(ex))
        Finally
            If streams IsNot Nothing Then streams = Nothing
        End Try
    End Function
#End Region
End Class
