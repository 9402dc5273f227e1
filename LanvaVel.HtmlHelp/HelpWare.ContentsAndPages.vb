' Prepares help-project output in five steps. It maps a page's folder chain to a slash-joined path
' of hashtable values, and rewrites an exported HTML page into a content fragment saved under a
' flattened name in the project folder. It builds the contents (.hhc) and index (.hhk) files from
' an ordered list of book and page entries, appends alias and map sections to the shared hhp
' header text, and extracts header or footer blocks from an HTML file. Project settings are shared
' through Common, and BuildHhcFile also uses class fields for headers, the node template, output
' paths and bookType. Option Compare Text makes the = and Select Case string comparisons here
' case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Text
Imports EvlevikRetail.Common
Imports EvlevikRetail.Common.IO
Imports EvlevikRetail.Common.Coding
Imports EvlevikRetail.Common.RegexExp

Partial Public Class HelpWare

    ''' <summary>
    ''' Walks up the folders of url, prepending the hashtable value for each folder, and joins them
    ''' with "/" while level receives the folder depth as text. For "a\b\c.htm" it looks up "\a\b",
    ''' "\a" and "\", returns ht("\")/ht("\a")/ht("\a\b") and sets level to "2"; folders missing
    ''' from the table add empty segments. Null or empty input returns "".
    ''' </summary>
    Public Function GetValuePath(ByVal ht As Hashtable, ByVal url As String, Optional ByRef level As String = "0") As String

        If ht Is Nothing OrElse url Is Nothing OrElse url = "" Then
            Return ""
        End If

        Try

            Dim value As String = "\" & url.TrimStart("\"c), valuePath As String = "", lastIndex As Integer, arr() As String, i As Integer
            arr = url.Split("\"c)
            lastIndex = arr.Count - 1
            For i = 0 To lastIndex
                ' Each pass drops the last path segment; an empty result stands for the root key
                ' "\".
                value = Replace(Path.GetDirectoryName(value), "/", "\")
                If value = "" Then value = "\"
                valuePath = ht.Item(value) & "/" & valuePath ' for Aspx pages
            Next
            level = (arr.Count() - 1).ToString()
            Return valuePath.Trim("/"c)
        Catch ex As Exception
            ' Any failure is rethrown as a new exception carrying the method name, the url and the
            ' original error details.
            Dim st As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Throw New Exception(StringsEn.ErrorIn & st & " " & vbNewLine & StringsEn.ErrorDetails & vbNewLine & _
                                "url = " & url.ToString() & vbNewLine & EvlevikRetail.Common.Logger.FixIt.ErrorDetails(ex))
        End Try

    End Function

    ''' <summary>
    ''' Writes an aspx file from an html file
    ''' </summary>
    ''' <param name="fileName">Path to html file</param>
    ''' <param name="html">String representation of html file</param>
    ''' <returns>An empty string</returns>
    Public Function WriteAspxFile(ByVal fileName As String, ByVal html As String, ByVal title As String, ByVal page As String, Optional ByRef name As String = "") As String
        Dim shortName As String

        ' проверяем правильность входных данных
        If fileName Is Nothing OrElse html Is Nothing OrElse (fileName = "") OrElse (html = "") Then
            ' Missing file name or content is reported through the logger rather than thrown, and
            ' nothing is written.
            Logger.Wrapper.ShowError("WriteAspxFile :" & ErrorsEn.DataErrors & " " & vbNewLine & fileName, Constants.MessageType.ErrorsOnly, True, False, True)
            Return ""
        End If

        Try

            Dim regex As String, i As Integer, pictures As String
            shortName = Path.GetFileName(fileName).Replace(" ", "_")

            Dim findReplace As FindReplace = New FindReplace(html)
            Dim matches As ArrayList = New ArrayList()

            matches = findReplace.GetMatchArrayList("<script.*?/script>", False, FindReplace.regexExpOptions.All, False)

            pictures = ""
            For i = 0 To matches.Count - 1
                pictures = pictures & matches(i).ToString() + vbNewLine
            Next

            ' Everything from <html> through </head> is cut, then the body and html tags are
            ' stripped, so only the body content is saved.
            html = findReplace.Replace2("<html>.*?</head>", "", FindReplace.regexExpOptions.Normal) 'удаляем все до тэга </head>
            html = html.Replace("<body>", "").Replace("</body>", "").Replace("</html>", "")

            regex = "href=.*css'\s"
            Dim linkPath As String = findReplace.GetOneMatch(regex, False, FindReplace.regexExpOptions.All).Replace("href='", "").Replace("_css/_WebStyle.css' ", "")
            ' Parent-folder prefixes are dropped, which matches the flat output location set
            ' below.
            html = html.Replace("../", "")

            Dim sCulture As String = ""
            ' sCulture is passed to GetLanguage and then tested. A Russian code turns the CULTURE
            ' placeholder into Culture and UICulture attributes, and any other value removes the
            ' placeholder.
            Common.GetLanguage(Nothing, sCulture)
            Select Case sCulture
                Case "ru", "ru-ru", "ruru", "rur", "r", "ru-Ru", "Ru-ru", "R", "Ru", "RU", "ru-RU"
                    html = html.Replace("CULTURE", "Culture=""ru-RU"" UICulture=""ru-RU""")
                Case Else
                    html = html.Replace("CULTURE", "")
            End Select


            ' Flattens the path below the project folder: with ProjectPath "C:\P", "C:\P\a\b.aspx"
            ' becomes "a\b.aspx" and then "C:\P\a-b.aspx".
            fileName = fileName.Replace(Common.Project.ProjectPath, "").TrimStart("\"c)
            fileName = Common.Project.ProjectPath & "\" + fileName.Replace("\", "-")


            ' Links are inserted only for ASPX output and only when the linki paragraph appears
            ' after the first character of the text.
            If html.IndexOf("<p class=""linki"">") > 0 AndAlso Common.Project.TypeCompiledHelp = "ASPX" Then
                Common.InsertLink(html, Path.GetDirectoryName(fileName))
            End If


            html = html.Replace("varHead", "")
            html = html.Replace("varTitle", title)

            ' HTML output uses the system default encoding; every other output type uses UTF-8.
            If Common.Project.TypeCompiledHelp = "HTML" Then
                FilesAndDir.WriteFile(fileName, html, System.Text.Encoding.Default, False, "")
            Else
                FilesAndDir.WriteFile(fileName, html, System.Text.Encoding.UTF8, False, "")
            End If


        Catch ex As Exception
            Dim st As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Throw New Exception("fileName = " & fileName.ToString() & vbNewLine & ErrorsEn.WriteAspxFile_1 & _
                                StringsEn.ErrorIn & st & " " & StringsEn.TTWriteAspxFile & vbNewLine & StringsEn.ErrorDetails & "fileName = " & fileName.ToString() & vbNewLine & EvlevikRetail.Common.Logger.FixIt.ErrorDetails(ex))
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Writes the contents file as nested &lt;UL&gt; lists from entries in display order, and the
    ''' index file as the same entries without nesting. Returns False for null or empty input and
    ''' True once both files are written. Entry levels drive nesting: a drop of n levels closes n
    ''' lists, and a book (type "b") opens a new list, except the first entry when bookType is
    ''' False.
    ''' </summary>
    Protected Overridable Function BuildHhcFile(ByVal arrBooksPages As ArrayList) As Boolean
        If arrBooksPages Is Nothing OrElse arrBooksPages.Count = 0 Then Return False

        Dim i As Integer, cnt As Integer = 0, Streams As New Streams()
        Dim hhc As New StringBuilder, hhk As New StringBuilder(hhkHeader)
        Dim tmp As String, chInt As Byte

        FilesAndDir.FileDelete(hhcFile, "")
        FilesAndDir.FileDelete(hhkFile, "")

        Try

            ' A failure reading the project setting is ignored, leaving bookType at its current
            ' value.
            bookType = Common.Project.BookType

        Catch ex As Exception

        End Try
        hhc = hhc.Append("<UL>" & Environment.NewLine)
        Try

            For i = 0 To arrBooksPages.Count - 1
                ' The level difference is computed only from the third entry on, so for the second
                ' entry cnt is still 0 from its declaration.
                If i - 1 > 0 Then cnt = CType(arrBooksPages.Item(i), booksPages).level - CType(arrBooksPages.Item(i - 1), booksPages).level

                If cnt < 0 Then
                    ' Going from level 3 to level 1 gives cnt = -2, and the loop runs for 0 and 1,
                    ' closing two lists.
                    For chInt = 0 To (-cnt - 1)
                        hhc = hhc.Append("</UL>" & Environment.NewLine)
                    Next
                End If

                tmp = node
                tmp = tmp.Replace("|FolderName|", CType(arrBooksPages.Item(i), booksPages).name)
                ' Each pair of quote characters in the node template is filled with the entry's
                ' url in quotes.
                tmp = tmp.Replace("""""", """" + CType(arrBooksPages.Item(i), booksPages).url + """")
                hhc = hhc.Append(tmp)

                tmp = ""

                If CType(arrBooksPages.Item(i), booksPages).type = "b" Then

                    If i <> 0 OrElse bookType Then
                        hhc = hhc.Append("<UL>" & Environment.NewLine)
                    End If
                End If

            Next

            ' The index reuses the contents entries with every list tag stripped, so it is one
            ' flat list closed by a single </UL>. It is built before the contents text gets its
            ' trailing closing tags.
            hhk = hhk.Append(hhc.ToString().Replace("<UL>", "").Replace("</UL>", "") & "</UL>" & Environment.NewLine & "</BODY></HTML>")
            ' Both files are written in code page 1251.
            Streams.StringBuilderToFile(hhk, hhkFile, Encode.Binary, CodePage._1251)
            ' After the loop i equals Count, so this is the last level minus the first. For first
            ' 0 and last 2 with bookType True, the loop below closes 3 lists; it closes one fewer
            ' when bookType is False.
            cnt = CType(arrBooksPages.Item(i - 1), booksPages).level - CType(arrBooksPages.Item(0), booksPages).level

            If Not bookType Then cnt -= 1

            For i = 0 To cnt
                hhc = hhc.Append("</UL>" & Environment.NewLine)
            Next
            hhc = hhc.Insert(0, hhcHeader)
            hhc = hhc.Append("</BODY></HTML>")
            ' With a single entry, an empty list pair is collapsed to one closing tag.
            If arrBooksPages.Count = 1 Then hhc.Replace("<UL>" & vbNewLine & "</UL>", "</Ul>")
            Streams.StringBuilderToFile(hhc, hhcFile, Encode.Binary, CodePage._1251)

            Return True
        Catch ex As Exception
            Throw New Exception("Error in HelpWare.BuildHhcFile" & vbNewLine & "details : " & vbNewLine & "arrBooksPages " & vbNewLine & Logger.FixIt.ErrorDetails(ex))
        End Try
    End Function

    ' Добавляем в hhp файл Alias секцию для внедрения внешних id текстовых строк
    Protected Overridable Function AddAliasSection() As Boolean

        Try
            Dim textAlias As String, mapSection As String
            If Common.Project.AliasHhp Then
                ' Is it Alias windows
                textAlias = FilesAndDir.FileToString(Common.m_projectPath & "\_aliasSection.txt", "", "")
                Common.hhpHeader = Common.hhpHeader + textAlias + vbNewLine
                ' Is it Map Windows
                mapSection = FilesAndDir.FileToString(Common.m_projectPath & "\_mapSection.txt", "", "")
                Common.hhpHeader = Common.hhpHeader + mapSection + vbNewLine
            Else
                FilesAndDir.FileDelete(Common.m_projectPath & "\_aliasSection.txt", "")
                FilesAndDir.FileDelete(Common.m_projectPath & "\_mapSection.txt", "")
            End If
            Return True
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' get the header or footer of text article
    ''' </summary>
    ''' <param name="fileName">path to html file</param>
    ''' <param name="isHeader">the boolean decides, which part of file should be returned</param>
    ''' <returns> the part of html file</returns>
    Shared Function GetHeaderFooter(ByVal fileName As String, Optional ByVal isHeader As Boolean = True) As String
        Dim matchHeader As ArrayList = New ArrayList(), code As String = ""

        Dim i As Integer, j As Integer, regexExpr As String = ""

        ' isHeader chooses between the header and footer patterns held in Common.
        Select Case isHeader
            Case True
                regexExpr = Common.headerReg
            Case False
                regexExpr = Common.footerReg
        End Select

        ' A missing file gives an empty string rather than an error.
        If Not File.Exists(fileName) OrElse fileName = "" Then Return ""
        Try

            Dim text As String = FilesAndDir.FileToString(fileName, Common.errorString, "")
            Dim findreplace As FindReplace = New FindReplace(text)

            text = ""

            matchHeader = findreplace.GetMatchArrayList(regexExpr, False, FindReplace.regexExpOptions.Normal, False)

            If matchHeader Is Nothing OrElse matchHeader.Count = 0 Then Return ""

            For i = 0 To matchHeader.Count - 1

                ' Only blocks whose comment starts after the first character are rewritten; other
                ' blocks are copied unchanged.
                If matchHeader.Item(i).ToString().IndexOf("<!--") > 0 Then

                    findreplace.TextToParse = matchHeader.Item(i).ToString()

                    Dim matchComments As ArrayList = New ArrayList()
                    matchComments = findreplace.GetMatchArrayList(Common.commentsReg, False, FindReplace.regexExpOptions.Normal, False)
                    ' A block without a VML picture (a field such as PAGE) is kept as it is.
                    If matchComments Is Nothing Then matchComments = New ArrayList()

                    For j = 0 To matchComments.Count - 1
                        findreplace.TextToParse = CStr(matchComments(j))
                        code = findreplace.GetOneMatch(Common.pictureReg, False, FindReplace.regexExpOptions.Normal)

                        ' The VML image source becomes an <img> tag with a RelativePathToCss/
                        ' prefix, and the whole comment in the block is replaced by that tag
                        ' closed with ">".
                        code = code.Replace("<v:imagedata src=""", "<img src=""RelativePathToCss/")

                        matchHeader(i) = matchHeader.Item(i).Replace(matchComments(j).ToString(), code + ">")
                    Next
                End If
                text += matchHeader.Item(i).ToString() + vbNewLine
            Next

            ' Blocks are joined one per line and every </div> is dropped. Each pair of line breaks
            ' then becomes one in a single pass, so three in a row become two.
            Return text.Replace("</div>", "").Replace(vbNewLine & vbNewLine, vbNewLine)


        Catch ex As Exception
            Dim st As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            ' Failures are rethrown with the method name, the file name, isHeader and the original
            ' error details.
            Throw New Exception("Error in " & st & " " & vbNewLine & "ErrorDetails : fileName = " & _
                                fileName.ToString() & vbNewLine & "isHeader  = " & _
                                isHeader.ToString() & vbNewLine & Logger.FixIt.ErrorDetails(ex))
        End Try
    End Function


End Class
