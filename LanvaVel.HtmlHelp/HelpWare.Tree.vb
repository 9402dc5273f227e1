Option Compare Text

Imports EvlevikRetail.Common
Imports EvlevikRetail.Common.IO
Imports EvlevikRetail.Common.Logger
Imports EvlevikRetail.Common.Text
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.IO

Partial Public Class HelpWare

    ''' <summary>
    ''' Link pattern used when rewriting pages. href values stop at "#" so anchors are left out.
    ''' AddFilesToHhp uses the same alternatives plus CSS background-image urls.
    ''' </summary>
    Public Const HtmlReference As String = "" _
                                           + "\s*(src|background)\s*=\s*(.*?(\n|""\s|'\s|>|\sheight=|\swidth=|\sstyle=|sborder=))" _
                                           + "|\s(href)\s*=\s*(.*?(\#|"".*?""|""\s|'\s|>|\sh|\sw))"

    ''' <summary>
    '''     if pathname don't have ' ' or '.' - function do nothing
    ''' </summary>
    ''' <param name="pathName" type="string">
    '''     <para>
    '''         folder's pathName 
    '''     </para>
    ''' </param>
    ''' <returns>
    '''     safePathwithoutExtension string;
    '''     if pathname don't have ' ' or '.' - function do nothing and return pathname
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Function GetHtmlSafeFolderName(pathName As String) As String

        GetHtmlSafeFolderName = "" 'in case of error
        ' These checks run before Try, so they return "" rather than the path. Past this point
        ' the Finally returns the current, possibly renamed, path.
        If pathName Is Nothing OrElse pathName = "" OrElse Not Directory.Exists(pathName) Then Exit Function

        Try
            Dim pathName_old As String = pathName

            ' For a folder, the text after the last dot counts as an extension and is dropped.
            ' "C:\proj\My Docs.old" gives "My Docs" and "C:\proj\".
            Dim fileName As String = Path.GetFileNameWithoutExtension(pathName)
            Dim fileName_old As String = fileName
            Dim folderName As String = Path.GetDirectoryName(pathName) & "\"

            If Common.GetSafeHtmlString(fileName, folderName.Trim("\"c), False) Then
                pathName = folderName & fileName
                ' ReDim Preserve can resize only the last dimension, so every rename appends
                ' two columns, with row 0 for the old form and row 1 for the new form.
                ' Example: upper bound 4 gives arrSize 6, and columns 5 (relative paths) and 6
                ' (bare names) are filled.
                Dim arrSize As Integer = Common.replacementsList.GetUpperBound(1) + 2
                ReDim Preserve Common.replacementsList(1, arrSize)
                Common.replacementsList(0, arrSize - 1) = FilesAndDir.GetRelativePathFromCurrentFile(pathName, pathName_old, Common.m_projectPath)
                Common.replacementsList(1, arrSize - 1) = FilesAndDir.GetRelativePathFromCurrentFile(pathName_old, pathName, Common.m_projectPath)
                ' The old name is encoded the way it appears in links: spaces as %20, # as %23
                ' and & as "and".
                Common.replacementsList(0, arrSize) = fileName_old.Replace(" ", "%20").Replace("#", "%23").Replace("&", "and")
                Common.replacementsList(1, arrSize) = fileName.Replace(" ", "%20")

                ' Option Compare Text makes this comparison case-insensitive, so a change of
                ' letter case alone does not rename the folder.
                If pathName <> pathName_old Then
                    ' RenameDirectory fails when the target already exists, so any folder at
                    ' the new name is removed first.
                    FilesAndDir.DeleteDir(pathName, True)
                    My.Computer.FileSystem.RenameDirectory(directory:=pathName_old,
                                                           newName:=Path.GetFileName(pathName))
                End If
            End If
        Catch ex As Exception
            Throw New Exception("Error in HelpWare.GetHtmlSafeFolderName)" & vbCrLf _
                & "details : " & vbCrLf _
                & "pathName = " & pathName.ToString & vbCrLf & vbCrLf _
                & FixIt.ErrorDetails(ex))
        Finally
            GetHtmlSafeFolderName = pathName
        End Try

    End Function

    ''' <summary>
    '''     if pathname don't have ' ' or '.' - function do nothing
    ''' </summary>
    ''' <param name="pathName" type="string">
    '''     <para>
    '''         folder's pathName 
    '''     </para>
    ''' </param>
    ''' <returns>
    '''     safePath string or original pathname
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetHtmlSafeLastFolderName(pathName As String) As String
        If pathName Is Nothing OrElse pathName = "" Then
            GetHtmlSafeLastFolderName = ""
            Exit Function
        End If

        Try
            Dim pathName_old As String = pathName
            Dim fileName As String = Path.GetFileNameWithoutExtension(pathName)
            Dim folderName As String = Path.GetDirectoryName(pathName) & "\"

            ' The check uses the shared currentPath, which must be set before this call.
            If Common.GetSafeHtmlString(fileName, currentPath, False) Then
                pathName = folderName & fileName
                FilesAndDir.DeleteDir(pathName, True)
                ' Rename is the Visual Basic file-system call, which renames folders as well
                ' as files.
                Rename(pathName_old, pathName)
            End If
            GetHtmlSafeLastFolderName = pathName
        Catch ex As Exception
            Dim methodname As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Throw New Exception("Error in " & methodname & " " & vbCrLf _
                    & "ErrorDetails" & " : " & "pathName = " & pathName.ToString & vbCrLf _
                    & FixIt.ErrorDetails(ex))
        End Try

    End Function

    ''' <summary>
    '''     Add ImageFiles from HTML Content
    ''' </summary>
    ''' <param name="htmlFile" type="string">
    '''     <para>
    '''         HTML file
    '''     </para>
    ''' </param>
    ''' <param name="projectPath" type="string">
    '''         project folder
    ''' </param>
    ''' <returns>Imagefiles ArrayList</returns>
    ''' <remarks>
    '''     10.10.2006
    ''' </remarks>
    Function AddFilesToHhp(htmlFile As String, projectPath As String) As ArrayList

        'Add ImageFiles from HTML Content

        Dim strHTML As String
        Dim arrRefFile() As String
        Dim I As Integer
        Dim relativePath As String

        Try
            strHTML = FilesAndDir.FileToString(htmlFile, "2", "")
            ' An empty page returns Nothing, not the shared list.
            If strHTML Is Nothing OrElse strHTML = "" Then Return Nothing

            arrRefFile = HtmlHelper.GetRefFromHtml(strHTML, 2,
                                                "background-image:\surl\('(.*?)'\)" _
                                              & "|\s(src|background)\s*=\s*(.*?(\n|""\s|'\s|>|\sheight=|\swidth=|\sstyle=|sborder=))" _
                                              & "|\s(href)\s*=\s*(.*?(\#|"".*?""|""\s|'\s|>|\sh|\sw))")

            For I = 0 To arrRefFile.Length - 1
                If arrRefFile(I) <> "" Then

                    ' Undo the link encoding and turn the link into a Windows path so it can
                    ' be tested on disk.
                    arrRefFile(I) = arrRefFile(I).Replace("%20", " ").Replace("%23", "#").Replace("&amp;", "&").Replace("/", "\")
                    ' The trims peel a quote, then backslashes, then a quote again, then NUL
                    ' characters. A link written as quote, \img\a.gif, quote becomes
                    ' img\a.gif.
                    arrRefFile(I) = arrRefFile(I).Trim(""""c).Trim("\"c).Trim(""""c).Trim(ChrW(0))
                    relativePath = FilesAndDir.BackToRoot(Path.GetDirectoryName(htmlFile),
                                                        Helper.Strings.CountSubstringInString(arrRefFile(I).ToString, "..\")) 'relative folder depth in the folder structure
                    ' Keeps the part below the project root with its leading backslash:
                    ' "C:\proj\a" under root "C:\proj" gives "\a".
                    relativePath = Mid(relativePath, Len(Common.m_projectPath) + 1) 'remove from relativePath string part of rootfolder
                    ' The "..\" segments must be counted above before they are stripped here.
                    If arrRefFile(I) <> "" Then arrRefFile(I) = arrRefFile(I).Replace("..\", "")
                    If relativePath = "" Then
                        arrRefFile(I) = arrRefFile(I)
                    Else
                        arrRefFile(I) = relativePath & "\" & arrRefFile(I)
                    End If

                    ' The second test covers a link whose braces were encoded twice (%257B,
                    ' %257D). The list then gets the single-encoded form.
                    If (File.Exists(projectPath & "\" & arrRefFile(I)) OrElse
                        (File.Exists(projectPath & "\" & arrRefFile(I).
                            Replace("%257B", "%7B").Replace("%257D", "%7D")))) Then
                        If InStr(arrRefFile(I), "\") = 1 Then arrRefFile(I) = Mid(arrRefFile(I), 2)
                        ' Files that GetNodeName marks "?" or "-" stay out of the project file
                        ' list, just as they stay out of the contents.
                        If Common.GetNodeName(arrRefFile(I), projectPath, "") <> "?" _
                            AndAlso Common.GetNodeName(arrRefFile(I), projectPath, "") <> "-" _
                                Then Common.hhpFilesSection.Add(arrRefFile(I).Replace("%257B", "%7B").Replace("%257D", "%7D"))
                    End If
                End If
            Next

            'цco-картинки 
            If strHTML.IndexOf("_css/shared.js") > 1 Then

                ' Pages that load the shared script also need its four tree icons, taken from
                ' the page's folder and given relative to the project with forward slashes.
                htmlFile = Path.GetDirectoryName(htmlFile) & "\"

                ' The folder below the project root with a closing "/", or "" for the root itself.
                htmlFile = Mid(htmlFile, Len(projectPath) + 2).Replace("\", "/")
                ' These go into the same shared list as the references above, which grows over
                ' calls. Nothing here filters duplicates.
                Common.hhpFilesSection.Add(htmlFile & "minusHot.gif")
                Common.hhpFilesSection.Add(htmlFile & "minusCold.gif")
                Common.hhpFilesSection.Add(htmlFile & "plusHot.gif")
                Common.hhpFilesSection.Add(htmlFile & "plusCold.gif")
            End If

            '  Add the files to the System Files Tables)
            Return Common.hhpFilesSection
        Catch ex As Exception
            Throw New Exception("Error in ChmWare.AddFilesToHhp " & vbCrLf & "details : " & vbCrLf &
                                "htmlFile = " & htmlFile.ToString & vbCrLf & "projectPath = " & projectPath.ToString & vbCrLf & vbCrLf &
                                FixIt.ErrorDetails(ex))
        Finally
            strHTML = Nothing
            arrRefFile = Nothing
        End Try
    End Function


    ''' <summary>
    '''     Recursive Volume Processing:
    '''     Build Volume start from root folder and its contents and do the following:
    '''     - folder process:
    '''         if all Files in folder and subfolders may be shown with '?'(NameFromAnchor = '?') - don't show this chapter in TOC; else show this chapter in TOC with 
    '''         url by first File with nameFromAnchor
    '''         (by first File with nameFromAnchor - name of the chapter in TOC)
    '''     - file process (if the file has been opened by this moment then does not process it):
    '''         if file has name in TOC (not '?' and type = 'b') then show this page in TOC (by the file name)
    '''         
    ''' </summary>
    ''' <param name="pathName" type="string">
    '''     <para>
    '''         any Directory pathName
    '''     </para>
    ''' </param>
    ''' <param name="level" type="integer">
    '''     <para>
    '''         current nested level of the treeview contol element ('book' or 'page')
    '''     </para>
    ''' </param>
    ''' <param name="filesCount" type="integer">
    '''     <para>
    '''         count of pages in the same folder
    '''     </para>
    ''' </param>
    ''' <param name="foldersCount" type="integer">
    '''     <para>
    '''         count of subfolders in the same folder
    '''     </para>
    ''' </param>
    ''' <returns>
    '''         arrayList with all 'books' and 'pages' 
    ''' </returns>
    ''' <creationdate>10.10.2007</creationdate>
    Public Function BuildChapter(pathName As String, projectPath As String, ByRef url As String,
                                 Optional filesCount As Integer = 0, Optional foldersCount As Integer = 0,
                                 Optional ByRef level As Integer = 0) As ArrayList

        Dim name As String
        Dim arrType As booksPages
        Try
            'застояли в папката с файл. 
            'ако в нея има b|p -> записва като 'b'
            name = Common.GetNodeName(pathName, projectPath, url)
            ' A folder named "?" is left out of the contents along with everything in it, and
            ' the caller gets Nothing instead of the list.
            If name = "?" Then Return Nothing
            ' url is ByRef, so the chosen start page is also passed back to the caller.
            If url Is Nothing OrElse url.Length = 0 Then url = GetURLForChapter(pathName, projectPath)

            ' If the chosen page is itself hidden, the book gets no link.
            If Common.GetNodeName(url, Common.m_projectPath, "") = "?" Then url = ""
            If name Is Nothing OrElse name.Length = 0 Then name = Path.GetFileName(pathName)

            arrType.level = level
            arrType.url = url

            ' Under Option Compare Text, "ASPX" matches in any letter case.
            If Common.Project.TypeCompiledHelp = "ASPX" Then Common.RestoreAfterSafeHtmlString(name)
            arrType.name = name

            arrType.path = pathName

            ' A folder with one page and no subfolders is listed as a page, not a book, and
            ' counts as a file for progress.
            If filesCount = 1 AndAlso foldersCount = 0 Then
                arrType.type = "p"
                iFiles += 1
                RaiseEvent RecursionProcessed1(url, CStr(iFiles), iFolders, Common.EventType.File)
                ChangeBookOnPage(arrType)
                Return arrBooksPages
            Else
                arrType.type = "b"
                ChangeBookOnPage(arrType)
                Return arrBooksPages

            End If


        Catch ex As Exception
            Throw New Exception("Error in ChmWare.BuildChapter " & vbCrLf & "details : " & vbCrLf &
                "pathName = " & pathName.ToString & vbCrLf &
                      "projectPath = " & projectPath.ToString & vbCrLf &
                       "url = " & url.ToString & vbCrLf & vbCrLf &
                      FixIt.ErrorDetails(ex))
        Finally
            ' Clearing the local does not touch the list, which holds its own copy.
            arrType = Nothing
        End Try
    End Function


    ''' <summary>
    '''     Recursive Add the Files Agregate the files source list 
    '''     with name of file (AName) 
    ''' </summary>
    ''' <param name="arrayFiles" type="ArrayList">
    '''     <para>
    '''         list of page files
    '''     </para>
    ''' </param>
    ''' <param name="projectPath" type="string">
    '''     <para>
    '''         project folder
    '''     </para>
    ''' </param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Function BuildPage(ByRef arrayFiles As ArrayList, projectPath As String, Optional ByRef level As Integer = 0) As ArrayList
        Dim anames As String
        Dim I As Integer
        Dim extension As String

        Dim arrType As booksPages
        arrType.level = level

        Try
            For I = 0 To arrayFiles.Count - 1
                iFiles += 1
                RaiseEvent RecursionProcessed1(arrayFiles.Item(I).ToString, CStr(iFiles), iFolders, Common.EventType.File)

                anames = Common.GetNodeName(arrayFiles.Item(I).ToString, projectPath, "")
                ' Pages marked "?" or "-" are skipped after they have been counted and
                ' reported. Otherwise the name comes from the node name, then the page title,
                ' then the file name plus its upper-case extension, so "intro.htm" gives
                ' "intro.HTM".
                If anames = "?" OrElse anames = "-" Then Continue For
                If anames = "" Then anames = NameFromTitle(arrayFiles.Item(I).ToString)
                If anames = "" Then

                    anames = Path.GetFileNameWithoutExtension(arrayFiles.Item(I).ToString)
                    extension = Path.GetExtension(arrayFiles.Item(I).ToString)

                    anames &= UCase(extension)
                End If

                If Common.Project.TypeCompiledHelp = "ASPX" Then Common.RestoreAfterSafeHtmlString(anames)
                arrType.name = anames
                ' The url is the page path relative to the project root.
                arrType.url = Replace(arrayFiles.Item(I).ToString, projectPath & "\", "")
                ' Runs for every listed page so its bookmarks reach the index.
                GetAnames(arrayFiles.Item(I).ToString, projectPath)
                arrType.type = "p"
                arrType.path = arrayFiles.Item(I).ToString
                ChangeBookOnPage(arrType)

            Next


            Return arrBooksPages

        Catch ex As Exception
            Throw New Exception("Error in ChmWare.BuildPage " & vbCrLf & "details : " & vbCrLf &
                "arrayFiles()" & vbCrLf &
                      "projectPath = " & projectPath.ToString & vbCrLf & vbCrLf &
                      FixIt.ErrorDetails(ex))
        End Try
    End Function


    ''' <summary>
    '''     Change book on Page and do not make related tree
    '''     booksPages structure:
    '''     Public level As Integer
    '''     Public url As String
    '''     Public name As String
    '''     Public type As String - 'page' | 'book'
    '''     Public path As String
    ''' </summary>
    ''' <param name="booksPages"></param>
    '''<remarks> </remarks>
    Private Function ChangeBookOnPage(booksPages As booksPages) As Boolean

        If arrBooksPages.Count = 0 Then
            arrBooksPages.Add(booksPages)
            Return True
        End If

        Try
            Dim type_old As booksPages
            Dim type_new As booksPages

            ' booksPages is a structure, so an item read from the list is a copy and changing
            ' its fields never updates the stored entry. That is why the code below removes
            ' the old entry and adds an edited copy instead.
            type_new = CType(arrBooksPages(arrBooksPages.Count - 1), booksPages)

            type_old.level = type_new.level
            type_old.name = type_new.name
            type_old.type = type_new.type
            type_old.url = type_new.url
            type_old.path = type_new.path

            ' 1. NOT make 
            If CType(arrBooksPages(arrBooksPages.Count - 1), booksPages).type = "b" _
                    AndAlso CType(arrBooksPages(arrBooksPages.Count - 1), booksPages).level >= booksPages.level _
                    AndAlso CType(arrBooksPages(arrBooksPages.Count - 1), booksPages).url Is Nothing Then
                ' Remove finds the entry by field values and deletes the first equal one in
                ' the list. A book with url Nothing at the same or a deeper level than the new
                ' item has nothing under it, so it is dropped and the check repeats against
                ' the new last entry. Example: [b level 0 "A" no url, b level 1 "B" no url]
                ' plus a page at level 1 drops "B" and keeps "A" (0 < 1), giving [A, page].
                ' Each round removes one entry, so the recursion ends.
                arrBooksPages.Remove(type_old)
                ChangeBookOnPage(booksPages)
                Return True
            End If

            ' make Page 
            If CType(arrBooksPages(arrBooksPages.Count - 1), booksPages).type = "b" _
                   AndAlso CType(arrBooksPages(arrBooksPages.Count - 1), booksPages).level >= booksPages.level _
                    Then
                arrBooksPages.Remove(type_old)
                type_old.type = "p"
                arrBooksPages.Add(type_old)
            End If

            arrBooksPages.Add(booksPages)
            Return True
        Catch ex As Exception
            ' Errors here are shown to the user and reported as False, not thrown.
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    '''     takes main title of file (from h1-h6) in name
    '''     or takes FileNameWithoutExtension or null string (if file is empty)
    ''' </summary>
    ''' <param name="fileName">
    '''     a source fileName 
    ''' </param>
    ''' <returns>
    '''     a new name
    ''' </returns>
    ''' <remarks>
    ''' RegExpOpt = 67 = "IgnoreCase" + "Multiline" + "Singleline"
    ''' </remarks>
    Function NameFromTitle(fileName As String) As String
        NameFromTitle = ""
        If Not File.Exists(fileName) Then Exit Function

        Dim myStreamClass As New Streams

        Try

            Dim strHTML As System.Text.StringBuilder
            strHTML = myStreamClass.FileToStrBuilder(fileName, Coding.Encode.SmartDetect, 0)

            Dim RegExpFindReplace As New RegexExp.FindReplace(strHTML.ToString)
            Dim match As Match
            Dim arrString() As String
            match = RegExpFindReplace.GetMatchObject(regexTitle, False,
                                                     RegexExp.FindReplace.regexExpOptions.Default)
            arrString = RegExpFindReplace.GetMatchGroups(match, 0)
            ' Without a title, the file name without extension is used.
            If arrString Is Nothing OrElse arrString(0) Is Nothing Then Return Path.GetFileNameWithoutExtension(fileName)

            ' The replacement character shows that the detected encoding misread the text, so
            ' the file is read again as UTF-8.
            If arrString(0).Trim.IndexOf("�"c) >= 0 Then
                strHTML = myStreamClass.FileToStrBuilder(fileName, Coding.Encode.UTF8, 0)

                RegExpFindReplace = New RegexExp.FindReplace(strHTML.ToString)
                match = RegExpFindReplace.GetMatchObject(regexTitle, False,
                                                         RegexExp.FindReplace.regexExpOptions.Default)
                arrString = RegExpFindReplace.GetMatchGroups(match, 0)
                If arrString Is Nothing OrElse arrString(0) = "" Then Return Path.GetFileNameWithoutExtension(fileName)
            End If
            match = Nothing
            ' Line breaks around the title are removed and inner CRLF pairs become spaces, so
            ' "Intro" CRLF "Guide" gives "Intro Guide".
            Return arrString(0).Trim.Trim(vbCr).Trim(vbLf).Trim(vbCr).Replace(vbCrLf, " ")


        Catch ex As Exception
            Throw New Exception("Error in HelpWare.NameFromTitle " & vbCrLf & "details : " & vbCrLf &
                                "fileName = " & fileName.ToString & vbCrLf & vbCrLf &
                                FixIt.ErrorDetails(ex))
        Finally
            myStreamClass = Nothing
        End Try

    End Function

    ''' <summary>
    '''     get Url from FileList
    ''' </summary>
    ''' <param name="pathName" type="string">
    '''     <para>
    '''         folder PathName 
    '''     </para>
    ''' </param>
    ''' <param name="projectPath" type="string">
    '''     <para>
    '''         Project Path 
    '''     </para>
    ''' </param>
    ''' <returns>
    ''' 	fileURL 
    ''' </returns>
    ''' <remarks>
    '''     1) if only one file in the chapter return this page (if exists)
    '''     2) if a start page from m_startPages exists in the folder of the chapter return this page
    ''' </remarks>
    Protected Overridable Function GetURLForChapter(pathName As String, projectPath As String) As String
        GetURLForChapter = "" 'default
        Dim allFilesInFolder As New ArrayList()
        If Not Directory.Exists(pathName) OrElse Not Directory.Exists(projectPath) Then Return Nothing
        ' The project path only has to occur somewhere in pathName, not necessarily at the
        ' start.
        If pathName.IndexOf(projectPath) = -1 Then Return Nothing

        Try

            ' Skips the root and its backslash: "C:\proj\a\b" under "C:\proj" gives "a\b\".
            ' The root itself gives "", so the url is the bare file name.
            Dim chapterFolder As String = Mid(pathName, Len(projectPath) + 2)
            If chapterFolder <> "" Then chapterFolder = FilesAndDir.AppendTerminalBackSlash(chapterFolder)

            ' "*.htm*" matches both .htm and .html, searched through subfolders.
            FilesAndDir.GetFilesListRecursion(pathName, allFilesInFolder,
                                              New FilesAndDir.IsRecursion(),
                                              "*.htm*", "")
            If allFilesInFolder Is Nothing OrElse allFilesInFolder.Count = 0 Then Return Nothing

            If allFilesInFolder.Count = 1 Then
                Return chapterFolder & Mid(allFilesInFolder.Item(0).ToString, Len(pathName) + 2)
            End If

            ' Start pages are a comma-separated list tried in order, and the first one found
            ' directly in the chapter folder wins.
            Dim arrStartPages() As String = Helper.Strings.StringToArray(m_startPages, ",", " ")
            If arrStartPages Is Nothing Then Return ""

            Dim I As Integer
            For I = 0 To arrStartPages.Length - 1
                If File.Exists(pathName & "\" & arrStartPages(I)) Then
                    Return chapterFolder & arrStartPages(I)
                End If
            Next
            ' When no start page is found the result is "", while missing folders give
            ' Nothing.
            Return GetURLForChapter

        Catch ex As Exception
            Throw New Exception("Error in ChmWare.GetURLForChapter" & vbCrLf & "details : " & vbCrLf &
                                "pathName = " & pathName.ToString & vbCrLf &
                                "projectPath = " & projectPath.ToString & vbCrLf & vbCrLf &
                                FixIt.ErrorDetails(ex))
        End Try

    End Function


    ''' <summary>
    '''     remove items from list
    ''' </summary>
    ''' <param name="arrList" type="ArrayList">
    '''     <para>
    '''         ArrayList with items 
    '''     </para>
    ''' </param>
    ''' <param name="item" type="string">
    '''     <para>
    '''         String to find 
    '''     </para>
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    Protected Overridable Sub RemoveItemFromArray(ByRef arrList As ArrayList, item As String)
        If item Is Nothing OrElse item.Length = 0 Then Exit Sub
        Try
            Dim i As Integer
            For i = 0 To arrList.Count - 1
                ' A case-insensitive ends-with test on the first occurrence of item.
                If arrList.Item(i).ToString.ToLower.IndexOf(item.ToLower) = arrList.Item(i).ToString.Length - item.Length Then
                    ' Bookmarks are collected before the entry leaves the list, so they still
                    ' reach the index.
                    GetAnames(arrList.Item(i).ToString, Common.m_projectPath)
                    arrList.Remove(arrList.Item(i))
                    ' Only the first match is removed. Leaving at once also avoids walking a
                    ' list that has just shrunk.
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            Throw New Exception("Error in ChmWare.RemoveItemFromArray " & vbCrLf & "details : " & vbCrLf &
                                "arrList " & vbCrLf &
                                "item = " & item.ToString & vbCrLf &
                                FixIt.ErrorDetails(ex))
        End Try
    End Sub


    ''' <summary>
    '''     Extract in string value of from Html String a-name
    ''' </summary>
    ''' <param name="htmlFile">
    '''     <para>
    '''         path of the html file
    '''     </para>
    ''' </param>
    ''' <param name="projectPath" type="string">
    '''     <para>
    '''         projectPath + path of the html file must be approximately eq.
    '''     </para>
    ''' </param>
    ''' <returns>
    '''         page name + bookmarks
    ''' </returns>
    Protected Overridable Function GetAnames(htmlFile As String, projectPath As String) As String
        GetAnames = ""
        If Not File.Exists(htmlFile) Then Return Nothing

        Dim RegExpFindReplace As New RegexExp.FindReplace(FilesAndDir.FileToString(htmlFile, "2", ""))

        Try
            Dim aNames As ArrayList = RegExpFindReplace.GetMatchArrayList(
                                                                                regexAname,
                                                                                False,
                                                                                RegexExp.FindReplace.regexExpOptions.IgnoreCase _
                                                                                + RegexExp.FindReplace.regexExpOptions.IgnorePatternWhitespace _
                                                                                + RegexExp.FindReplace.regexExpOptions.Multiline,
                                                                                False)

            If aNames Is Nothing OrElse aNames.Count = 0 Then Return ""

            Dim i As Integer
            For i = 0 To aNames.Count - 1
                ' Reduces an a-name tag to the bare bookmark name, also when the tag breaks
                ' onto a new line after "<a".
                aNames(i) = Regex.Replace(aNames(i).ToString, "<a(\s|\r\n)name=", "", RegexOptions.IgnoreCase)
                aNames(i) = aNames(i).ToString.Replace(">", "").Trim(""""c)

                Dim bookMark As String = aNames(i).ToString
                aNames(i) = Common.GetNodeName(aNames(i).ToString, projectPath, "")
                ' "Jump1Url" and "Jump2Url" get no index row, but like any other name they
                ' still go into anameBookmark below.
                If aNames(i) IsNot Nothing AndAlso aNames(i).ToString <> "" _
                        AndAlso aNames(i).ToString <> "Jump1Url" _
                        AndAlso aNames(i).ToString <> "Jump2Url" _
                Then
                    ' node is a row template. |FolderName| takes the index name and each empty
                    ' pair of quotes takes "relative path#bookmark", for example a\p.htm#top
                    ' for C:\proj\a\p.htm with bookmark top.
                    Dim hhkRowTmp As String = Replace(node, "|FolderName|", aNames(i).ToString)
                    GetAnames = GetAnames & Replace(hhkRowTmp, """""", """" &
                                                   Replace(htmlFile, projectPath & "\", "") &
                                                   "#" & bookMark &
                                                   """") & vbCrLf
                End If
                ' The first page that defines a name keeps it, since Hashtable.Add would throw
                ' on a repeat.
                If aNames(i) IsNot Nothing AndAlso aNames(i).ToString <> "" _
                                 AndAlso Not anameBookmark.Contains(aNames(i).ToString) Then

                    anameBookmark.Add(aNames(i).ToString,
                                      Replace(htmlFile, projectPath & "\", "") & "#" & bookMark)
                End If
            Next
            ' Rows from every page accumulate in hhkHeader. A page without bookmarks returns
            ' above and adds nothing, not even a blank line.
            hhkHeader = hhkHeader & GetAnames & Environment.NewLine
            Return GetAnames

        Catch ex As Exception
            Throw New Exception("Error in HelpWare.GetAnames " & vbCrLf & "details : " & vbCrLf &
                                "htmlFile = " & htmlFile.ToString & vbCrLf & "projectPath = " & projectPath.ToString & vbCrLf & vbCrLf &
                                FixIt.ErrorDetails(ex))
        Finally
            RegExpFindReplace = Nothing
        End Try
    End Function

    ''' <summary>
    '''     replace strings in files in all subfolders of the pathName folder 
    ''' </summary>
    ''' <param name="pathName">
    '''     PathName the folder MUST exists
    ''' </param>
    ''' <param name="replacementsList"></param>
    ''' <param name="filter">file extension (not regex)</param>
    ''' <remarks> </remarks>
    Public Sub ReplaceInFolders(pathName As String, replacementsList As String(,), filter As String)
        If replacementsList Is Nothing OrElse replacementsList.Length = 0 Then Exit Sub
        Dim arrFiles As New ArrayList
        Dim arrFolders As New ArrayList
        ' These locals shadow the progress-counter fields, so the loops here do not change
        ' them.
        Dim iFiles As Integer
        Dim iFolders As Integer
        Dim sb As StringBuilder
        Dim arrURL(,) As String
        Dim matchFound As Boolean = False
        Dim strFile As String = ""
        If pathName Is Nothing OrElse replacementsList Is Nothing OrElse filter Is Nothing _
            OrElse pathName = "" OrElse replacementsList.Length = 0 OrElse filter = "" _
            OrElse Not Directory.Exists(pathName) _
            Then Exit Sub

        Try

            arrFiles = GetHtmlHelpSafeFileName(pathName, filter)

            FilesAndDir.GetFoldersListRecursion(
                                        pathName, arrFolders,
                New FilesAndDir.IsRecursion, "*", "")

            If arrFiles IsNot Nothing AndAlso arrFiles.Count > 0 Then
                For iFiles = 0 To arrFiles.Count - 1
                    matchFound = False
                    arrURL = GetAllHref(arrFiles(iFiles).ToString,
                                        HtmlReference, replacementsList, strFile)
                    sb = New StringBuilder(strFile)
                    ' iFolders indexes rows of arrURL here. Rows apply in order, so later
                    ' replacements see the results of earlier ones.
                    For iFolders = 0 To arrURL.GetUpperBound(0)
                        If arrURL(iFolders, 0) IsNot Nothing AndAlso arrURL(iFolders, 0) <> "" Then
                            sb.Replace(arrURL(iFolders, 0), arrURL(iFolders, 1))
                            matchFound = True
                        End If
                    Next
                    ' The file is written back as UTF-8 whenever any row had a search string,
                    ' even if the text did not change.
                    If matchFound Then FilesAndDir.WriteEncodedFile(arrFiles(iFiles), sb.ToString, System.Text.Encoding.UTF8, False, "")
                Next
            End If

            If arrFolders IsNot Nothing OrElse arrFolders.Count > 0 Then
                For iFolders = 0 To arrFolders.Count - 1
                    ReplaceInFolders(arrFolders(iFolders).ToString, replacementsList, filter)
                Next
            End If
        Catch ex As Exception
            Dim methodname As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Throw New Exception(Strings.ErrorIn & methodname & " " & Strings.TTReplaceInFolders & vbCrLf _
                & Strings.ErrorDetails _
                & "pathName = " & pathName.ToString & vbCrLf _
                & "replacementsList(,)" & vbCrLf _
                & "filter  = " & filter.ToString & vbCrLf _
                & FixIt.ErrorDetails(ex))

        End Try
    End Sub

End Class
