' Turns an ordered list of booksPages entries into web and Help 3 output under m_projectPath; in
' each entry, type "b" marks a book, "p" a page, and level gives the depth. BuildWwwProject fills
' the index, contents and tree templates and writes index.html, _contents.html and _css\_tree.js.
' BuildAspxTree nests Web.SiteMap nodes by comparing the levels of neighbouring entries.
' BuildAspxFiles reads that Web.SiteMap, writes one .aspx per entry and deletes the source pages,
' while BuildHelp3 rewrites placeholders and links inside those same source pages. With Option
' Compare Text, = tests and Select Case on strings ignore case, so type "B" also counts as a book.
Option Compare Text

#Region "Import"

Imports System.IO
Imports System.Text
Imports EvlevikRetail.Common
Imports EvlevikRetail.Common.IO
Imports EvlevikRetail.Common.Coding
Imports EvlevikRetail.Common.Registry
Imports EvlevikRetail.Common.Text
Imports EvlevikRetail.Common.Logger

#End Region

Partial Public Class HelpWare

    #Region "Internal Variables"

    #End Region

    #Region "BuildWwwProject"

    ''' <summary>
    ''' Returns False for a missing or empty list; otherwise it writes the index page,
    ''' _contents.html and the JavaScript tree and returns True, turning any failure into a new
    ''' Exception.
    ''' </summary>
    Protected Overridable Function BuildWwwProject( _
                                    ByVal arrBooksPages As ArrayList _
                                    ) As Boolean

        'validate the arrBooksPages ArrayList
        If arrBooksPages Is Nothing OrElse arrBooksPages.Count = 0 Then Return False


        'validation
        If arrBooksPages Is Nothing OrElse _
            arrBooksPages.Count = 0 Then
            Return False
        Else
            Try

                'set up the index file
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
                ' The filled template goes into the index member, so on every call the title
                ' placeholder is replaced from the unchanged _index source.
                index = _index.Replace("|TITLE|", m_projectName)

                'declaration
                Dim i As Integer
                Dim objStreams As New EvlevikRetail.Common.IO.Streams

                'save the index file
                Dim sbIndex As New System.Text.StringBuilder(index)

                'find index page name
                If System.IO.File.Exists(m_projectPath & "\index.html") AndAlso _
                    FilesAndDir.FileToString(m_projectPath & "\index.html", 2, "").IndexOf("<meta content=OneClickHelpIndex name=1ch_index>") <= 1 Then

                    'the index.html file belongs to another page
                    '1000 index.html file
                    For n As Short = 1 To 1000
                        ' Tries index1.html to index1000.html in order and writes to the first
                        ' name that is free or already holds the marker past position 1, i.e. a
                        ' generated index. For example, if index1.html is foreign and index2.html
                        ' is missing, index2.html is written; if all 1000 are foreign, no index
                        ' file is written.
                        If Not System.IO.File.Exists(m_projectPath & "\index" & n & ".html") OrElse _
                            FilesAndDir.FileToString(m_projectPath & "\index" & n & ".html", 2, "").IndexOf("<meta content=OneClickHelpIndex name=1ch_index>") > 1 Then
                            objStreams.StringBuilderToFile(sbIndex, m_projectPath & "\index" & n & ".html", EvlevikRetail.Common.Coding.Encode.UTF8)
                            Exit For
                        End If

                    Next

                Else

                    ' Reached when index.html is absent or already carries the marker past its
                    ' first two characters, so an index generated earlier is overwritten.
                    objStreams.StringBuilderToFile(sbIndex, m_projectPath & "\index.html", EvlevikRetail.Common.Coding.Encode.UTF8)

                End If

                objStreams = Nothing

                'save the contents file
                FilesAndDir.WriteFile(m_projectPath & "\_contents.html", contents)

                Dim startTreeTemp As String
                ' The tree script is built on a copy, so startTree itself keeps its placeholders
                ' for later calls.
                startTreeTemp = startTree

                For i = 0 To arrBooksPages.Count - 1

                    ' The first entry never adds a book node, even when it is a book; the book
                    ' branch below starts at index 1.
                    If i = 0 Then
                        If CType(arrBooksPages.Item(i), booksPages).type = "b" Then

                        End If
                    End If

                    'add the level begin node
                    If i > 0 Then
                        ' Each later book appends bookTmp with IND set to its level and ParentName
                        ' set to aux plus level minus one, since - binds tighter than &; a book at
                        ' level 2 thus names aux1 as its parent.
                        If CType(arrBooksPages.Item(i), booksPages).type = "b" Then
                            startTreeTemp &= bookTmp.Replace("IND", CType(arrBooksPages.Item(i), booksPages).level) _
                            .Replace("ParentName", "aux" & CType(arrBooksPages.Item(i), booksPages).level - 1) _
                            .Replace("Caption", CType(arrBooksPages.Item(i), booksPages).name) _
                            .Replace("htmlRef", CType(arrBooksPages.Item(i), booksPages).url)
                        End If
                    End If

                    'add the page node
                    If i >= 0 Then
                        ' Pages at any position, the first included, append pageTmp with the same
                        ' aux parent naming as books.
                        If CType(arrBooksPages.Item(i), booksPages).type = "p" Then
                            startTreeTemp &= pageTmp.Replace("ParentName", "aux" & CType(arrBooksPages.Item(i), booksPages).level - 1 _
                                                             ).Replace("Caption", CType(arrBooksPages.Item(i), booksPages).name _
                                                                       ).Replace("htmlRef", CType(arrBooksPages.Item(i), booksPages).url)

                        End If
                    End If

                Next

                'resolve problem in the path
                startTreeTemp = startTreeTemp.Replace("|TITLE|", m_title).Replace("\", "/")

                ' Scans aux0 to aux10 and renames only the lowest-numbered name found past the
                ' first character to foldersTree, so the shallowest parent becomes the tree root.
                ' For example, with entries at levels 1 and 2, aux0 becomes foldersTree and aux1
                ' is left as is.
                For i = 0 To 10
                    If startTreeTemp.IndexOf("aux" & i) > 0 Then
                        startTreeTemp = startTreeTemp.Replace("aux" & i, "foldersTree")
                        Exit For
                    End If
                Next

                ' The integer 0 is converted to the string "0" for the placeholder.
                startTreeTemp = startTreeTemp.Replace("<isOpen>", 0)

                'save tree file as tree.js
                FilesAndDir.WriteFile(m_projectPath & "\_css\_tree.js", startTreeTemp)

                Return True

            Catch ex As Exception
                ' The caught exception is folded into the message text of a new Exception, and
                ' that text names BuildWebProject.
                Throw New Exception("Error in HelpWare.BuildWebProject " & vbNewLine & _
                   "details : " & vbNewLine & "arrBooksPages " & vbNewLine & _
                   FixIt.ErrorDetails(ex))
            End Try
        End If

    End Function

    #End Region

    #Region "BuildAspxTree"

    ''' <summary>
    ''' Returns False for a missing or empty list; otherwise it builds the site map text, prefixing
    ''' each tree link with http, and returns True. AspxTree.htm and Web.SiteMap are deleted first,
    ''' and only Web.SiteMap is written again.
    ''' </summary>
    Protected Overridable Function BuildAspxTree( _
                ByVal arrBooksPages As ArrayList, ByVal http As String) As Boolean

        'validate the arrBooksPages ArrayList
        If arrBooksPages Is Nothing OrElse arrBooksPages.Count = 0 Then Return False


        'declaration
        Dim ht As New Hashtable
        Dim k As Integer
        Dim levelOut As Integer = 0
        Dim objStreams As New EvlevikRetail.Common.IO.Streams

        'declaration aspxTree.htm and siteMap file
        Dim bufferAspxTree As String = ""
        Dim nodeTmpAspxTree As String
        Dim bufferSiteMap As String = ""
        Dim nodeTmpSiteMap As String = ""
        ' Starts at "0"; it is handed to GetValuePath with each entry and then substituted for the
        ' nodeLevel placeholder.
        Dim valuePathStringId As String = "0"
        'set the aspxTree and the sitemap file path
        aspxTreeFile = m_projectPath & "\AspxTree.htm"
        Dim sitemapFile = m_projectPath & "\Web.SiteMap"

        'delete AspxTree.htm file
        FilesAndDir.FileDelete(aspxTreeFile)

        'delete sitemap file
        FilesAndDir.FileDelete(sitemapFile)

        Try

            For k = 0 To arrBooksPages.Count - 1

                ' Level differences are taken only from the third entry on, so for the first two
                ' entries levelOut stays 0 and no node is closed before them.
                If (k - 1) > 0 Then
                    levelOut = CType(arrBooksPages.Item(k), booksPages).level - CType(arrBooksPages.Item(k - 1), booksPages).level
                End If

                'set the end node in aspxTree
                If levelOut < 0 Then

                    'set the end node for the hierarchy objects
                    For j As Integer = 0 To ((0 - levelOut) - 1)
                        ' One end tag per level dropped: a previous level of 3 and a current level
                        ' of 1 give levelOut -2 and two closings in both buffers.
                        bufferAspxTree &= aspxNodeEnd & Environment.NewLine
                        bufferSiteMap &= siteMapNodeEnd & Environment.NewLine
                    Next

                End If


                nodeTmpAspxTree = aspxNodeBody

                'reset the node part
                nodeTmpAspxTree = nodeTmpAspxTree.Replace("NodeText", CType(arrBooksPages.Item(k), booksPages).name _
                                                           ).Replace("httpUrl", http & CType(arrBooksPages.Item(k), booksPages).url)

                'set the key get the path file
                Dim tempUrl As String = CType(arrBooksPages.Item(k), booksPages).path.Replace(m_projectPath, "")
                ' The key is the entry's path minus the project folder, with "\" standing for the
                ' folder itself. Two entries with the same key make Hashtable.Add throw, which the
                ' Catch below rewraps.
                If tempUrl = "" Then tempUrl = "\"

                'set the hashtable
                ht.Add(tempUrl, CType(arrBooksPages.Item(k), booksPages).name)

                'prepare
                nodeTmpSiteMap = siteMapNodeBody

                'get the valuePathString
                Dim valuePathString As String = GetValuePath(ht, CType(arrBooksPages.Item(k), booksPages).url, valuePathStringId)

                'reset the node part
                nodeTmpSiteMap = nodeTmpSiteMap.Replace("NodeText", CType(arrBooksPages.Item(k), booksPages).name) _
                                                                             .Replace("httpUrl", CType(arrBooksPages.Item(k), booksPages).url _
                                                                    ).Replace("\", "-")

                ' Backslashes in the whole node, the name included, became hyphens above;
                ' valuePathString and nodeLevel are filled afterwards, so any backslashes in their
                ' values are kept.
                nodeTmpSiteMap = nodeTmpSiteMap.Replace("valuePathString", valuePathString)
                nodeTmpSiteMap = nodeTmpSiteMap.Replace("nodeLevel", valuePathStringId)

                bufferAspxTree &= nodeTmpAspxTree
                nodeTmpAspxTree = ""

                bufferSiteMap &= nodeTmpSiteMap
                nodeTmpSiteMap = ""

                'verify if this node has child if not set the end node
                If CType(arrBooksPages.Item(k), booksPages).type = "b" Then
                    ' Books stay open so the deeper entries that follow nest inside them. Only a
                    ' first-entry book with bookType False is closed at once in the tree buffer,
                    ' while the site map gets just a line break.
                    If k = 0 AndAlso Not bookType Then
                        bufferAspxTree &= aspxNodeEnd & Environment.NewLine
                        bufferSiteMap &= Environment.NewLine
                    End If

                Else
                    ' A page never has children, so it is closed right after its body.
                    bufferAspxTree &= aspxNodeEnd & Environment.NewLine
                    bufferSiteMap &= siteMapNodeEnd & Environment.NewLine
                End If

            Next

            'set the end node from the hierarchy
            levelOut = CType(arrBooksPages.Item(k - 1), booksPages).level - CType(arrBooksPages.Item(0), booksPages).level
            ' After the loop, k equals Count, so k - 1 is the last entry. The nodes still open are
            ' closed by the level gap between the last and first entries; for example, levels 0
            ' then 2 give two closings.
            For j As Integer = 1 To levelOut
                bufferAspxTree &= aspxNodeEnd & Environment.NewLine
                bufferSiteMap &= siteMapNodeEnd & Environment.NewLine
            Next

            'end tags
            bufferAspxTree = aspxTreeStart & bufferAspxTree.Replace(".htm", ".aspx") & aspxTreeEnd
            ' Every ".htm" in the links becomes ".aspx", matching the names BuildAspxFiles writes
            ' via Path.ChangeExtension. The next step collapses empty node pairs into self-closing
            ' siteMapNode elements.
            bufferSiteMap = siteMapStart & bufferSiteMap.Replace(".htm", ".aspx") & vbNewLine & siteMapEnd
            'to avoid repeat code
            bufferSiteMap = bufferSiteMap.Replace(Chr(34) & "></siteMapNode>", Chr(34) & "/>")

            'write the site map file
            FilesAndDir.WriteFile( _
                sitemapFile, bufferSiteMap, Encoding.UTF8)


            Return True

        Catch ex As Exception
            Throw New Exception("Error in HelpWare.BuildAspxTree " & vbNewLine & _
               "details : " & vbNewLine & _
               FixIt.ErrorDetails(ex))
        End Try

    End Function

    #End Region

    #Region "BuildAspxFiles"

    ''' <summary>
    ''' Returns False for a missing or empty list. Otherwise it writes the master page and its
    ''' code-behind, one .aspx per entry, and the trimmed Web.SiteMap and SiteMap.xml, then deletes
    ''' the source pages and their subfolders.
    ''' </summary>
    Public Function BuildAspxFiles(ByVal arrBooksPages As ArrayList) As Boolean

        'validate the arrBooksPages ArrayList
        If arrBooksPages Is Nothing OrElse arrBooksPages.Count = 0 Then Return False

        'declaration
        Dim MasterPage As String = String.Empty
        Dim Lang As String = ""
        GetLanguage(Nothing, Lang)

        'Set MasterPage Version. English or Russian


        Select Case Lang
            ' Under Option Compare Text these cases match regardless of case; any other value,
            ' including an empty Lang, falls to the English master page.
            Case "ru", "ru-ru", "ruru", "rur", "r", "ru-Ru", "Ru-ru", "R", "Ru", "RU", "ru-RU"
                MasterPage = Common.MasterPageRu
            Case Else
                MasterPage = Common.MasterPageEn
        End Select

        Try

            'Replace MasterTreeTitle
            MasterPage = MasterPage.Replace("TreeRootTree", Project.ChmCaption)

            'save MasterPage.Master file

            If Project.TypeCompiledHelp = "HTML" Then
                ' The master page is saved in the system default encoding when TypeCompiledHelp is
                ' HTML, compared without case, and in UTF-8 otherwise.
                FilesAndDir.WriteFile(m_projectPath & "\MasterPage.master", MasterPage, Encoding.Default)

            Else
                FilesAndDir.WriteFile(m_projectPath & "\MasterPage.master", MasterPage, Encoding.UTF8)
            End If

            'Replace MasterTreeTitle
            AspxCsFile = AspxCsFile.Replace("TreeRootTree", Project.ChmCaption)
            'Save MasterPage.master.cs file
            FilesAndDir.WriteFile(m_projectPath & "\MasterPage.master.cs", AspxCsFile, Encoding.Default)

            'declaration
            Dim i As Integer 'loop counter
            Dim tempPage As String 'temporary process
            Dim aspxFile As String 'template page
            Dim siteMapFile, sitemapFileXml As String 'for search in the web.sitemap file
            Dim nodeWebSitemapName, nodeWebSiteMapXml As String 'for search element

            'get template page
            aspxFile = Project.HtmlTemplate
            ' Both site map texts are read once, trimmed in memory during the loop and written
            ' back after it; Web.SiteMap here is the file BuildAspxTree writes.
            siteMapFile = FilesAndDir.FileToString(m_projectPath & "\Web.SiteMap", "", "")
            sitemapFileXml = FilesAndDir.FileToString(m_projectPath & "\SiteMap.xml", "", "")

            'set variables
            nodeWebSitemapName = ""
            ' Not reset inside the loop below.
            nodeWebSiteMapXml = ""
            tempPage = ""

            'save asp.net(aspx) pages
            For i = 0 To arrBooksPages.Count - 1

                ' The page's HTML is read before WriteAspxFile writes the .aspx beside it; the
                ' source file is deleted after that.
                tempPage = FilesAndDir.FileToString(m_projectPath & "\" & CType(arrBooksPages.Item(i), booksPages).url)
                'get the title of the page
                nodeWebSitemapName = GetNodeName(CType(arrBooksPages.Item(i), booksPages).name.ToLower, Project.FileFolder)
                ' Falls back to the lowercased entry name when GetNodeName returns an empty title.
                If nodeWebSitemapName = "" Then nodeWebSitemapName = CType(arrBooksPages.Item(i), booksPages).name.ToLower

                'save the asp.net page
                WriteAspxFile(System.IO.Path.ChangeExtension(m_projectPath & "\" & CType(arrBooksPages.Item(i), booksPages).url, ".aspx"), _
                              tempPage, nodeWebSitemapName, aspxFile, nodeWebSiteMapXml)

                'delete nodeWebSiteMapXml from Web.Sitemap
                If nodeWebSiteMapXml <> "" Then siteMapFile = siteMapFile.Replace(nodeWebSiteMapXml, "")
                ' Whenever nodeWebSiteMapXml is non-empty, every occurrence of that text is
                ' removed from both site map texts.
                If nodeWebSiteMapXml <> "" Then sitemapFileXml = sitemapFileXml.Replace(nodeWebSiteMapXml, "")
                FilesAndDir.FileDelete(m_projectPath & "\" & CType(arrBooksPages.Item(i), booksPages).url)

            Next


            'save web.sitemap file
            FilesAndDir.WriteFile(m_projectPath & "\Web.SiteMap", siteMapFile, Encoding.UTF8)
            FilesAndDir.WriteFile(m_projectPath & "\SiteMap.xml", sitemapFileXml, Encoding.UTF8)

            'delete unrecognized directories
            For i = 0 To arrBooksPages.Count - 1
                ' An entry whose file sits in a subfolder has that folder handed to DeleteDir,
                ' once per such entry; for example, url topics\a.htm removes m_projectPath\topics.
                If System.IO.Path.GetDirectoryName(m_projectPath & "\" & CType(arrBooksPages.Item(i), booksPages).url) <> m_projectPath Then
                    FilesAndDir.DeleteDir(System.IO.Path.GetDirectoryName(m_projectPath & "\" & CType(arrBooksPages.Item(i), booksPages).url), True)
                End If
            Next
            Return True

        Catch ex As Exception
            Dim nameFunc As String = System.Reflection.MethodBase.GetCurrentMethod.Name
            ' The message is built from StringsEn texts and the current method's name, with
            ' FixIt.ErrorDetails appended.
            Throw New Exception(StringsEn.ErrorIn & nameFunc & " " & StringsEn.TTWriteAspxFile & vbNewLine & StringsEn.ErrorDetails & FixIt.ErrorDetails(ex))
        End Try

    End Function

    #End Region

    #Region "BuildHelp3"


    ''' <summary>
    ''' Rewrites each entry's page in place for Help 3: varId becomes a per-entry id, varTocO the
    ''' entry's index, varTocP the parent's id, and links to other entries become ms-xhelp ids. An
    ''' empty list writes nothing and returns True.
    ''' </summary>
    Public Function BuildHelp3(ByVal arrBooksPages As ArrayList) As Boolean

        Dim ht As String = "" 'save every html object
        Dim oldTocO As String = "" 'contain old tocO
        Dim olderLevel As Integer = 0 'contain level and compare with the level actual
        Dim j As Integer 'contain helping for loop with the levels
        ' Ids are nameCHM plus "-" and the entry index; for example, SiteMap "Help" and a
        ' ProjectPath ending in Docs give Help-Docs-3 for entry 3.
        Dim nameCHM As String = Project.SiteMap & "-" & System.IO.Path.GetFileName(Project.ProjectPath)

        'verify if the book or page is top from the hierarchy of the project
        For i As Integer = 0 To arrBooksPages.Count - 1

            'read file
            ht = FilesAndDir.FileToString(m_projectPath & "\" & CType(arrBooksPages.Item(i), booksPages).url)

            'validate varId
            ht = ht.Replace("varId", nameCHM & "-" & i)

            'validate varTocO
            ht = ht.Replace("varTocO", i)

            'verify if the objet is book
            If CType(arrBooksPages.Item(i), booksPages).type = "b" AndAlso i > 0 Then

                ' A book's parent is the nearest earlier book at a lower level. This book's own
                ' level goes to olderLevel and its id to oldTocO, so following deeper pages
                ' attach to this book.
                For k As Integer = (i - 1) To 0 Step -1

                    'seach book top
                    If CType(arrBooksPages.Item(i), booksPages).level > CType(arrBooksPages.Item(k), booksPages).level Then
                        ' A nearer lower-level page is skipped and the search goes on. If no
                        ' earlier book is shallower, varTocP is left unreplaced and olderLevel and
                        ' oldTocO keep their values.
                        If CType(arrBooksPages.Item(k), booksPages).type = "b" Then

                            'validate varTocP
                            ht = ht.Replace("varTocP", nameCHM & "-" & k)
                            olderLevel = CType(arrBooksPages.Item(i), booksPages).level
                            oldTocO = nameCHM & "-" & i
                            Exit For
                        End If

                    End If

                Next

            End If

            'validate varTocP

            If i = 0 Then
                ' The first entry is the root: its parent is -1 and it becomes the default parent
                ' for the deeper pages that follow, with olderLevel still 0.
                ht = ht.Replace("varTocP", "-1")
                oldTocO = nameCHM & "-" & i
            End If

            If CType(arrBooksPages.Item(i), booksPages).type = "p" Then

                ' A page deeper than the last recorded book belongs to that book. For example,
                ' book 2 at level 1 sets olderLevel to 1, so page 3 at level 2 gets parent
                ' nameCHM-2, while a level-1 page falls to the backward search for a shallower
                ' book.
                If CType(arrBooksPages.Item(i), booksPages).level > olderLevel Then
                    ht = ht.Replace("varTocP", oldTocO)

                Else
                    For k As Integer = (i - 1) To 0 Step -1

                        'search for book tocP
                        If CType(arrBooksPages.Item(i), booksPages).level > CType(arrBooksPages.Item(k), booksPages).level Then
                            If CType(arrBooksPages.Item(k), booksPages).type = "b" Then

                                'validate varTocP
                                ht = ht.Replace("varTocP", nameCHM & "-" & k)
                                Exit For
                            End If

                        End If

                    Next

                End If

            End If

            ' The pattern collects background-image urls, src and background attributes, and href
            ' values.
            Dim htmlRef() As String

            'search the refferinces
            htmlRef = HtmlHelper.GetRefFromHtml(ht, HtmlHelper.HrefType.All, "background-image:\surl\('(.*?)'\)|\s(src|background)\s*=\s*(.*?(\n|""\s|'\s|>|\sheight=|\swidth=|\sstyle=|sborder=))|\s(href)\s*=\s*(.*?(\#|"".*?""|""\s|'\s|>|\sh|\sw))")

            'keep
            For k As Integer = 0 To htmlRef.Length - 1

                ' For each reference longer than four characters, every entry whose url, with /
                ' separators, occurs in it is tried. The first such entry replaces the reference
                ' throughout ht, so the lowest matching index wins and later matches find nothing
                ' left to replace.
                If htmlRef(k).Length > 4 Then
                    'search for the correct reference 
                    For j = 0 To arrBooksPages.Count - 1
                        ' j is the method-level counter, reused here.
                        If htmlRef(k).IndexOf(CType(arrBooksPages.Item(j), booksPages).url.Replace("\", "/")) >= 0 Then ht = ht.Replace(htmlRef(k), "ms-xhelp:///?Id=" & nameCHM & "-" & j)
                    Next
                End If

            Next


            ' The rewritten page overwrites its source in UTF-8, under Project.ProjectPath rather
            ' than m_projectPath.
            FilesAndDir.WriteFile(Project.ProjectPath & "\" & CType(arrBooksPages.Item(i), booksPages).url, ht, Encoding.UTF8)

        Next

        Return True
    End Function


    #End Region

End Class
