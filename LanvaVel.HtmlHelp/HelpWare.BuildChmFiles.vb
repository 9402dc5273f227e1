' Builds a help project from the folder tree at Common.m_projectPath. BuildChmFiles drives the
' build. It calls FolderEngine, which recurses through subfolders and passes each folder's pages
' to GetListFilesForHHP; that function appends them to the shared Common.hhpFilesSection. The file
' list is then deduplicated and written into the .hhp text after the header placeholders are
' filled, and a sitemap may be written. The build then goes to the HTML, Help3 or ASPX builders,
' or to the hhc and optional HxS steps. State shared through Common (hhpHeader, hhpFilesSection,
' hashNames, Project) and arrBooksPages is cleared in the Finally, so Common.Project must be
' assigned again before each run.
Option Compare Text
Imports System.Collections.Generic
Imports System.Threading.Thread
Imports EvlevikRetail.Common
Imports EvlevikRetail.Common.Logger
Imports System.Reflection
Imports System.IO

Imports EvlevikRetail.Common.IO
Imports System.Windows.Forms
Imports OneClickHelp.Configuration
Partial Public Class HelpWare

    ''' <summary>
    ''' chmHxs of 1 or 2 adds the HxS conversion and compile after the hhc file is built; HTML and
    ''' ASPX builds return True before that point. Any failure is rethrown wrapped in a new
    ''' Exception.
    ''' </summary>
    Public Overridable Function BuildChmFiles(ByVal chmHxs As Byte) As Boolean

        Try
            Errors = Common.GetLanguage(Strings, "")

            RaiseEvent RecursionProcessed1("Building Aspx/Chm/HxS files...", 0, 0, Common.EventType.ThreadStart)

            ' The names file is created only when missing. Its single line is the folder name, the
            ' folder name again in double quotes, then the default topic. For a project folder
            ' Guide and topic intro.htm it reads Guide"Guide"intro.htm.
            If (Not File.Exists(Common.m_projectPath & "\_FolderName.txt")) Then
                FilesAndDir.WriteFile(Common.m_projectPath & "\_FolderName.txt", Path.GetFileName(Common.m_projectPath) & """" & Path.GetFileName(Common.m_projectPath) & """" & m_defaultTopic, System.Text.Encoding.UTF8, False, "")
                Logger.Wrapper.SaveValueToAppConfig("FolderName", Common.m_projectPath & "\_FolderName.txt", "ProjectSettings", "String", "")
            End If

            ' hashNames is built lazily from the names file and reset to Nothing in the Finally,
            ' so every run rebuilds it.
            If Common.hashNames Is Nothing Then Common.BuildHashNames(Common.m_projectPath & "\_FolderName.txt")

            ' Deleting the old hhp first means nothing from an earlier build survives into the
            ' file written further on.
            FilesAndDir.FileDelete(hhpFile, "")
            If m_defaultTopic = "" Then
                Common.GetNodeName(m_title, Common.m_projectPath, m_defaultTopic)
            End If

            Common.hhpHeader = ""
            ' The first three placeholders are replaced case-insensitively through
            ' CompareMethod.Text; the |Contents| and |LangId| replacements use String.Replace,
            ' which is case-sensitive.
            Common.hhpHeader = Replace(Common.hhpHeaderFile, "|CompiledFile|", m_projectName, 1, -1, CompareMethod.Text)
            Common.hhpHeader = Replace(Common.hhpHeader, "|DefaultTopic|", m_defaultTopic, 1, -1, CompareMethod.Text)
            Common.hhpHeader = Replace(Common.hhpHeader, "|Title|", m_title, 1, -1, CompareMethod.Text)
            Common.hhpHeader = Common.hhpHeader.Replace("|Contents|", Path.GetFileName(hhcFile))
            Common.hhpHeader = Common.hhpHeader.Replace("|LangId|", m_langId)

            Dim i, l, m, n As Integer

            PutResorcesToCss(Common.m_projectPath)

            ' Fills Common.hhpFilesSection through GetListFilesForHHP and builds chapters and
            ' pages while it recurses.
            FolderEngine(Common.m_projectPath, m_filesFilter)
            If File.Exists(Common.m_projectPath & "\_css\_style.css") Then Common.hhpFilesSection.Add("_css\_style.css")

            ' The block runs when either first slot is filled or when the array holds more than
            ' the two cells of the empty 2x1 shape it is reset to further on.
            If Common.replacementsList(0, 0) IsNot Nothing OrElse Common.replacementsList(1, 0) IsNot Nothing _
                OrElse (Not Common.replacementsList.Length = 2) Then
                ReplaceInFolders(Common.m_projectPath, Common.replacementsList, m_filesFilter)
                m = 0
                n = 0
                ' Row 0 holds search strings and row 1 their replacements, so Length / 2 - 1 is
                ' the last column; a 2x3 array has Length 6, giving m = 0 to 2.
                For m = 0 To CInt(Common.replacementsList.Length / 2 - 1)
                    l = Common.hhpFilesSection.Count - 1
                    n = 0
                    For n = 0 To l
                        ' The collected file names get the same substitutions that were passed to
                        ' ReplaceInFolders, so the hhp list and the processed folders use matching
                        ' text.
                        If Common.replacementsList(0, m) IsNot Nothing Then Common.hhpFilesSection(n) = Common.hhpFilesSection(n).ToString.Replace(Common.replacementsList(0, m), Common.replacementsList(1, m))
                    Next
                Next
                ' Resetting to an empty 2x1 array makes the check above false on the next run
                ' unless the list is filled again.
                ReDim Common.replacementsList(1, 0)
            End If
            Dim io As New Streams
            Dim hashTemp As New Hashtable
            Common.GetHtmlSafeFileName(Common.hhpFilesSection, ".*")
            ' Passing the list through a Hashtable drops duplicate entries and lets the home page
            ' be taken out, so it appears only once, as the first line written below.
            hashTemp = Helper.Strings.ArrayToHashTable(Common.hhpFilesSection, hashTemp, "|")
            If m_homePage IsNot Nothing AndAlso hashTemp.ContainsKey(m_homePage) Then hashTemp.Remove(m_homePage)
            Common.hhpFilesSection = Helper.Strings.HashTableToArrayList(hashTemp, False)
            ' When m_homePage is Nothing, the concatenation adds only a line break.
            Common.hhpHeader = Common.hhpHeader & m_homePage & _
                System.Environment.NewLine

            For i = 0 To Common.hhpFilesSection.Count - 1
                Common.hhpHeader = Common.hhpHeader & Common.hhpFilesSection(i).ToString & vbCrLf
            Next
            ' The Help 2 file list (ConvertChmProjectToHxs) lists the home page too.
            If m_homePage <> "" Then Common.hhpFilesSection.Insert(0, m_homePage)
            hashTemp = Nothing

            Common.hhpHeader = Common.BuildJumpButtons(Common.hhpHeader, anameBookmark)
            ' The fallback applies when the project supplies no value; the text replaces the
            ' hhpMainLineEnd token inside the header.
            Dim MainLineEnd As String = Common.Project.HhpMainLineEnd
            If MainLineEnd Is Nothing OrElse MainLineEnd = "" Then
                MainLineEnd = "307e,[0,0,800,600],,,,,,,0"
            End If
            Common.hhpHeader = Common.hhpHeader.Replace("hhpMainLineEnd", MainLineEnd)
            Try
                ' Lines of the project's FolderName file that start with hhp[Files]= are added as
                ' extra file entries. A failure to read that file is ignored, so the hhp is still
                ' written.
                Dim arrHeader() As String = FilesAndDir.FileToArray(Common.Project.FolderName, vbCrLf, CType(2, FilesAndDir.Codes))
                Dim i1 As Integer
                For i1 = 0 To arrHeader.Length - 1

                    If arrHeader(i1).IndexOf("hhp[Files]=") = 0 Then

                        Common.hhpHeader = Common.hhpHeader & arrHeader(i1).Replace("hhp[Files]=", "") & "" & vbCrLf

                    End If


                Next
            Catch ex As Exception

            End Try

            AddAliasSection()

            ' These images are added after AddAliasSection, so they come last in the header text.
            Common.hhpHeader = Common.hhpHeader & vbCrLf & "_css\slide-left.gif"
            Common.hhpHeader = Common.hhpHeader & vbCrLf & "_css\slide-link.gif"
            Common.hhpHeader = Common.hhpHeader & vbCrLf & "_css\slide-right.gif"
            Common.hhpHeader = Common.hhpHeader & vbCrLf & "_css\slide-scroll-left.gif"
            Common.hhpHeader = Common.hhpHeader & vbCrLf & "_css\slide-scroll-right.gif"
            Common.hhpHeader = Common.hhpHeader & vbCrLf & "_css\PostQuote.png"

            ' The hhp is written in the system default encoding, unlike the UTF-8 names file and
            ' sitemap.
            FilesAndDir.WriteEncodedFile(hhpFile, Common.hhpHeader, System.Text.Encoding.Default, False, "")


            Try
                ' If reading BookType throws, bookType keeps its earlier value.
                bookType = Common.Project.BookType
            Catch ex As Exception

            End Try
            Dim pageName As String = ""
            Try
                Dim siteMap As String = Common.Project.SiteMap
                ' A sitemap is written only when SiteMap is set and has at least 11 characters.
                If siteMap IsNot Nothing AndAlso siteMap.Length >= 11 Then

                    ' Removes slashes from both ends, then adds exactly one at the end:
                    ' "/root/help//" becomes "root/help/".
                    siteMap = siteMap.Trim("/"c) & "/"
                    Dim day As String = ""
                    ' Day and month are padded to two digits (5 becomes "05"), giving the
                    ' year-MM-DD form used for the date token.
                    If (Now.Day < 10) Then
                        day = "0" & Now.Day.ToString
                    Else
                        day = Now.Day.ToString
                    End If
                    Dim month As String = ""
                    If (Now.Month < 10) Then
                        month = "0" & Now.Month.ToString
                    Else
                        month = Now.Month.ToString
                    End If


                    For i = 0 To arrBooksPages.Count - 1
                        ' Every "http" in the siteMapSection template is replaced by the site root
                        ' plus the page url. For ASPX, backslashes become dashes first, so
                        ' ch1\page.htm gives root/ch1-page.htm.
                        pageName = siteMapSection
                        If (Common.Project.TypeCompiledHelp = "ASPX") Then

                            pageName = pageName.Replace("http", siteMap & DirectCast(arrBooksPages(i), booksPages).url.Replace("\", "-"))
                        Else
                            pageName = pageName.Replace("http", siteMap & DirectCast(arrBooksPages(i), booksPages).url)
                        End If

                        pageName = pageName.Replace("date", Now.Year & "-" & month & "-" & day)

                        siteMapHeader &= vbCrLf & pageName

                    Next

                    ' Backslashes still left in the accumulated entries are turned into URL
                    ' slashes before the footer is added.
                    siteMapHeader = siteMapHeader.Replace("\", "/")
                    siteMapHeader = siteMapHeader & siteMapfooter
                    If (Common.Project.TypeCompiledHelp = "ASPX") Then
                        siteMapHeader = siteMapHeader.Replace(".htm", ".aspx")
                    End If
                    FilesAndDir.WriteFile(Common.m_projectPath & "\" & "SiteMap.xml", _
                                          siteMapHeader, System.Text.Encoding.UTF8, False, "")
                End If
            Catch ex As Exception
                ' A sitemap error is shown to the user but does not stop the build.
                Wrapper.ShowError("Create sitemap :" & FixIt.ErrorDetails(ex), _
                         Constants.MessageType.Error_, True, False, True)
            End Try

            Dim fileEncoding As String = ""
            Dim firstPage As String
            ' Uses the last entry of arrBooksPages; an empty list makes this throw, and the
            ' exception is rethrown by the outer Catch.
            Dim defaultContext As String = DirectCast(arrBooksPages(arrBooksPages.Count - 1), booksPages).path & "\" & _
                Path.GetFileName(DirectCast(arrBooksPages(arrBooksPages.Count - 1), booksPages).url)
            firstPage = FilesAndDir.FileToString(defaultContext, "", fileEncoding)

            ' Drops the div closing tag placed immediately before </body> in that page.
            firstPage = firstPage.Replace("</div></body>", "</body>")

            ' The page is written back in the encoding FileToString reported: "Default" keeps the
            ' system encoding, and any other value is written as UTF-8.
            If fileEncoding = "Default" Then
                FilesAndDir.WriteEncodedFile(DirectCast(arrBooksPages(arrBooksPages.Count - 1), booksPages).path & "\" & _
                    Path.GetFileName(DirectCast(arrBooksPages(arrBooksPages.Count - 1), booksPages).url), _
                    firstPage, System.Text.Encoding.Default, False, "")
            Else
                FilesAndDir.WriteEncodedFile(DirectCast(arrBooksPages(arrBooksPages.Count - 1), booksPages).path & "\" & _
                    Path.GetFileName(DirectCast(arrBooksPages(arrBooksPages.Count - 1), booksPages).url), _
                    firstPage, System.Text.Encoding.UTF8, False, "")
            End If

            ' With Option Compare Text these Select Case comparisons ignore case, so "aspx" also
            ' takes the ASPX branch.
            Select Case Common.Project.TypeCompiledHelp
                Case "HTML"
                    BuildWwwProject(arrBooksPages)
                Case "Help3"
                    BuildHelp3(arrBooksPages)
                Case "ASPX"
                    BuildAspxTree(arrBooksPages, Common.Project.SiteMap)
                    BuildAspxFiles(arrBooksPages)

                    ' For ASPX the hhc/hhp/hhk files are deleted only when IsOpenWordFile is set,
                    ' but the names file is always deleted.
                    If (Common.Project.IsOpenWordFile) Then
                        FilesAndDir.FileDelete(hhcFile, "")
                        FilesAndDir.FileDelete(hhpFile, "")
                        FilesAndDir.FileDelete(hhkFile, "")
                    End If
                    FilesAndDir.FileDelete(Common.m_projectPath & "\_FolderName.txt", "")
                    Dim ObjSet As Object
                    ' The embedded _styleAspx.css resource is written out as _WebStyle.css in the
                    ' project's _css folder.
                    ObjSet = FilesAndDir.GetEmbeddedResource(System.Reflection.Assembly.GetExecutingAssembly().Location, "_styleAspx.css", Nothing)
                    FilesAndDir.WriteFile(Common.m_projectPath & "\_css\" & "_WebStyle.css", ObjSet.ToString, "")

            End Select
            ' HTML and ASPX builds end here; Help3 and any other type go on to build the hhc file.
            Select Case Common.Project.TypeCompiledHelp
                Case "HTML", "html", "Html", "ASPX", "Aspx", "aspx"
                    Return True
            End Select

            ''''''''''''''''''''''''''''''''''''build hhc file ''''''''''''''''
            BuildHhcFile(arrBooksPages)

            ' Conversion uses hhpFilesSection, which now has the home page inserted at index 0.
            If chmHxs = 1 OrElse chmHxs = 2 Then
                ConvertChmProjectToHxs(Common.m_projectPath, m_projectName, Common.m_projectPath)
                CompileHxs(Common.m_projectPath & "\" & m_projectName & ".HxC", Common.m_projectPath)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception("Error in ChmWare.BuildChmFiles " & vbCrLf & _
                "details : " & vbCrLf & _
                FixIt.ErrorDetails(ex))
        Finally
            ' Clearing Project and arrBooksPages here means a second call fails unless both are
            ' assigned again first.
            Common.hashNames = Nothing
            Common.namesFile = Nothing
            If arrBooksPages IsNot Nothing Then arrBooksPages = Nothing
            If Common.Project IsNot Nothing Then Common.Project = Nothing

        End Try
    End Function
    '-------------------------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------------------------
    Protected Overridable Sub FolderEngine(ByVal pathName As String, _
        ByVal filter As String)
        ' Handles one folder and then recurses into its subfolders. The Static depth is shared by
        ' every recursive call on this object: it rises on entry and falls in the Finally. It also
        ' rises once more while pages are built. That extra step is undone at the leaf exit, or
        ' when subfolders follow the pages; otherwise it stays raised for the rest of the walk.
        Dim fileObj As New ArrayList
        Dim folderObj As New ArrayList
        Dim chapterName As String = ""
        Static depth As Integer

        ' Guards against a negative value left by unbalanced decrements in earlier runs.
        If depth < 0 Then
            depth = 0
        End If
        depth = depth + 1 'depth of recursion
        System.GC.Collect()
        Dim i As Integer

        Try

            ' A node name of "?" marks a path to skip, and the Finally still restores depth.
            If Common.GetNodeName(pathName, Common.m_projectPath, "") = "?" Then Exit Sub

            If Directory.Exists(pathName) Then
                ' pathName is passed ByRef, so afterwards it holds the value GetHtmlSafeFolderName
                ' returned for it.
                fileObj = GetHtmlHelpSafeFileName(pathName, filter)
            Else : Exit Sub
            End If

            Try
                folderObj = GetHtmlHelpSafeFolderName(pathName)
            Catch ex As Exception
                folderObj = Nothing
            End Try

            ' GetHtmlHelpSafeFolderName returns Nothing when there are no subfolders, so Nothing
            ' here with no files means the folder is empty.
            If folderObj Is Nothing AndAlso fileObj.Count = 0 Then Exit Sub ' nothing to recursion

            If Not Directory.Exists(pathName) Then
                fileObj(0) = Common.m_projectPath & "\" & Trim(Replace(Replace(Path.GetFileName(pathName), "#", "N"), "&", "and"))
            End If

            iFolders = iFolders + 1
            RaiseEvent RecursionProcessed1(pathName, iFiles, iFolders, Common.EventType.Folder)

            GetListFilesForHHP(fileObj)

            If Not (fileObj.Count = 0 AndAlso folderObj.Count = 0) Then
                Dim folderCount, fileCount As Integer
                If folderObj Is Nothing OrElse folderObj.Count = 0 Then
                    folderCount = 0
                Else : folderCount = folderObj.Count
                End If
                If fileObj Is Nothing OrElse fileObj.Count = 0 Then
                    fileCount = 0
                Else : fileCount = fileObj.Count
                End If

                ' The file and subfolder counts passed here become 0 when the lists are Nothing or
                ' empty.
                BuildChapter(pathName, Common.m_projectPath, chapterName, fileCount, folderCount, depth)
            End If

            ' Removes the chapter's own entry from the list, so BuildPage does not emit it a
            ' second time as a page.
            RemoveItemFromArray(fileObj, chapterName)

            If Common.GetNodeName(pathName, Common.m_projectPath, "") <> "?" Then

                ' Pages sit one level below their chapter. Trace: entry depth d becomes d+1, pages
                ' are built at d+2, a leaf folder returns to d+1, and the Finally returns to d.
                If fileObj.Count > 0 Then depth = depth + 1

                BuildPage(fileObj, Common.m_projectPath, depth)

                If fileObj.Count > 0 AndAlso Not folderObj Is Nothing AndAlso folderObj.Count > 0 Then depth = depth - 1
            End If

            ' A folder with pages and no subfolders ends here, after undoing the page-level
            ' increment.
            If folderObj Is Nothing AndAlso fileObj.Count <> 0 Then
                If Common.GetNodeName(pathName, Common.m_projectPath, "") <> "?" Then
                    depth = depth - 1

                    Exit Sub
                End If
            End If

            If folderObj IsNot Nothing Then

                For i = 0 To folderObj.Count - 1
                    ' Files whose names contain %7 are deleted from each subfolder before it is
                    ' visited.
                    fileObj = GetHtmlHelpSafeFileName(folderObj(i).ToString, "%7*.*")

                    If fileObj IsNot Nothing AndAlso fileObj.Count > 0 Then
                        For Each fdf As Object In fileObj
                            If fdf.ToString.IndexOf("%7") > -1 Then
                                FilesAndDir.FileDelete(fdf.ToString, "")
                            End If
                        Next
                    End If
                    If Common.GetNodeName(folderObj(i).ToString, Common.m_projectPath, "") <> "?" Then
                        ' Clearing fileObj before recursing leaves nothing from this folder held
                        ' while deeper levels run.
                        fileObj = Nothing
                        FolderEngine(folderObj(i).ToString, filter)
                    End If
                Next
            End If
            Exit Sub
        Catch ex As Exception
            Throw New Exception("Error in ChmWare.FolderEngine" & vbCrLf & _
                "details : " & vbCrLf & _
                "pathName = " & pathName.ToString & vbCrLf & vbCrLf & _
                FixIt.ErrorDetails(ex))
        Finally
            fileObj = Nothing
            folderObj = Nothing
            depth = depth - 1
        End Try
    End Sub
    '-------------------------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------------------------
    Public Overridable Function GetHtmlHelpSafeFileName( _
       ByRef pathName As String, _
       ByVal filter As String) As ArrayList
        ' Returns Nothing when pathName is not a directory or its attributes cannot be set.
        ' Otherwise it returns that folder's files (no recursion), with excluded "?" entries
        ' removed, and pathName is updated ByRef.
        Try
            If Directory.Exists(pathName) Then
                Try
                    File.SetAttributes(pathName, FileAttributes.Normal)
                Catch ex As Exception
                    Return Nothing
                End Try
            Else : Return Nothing
            End If
            pathName = GetHtmlSafeFolderName(pathName)
            Dim arr As New ArrayList
            FilesAndDir.GetFilesListByFilter(pathName, _
                arr, _
                FilesAndDir.IsRecursion.No, _
                filter, "", "", True)

            Common.GetHtmlSafeFileName(arr,
                  m_filesFilter)

            Dim item As Object
            ' After a removal, j steps back so the item that moved into that slot is checked next.
            ' The For bound is fixed at the starting count, so the guard on the next line exits
            ' once j reaches the shorter length. Three items with the middle one excluded: j=1
            ' removes it, j becomes 0, then j=1 checks the old third item, and j=2 equals Count 2,
            ' which exits.
            For j As Integer = 0 To arr.Count - 1
                If arr.Count = 0 OrElse j = arr.Count Then Exit For
                If arr.Count - 1 = 0 Then j = 0
                If Common.GetNodeName(arr(j).ToString, Common.m_projectPath, "") = "?" Then
                    item = arr(j)
                    arr.Remove(item)
                    j = j - 1
                Else
                    If arr.Count - 1 = 0 AndAlso j = 0 Then Exit For
                End If
            Next
            Return arr
        Catch ex As Exception
            Throw New Exception("Error in в ChmWare.GetHtmlHelpSafeFileName" & vbCrLf & _
                "details : " & vbCrLf & _
                "pathName = " & pathName.ToString & vbCrLf & _
                "filter = " & filter.ToString & vbCrLf & _
                               FixIt.ErrorDetails(ex))
        End Try
    End Function
    '-------------------------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------------------------
    Public Overridable Function GetHtmlHelpSafeFolderName( _
        ByVal pathName As String) As ArrayList
        ' Returns the immediate subfolders with names normalized through GetHtmlSafeFolderName,
        ' excluding "?" nodes, or Nothing when there are none.
        Dim foldersArr As New ArrayList
        Try
            If Directory.Exists(pathName) Then File.SetAttributes(pathName, FileAttributes.Normal)

            FilesAndDir.GetFoldersListRecursion(pathName, _
                foldersArr, _
                FilesAndDir.IsRecursion.No, _
                "*", "")
            If foldersArr Is Nothing OrElse foldersArr.Count = 0 Then
                Return Nothing
            End If
            Dim item As Object
            Dim removeLine As Byte = 0
            Dim j As Integer
            ' After a removal, removeLine makes the next pass subtract 1 from j, so the item that
            ' moved into the freed slot is not skipped. Each kept name is replaced in place by its
            ' normalized form before the "?" test.
            For j = 0 To foldersArr.Count - 1
                j = j - removeLine
                removeLine = 0
                If foldersArr.Count = 0 Then Exit For
                ' Once removals have shortened the list below the fixed loop bound, the remaining
                ' list is returned.
                If j >= foldersArr.Count Then Return foldersArr

                If foldersArr.Count - 1 = 0 Then j = 0
                foldersArr(j) = GetHtmlSafeFolderName(foldersArr(j).ToString())
                If Common.GetNodeName(foldersArr(j), Common.m_projectPath, "") = "?" Then
                    item = foldersArr(j)
                    foldersArr.Remove(item)
                    removeLine = 1
                Else
                    If foldersArr.Count - 1 = 0 AndAlso j = 0 Then
                        Exit For
                    End If
                End If
            Next

            Return foldersArr
        Catch ex As Exception
            Throw New Exception("Error in в Helpware.GetHtmlHelpSafeFolderName" & vbCrLf & _
                "details : " & vbCrLf & _
                "pathName = " & pathName.ToString & vbCrLf & _
                                FixIt.ErrorDetails(ex))
        End Try
    End Function
    '-------------------------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------------------------
    Public Function GetListFilesForHHP(ByVal arrFiles As ArrayList) As ArrayList
        ' Adds each non-excluded file to the shared Common.hhpFilesSection as a path relative to
        ' the project, with the project prefix removed case-insensitively: C:\P\ch\a.htm becomes
        ' ch\a.htm. Each file is also passed to AddFilesToHhp. Returns the same shared list, which
        ' FolderEngine does not use.
        If arrFiles Is Nothing OrElse arrFiles.Count = 0 Then Return Common.hhpFilesSection
        Try
            For i As Integer = 0 To arrFiles.Count - 1
                If Not Common.GetNodeName(arrFiles(i).ToString(), _
                   Common.m_projectPath, "") = "?" Then

                    Common.hhpFilesSection.Add(Replace(arrFiles(i).ToString(), Common.m_projectPath & "\", "", 1, -1, CompareMethod.Text))
                    AddFilesToHhp(arrFiles(i).ToString(), Common.m_projectPath)
                End If
            Next i
            Return Common.hhpFilesSection
        Catch ex As Exception
            Throw New Exception("Error in HelpWare.GetListFilesForHHP" & vbCrLf & _
                "details : " & vbCrLf & _
                "arrFiles " & vbCrLf & vbCrLf & _
                FixIt.ErrorDetails(ex))
        End Try
    End Function
End Class
