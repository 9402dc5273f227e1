' Splits one office-exported HTML document into a folder tree of help pages: one folder per
' heading above the deepest chosen level and one page per deepest-level section. The constructor
' wipes and recreates the project folder, copies the property grid into Common.Project and
' resolves the cleanup regex file. Split then waits for the source, normalises its markup, strips
' unwanted blocks and hands the text to ParseParagraph. ParseParagraph recurses through heading
' levels, naming folders with the GetDescindingName counters, and calls WriteHtmlPage, which fills
' the page template, runs the expand, copy, slide-show and link helpers, and records each page for
' the contents, alias and map files. After all pages exist, RestoreInFileRelativePath turns anchor
' tokens into relative links, and Split finally clears the shared Common state it relied on.
Option Compare Text
#Region "Imports directives"
Imports System.Text
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports EvlevikRetail.Common.Logger
Imports EvlevikRetail.Common.Helper
Imports EvlevikRetail.Common.IO
Imports EvlevikRetail.Common.RegexExp
Imports EvlevikRetail.Common.Draw
#End Region ' Imports directives

Public Class WordHtmlToHtmls
    ''' <summary>
    ''' Path of the regex list that ClearMShtml applies when spanTag is set. It is either the
    ''' caller's file or a copy of the embedded Regex.txt that the constructor writes into the
    ''' project folder.
    ''' </summary>
    Private m_regexPath As String
    ''' <summary>
    ''' Root of the output tree. The constructor deletes and recreates it, and every page path,
    ''' relative link and alias key is computed against it, so it must not change after
    ''' construction.
    ''' </summary>
    Private m_projectPath As String

    ''' <summary>
    ''' Tail of the link pattern that CorrectPathToExternalFiles appends to &lt;a\shref="; nothing
    ''' else in this class reads it.
    ''' </summary>
    Private regexExternalRef As String = "(?!https?:|ftp:|file:)[^\#|[].*?"""
    ''' <summary>
    ''' Page skeleton. WriteHtmlPage replaces varTitle, varContent, varCharset and varCss in it,
    ''' while the navigation markers stay in the page as HTML comments.
    ''' </summary>
    Private htmlTemp As String = "<html>" & Environment.NewLine & "<head>" & Environment.NewLine & "<title>varTitle</title>" & _
        Environment.NewLine & "<meta http-equiv='Content-Type' content='text/html; varCharset />" & _
        Environment.NewLine & "varCss" & Environment.NewLine & "</head>" & _
        Environment.NewLine & "<!--HeaderNavigation-->" & Environment.NewLine & "<body>" & Environment.NewLine & _
        Environment.NewLine & "varContent" & Environment.NewLine & Environment.NewLine & _
        "</body>" & Environment.NewLine & "<!--FooterNavigation-->" & Environment.NewLine & "</html>"
    ''' <summary>
    ''' Charset fragment cut from the start of the cleaned source in Split and pasted into the
    ''' varCharset slot of every page.
    ''' </summary>
    Private charset As String
    ''' <summary>
    ''' Language code written into varLanguage. Split sets it from the body lang attribute or from
    ''' LangId, and it keeps its earlier value when neither path matches.
    ''' </summary>
    Private language As String = ""
    ''' <summary>
    ''' Contents lines gathered by WriteHtmlPage (page, folder and browse lines), appended to
    ''' _FolderName.txt at the end of Split.
    ''' </summary>
    Private folderNameTxt As String
    ''' <summary>
    ''' Running counts of pages handled and folders created, sent with every RecursionProcessed1
    ''' event. RestoreInFileRelativePath also increments iFiles, so the file count includes the
    ''' relink pass.
    ''' </summary>
    Private iFiles As Integer = 0
    Private iFolders As Integer = 0
    Private pageCoding As String
    ''' <summary>
    ''' True reads and writes pages with Encoding.Default, False with UTF-8. Split forces False for
    ''' unicode sources and for Help3 or ASPX targets.
    ''' </summary>
    Private isDefaultOrUtf8 As Boolean
    ''' <summary>
    ''' Alias and map text built page by page in WriteHtmlPage; Split writes them to
    ''' _aliasSection.txt and _mapSection.txt. Each starts with its section header.
    ''' </summary>
    Private aliasSection As String = vbCrLf & "[ALIAS]" & vbCrLf
    Private mapSection As String = vbCrLf & "[MAP]" & vbCrLf
    ''' <summary>
    ''' Page IDs already emitted. Hashtable.Add throws on a repeated key, and WriteHtmlPage uses
    ''' that to detect a clash.
    ''' </summary>
    Private nameHash As New Hashtable
    ''' <summary>
    ''' Shared by all instances. Each constructor clears it, and Split sets it to the file name plus
    ''' a message when the source has no &lt;h1 heading.
    ''' </summary>
    Public Shared Bugs As String
    ''' <summary>
    ''' Shared progress event raised with Common.EventType.File or Folder. Handlers attach to the
    ''' class, not to an instance.
    ''' </summary>
    Public Shared Event RecursionProcessed1(ByVal sourceName As String, ByVal countFiles As Integer, ByVal countFolders As Integer, ByVal type As Common.EventType)

    ''' <summary>
    ''' Late-bound message tables used through Common.GetLanguage in Split. Members such as Split_1
    ''' or InsertExpand_2 are resolved at run time, so a missing member fails only when the line
    ''' using it runs.
    ''' </summary>
    Private Strings, Errors As Object
    Public m_projectFile As String
    ''' <summary>
    ''' Maximum number of heading characters added to a folder name. Zero, which is also the
    ''' fallback when the setting throws, leaves the title out, so folders are named by counter
    ''' only.
    ''' </summary>
    Private lengthNodeName As Integer
    Private headerNavigation As String
    ''' <summary>
    ''' When True, Split drops lang attributes from spans and runs ClearMShtml, and WriteHtmlPage
    ''' unwraps bare spans through RemoveSpan.
    ''' </summary>
    Private spanTag As Boolean
    Private footerNavigation As String
    Private body As String
    ''' <summary>
    ''' Copied from LangId. InsertExpand uses it to choose between the Russian and the English sweep
    ''' toggle.
    ''' </summary>
    Private langId As String
    ''' <summary>
    ''' Becomes the title of the default page when the source head has no &lt;title&gt; tag.
    ''' </summary>
    Private chmCaption As String
    ''' <summary>
    ''' new
    ''' </summary>
    ''' <param name="projectPath"></param>
    ''' <param name="regexPath"></param>
    ''' <param name="params"></param>
    ''' <param name="projectFile"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal projectPath As String, ByVal regexPath As String, ByVal params As OneClickHelp.Configuration.PropertyGrid, Optional ByVal projectFile As String = "")
        ' Bugs is shared, so constructing any instance clears the message left by an earlier
        ' Split.
        Bugs = ""
        m_projectPath = projectPath
        ' Removes the whole output folder with its contents. An exception here is swallowed,
        ' because DeleteDir below tries again and reports its own error.
        Try
            IO.Directory.Delete(m_projectPath, True)
        Catch ex As Exception
        End Try
        ' DeleteDir must succeed; its error text becomes the constructor's exception.
        If Not (EvlevikRetail.Common.IO.FilesAndDir.DeleteDir(m_projectPath, True)) Then
            Throw New Exception(EvlevikRetail.Common.IO.FilesAndDir.ErrorString)
        End If
        ' Common.Project is shared state that WriteHtmlPage and the helpers read throughout. Split
        ' sets it back to Nothing in its Finally, so each Split needs its own constructor call.
        Common.Project = params
        ' The _css subfolder must exist before ParseParagraph writes _style.css into it.
        EvlevikRetail.Common.IO.FilesAndDir.CreateDir(m_projectPath, "")
        EvlevikRetail.Common.IO.FilesAndDir.CreateDir(m_projectPath & "\_css", "")
        m_projectFile = projectFile
        Console.WriteLine("appConfigFile - " & EvlevikRetail.Common.Logger.Wrapper.appConfigFile)
        Common.hhpFilesSection = New ArrayList
        ' If reading PageCoding throws, the fallback is True, which means Encoding.Default.
        Try
            isDefaultOrUtf8 = Common.Project.PageCoding
        Catch ex As Exception
            isDefaultOrUtf8 = True
        End Try
        If (isDefaultOrUtf8) = True Then
            pageCoding = "Default"
        Else
            pageCoding = "Utf8"
        End If
        ' Checked after CreateDir, so it fires when creating the folder did not work.
        If Not (IO.Directory.Exists(projectPath)) Then Throw New Exception("Folder " & projectPath & " not exists!")
        ' A missing regex file is replaced by the embedded Regex.txt, written into the project
        ' folder. If that resource is also missing, construction fails.
        If (IO.File.Exists(regexPath) = True) Then
            m_regexPath = regexPath
        Else
            Dim regexText As String = EvlevikRetail.Common.IO.FilesAndDir.GetEmbeddedResource(Reflection.Assembly.GetExecutingAssembly().Location, "Regex.txt", Nothing)
            If regexText Is Nothing Then Throw New Exception("WordHtmlToHtmls.New - File for clear Html not found!")
            EvlevikRetail.Common.IO.FilesAndDir.WriteFile(projectPath & "\Regex.txt", regexText, "")
            m_regexPath = projectPath & "\Regex.txt"
        End If
        Try
            lengthNodeName = Common.Project.LengthNodeName
        Catch ex As Exception
            lengthNodeName = 0
        End Try
        ' All remaining settings share one Try. If one getter throws, the fields after it keep
        ' their defaults (Nothing, False or the built-in template) and no error is reported.
        Try
            headerNavigation = Common.Project.HeaderNavigation
            spanTag = Common.Project.SpanTag
            footerNavigation = Common.Project.FooterNavigation
            ' A template that begins with varContent at position 0 fails the > 0 test and is
            ' ignored.
            If Common.Project.HtmlTemplate <> "" AndAlso Common.Project.HtmlTemplate.IndexOf("varContent") > 0 Then
                Me.htmlTemp = Common.Project.HtmlTemplate
            End If
            langId = Common.Project.LangId
            chmCaption = Common.Project.ChmCaption
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="htmlFileName"></param>
    ''' <param name="numberHeaders"></param>
    ''' <param name="folderName"></param>
    ''' <remarks></remarks>
    Public Sub Split(ByVal htmlFileName As String, ByVal numberHeaders As Byte, _
                   ByVal folderName As String)
        If Not (IO.Directory.Exists(m_projectPath)) Then Throw New Exception("Folder " & m_projectPath & " not exists!")
        ' _FolderName.txt always starts with the fixed _css line. A caller-supplied file, when it
        ' exists, is appended after it, and Split appends its own page lines at the very end.
        If folderName Is Nothing OrElse Not (IO.File.Exists(folderName)) Then
            EvlevikRetail.Common.IO.FilesAndDir.WriteFile(m_projectPath & "\_FolderName.txt", "_css""?" & vbCrLf, Encoding.UTF8, False, "")
        Else
            EvlevikRetail.Common.IO.FilesAndDir.WriteFile(m_projectPath & "\_FolderName.txt", "_css""?" & vbCrLf, Encoding.UTF8, False, "")
            EvlevikRetail.Common.IO.FilesAndDir.AppendToFile(m_projectPath & "\_FolderName.txt", EvlevikRetail.Common.IO.FilesAndDir.FileToString(folderName, Encoding.UTF8) & vbCrLf)
        End If
        ' Common.GetLink looks letter-spacing spans up in this project's names until Split ends.
        Common.BuildHashNames(m_projectPath & "\_FolderName.txt")
        ' Resets the first-level folder counter and, through its cascade, the second- to
        ' fourth-level counters, so the first h1 folder gets the letter a.
        GetDescindingName(True)
        Me.Errors = Common.GetLanguage(Strings, "")
        ' Table of opener and closer markers with numberHeaders + 1 rows, because VB upper bounds
        ' are inclusive. numberHeaders = 2 gives <h1,</h1>, <h2,</h2>, <h3,</h3>. ParseParagraph
        ' consumes one row per level.
        Dim arrReplace(numberHeaders, 1) As String
        Dim i As Integer
        For i = 0 To numberHeaders
            arrReplace(i, 0) = "<h" & CType(i + 1, String)
            arrReplace(i, 1) = "</h" & CType(i + 1, String) & ">"
        Next
        Dim m_Streams As New EvlevikRetail.Common.IO.Streams
        Dim sb As New StringBuilder

        Try
            ' Waits for the .ht_ sibling of the source to disappear: one second up front, then up
            ' to 601 checks one second apart. If the marker stays, the For ends with iRetry = 601
            ' and Split fails with Errors.Split_1, roughly ten minutes after starting.
            System.Threading.Thread.Sleep(1000)
            Dim iRetry As Integer
            For iRetry = 0 To 600
                If IO.File.Exists(IO.Path.GetDirectoryName(htmlFileName) & "\" & IO.Path.GetFileNameWithoutExtension(htmlFileName) & ".ht_") Then
                    System.Threading.Thread.Sleep(1000)
                    Continue For
                End If
                System.Threading.Thread.Sleep(1000)
                Exit For
            Next
            If iRetry = 601 Then Throw New Exception(Errors.Split_1)
            ' Reads the source with Encoding.Default and joins broken lines. It drops every ../,
            ' rewrites named entities as numeric ones and lower-cases heading and html tags. The
            ' upper-case replacements are needed because String.Replace is case-sensitive even
            ' under Option Compare Text, and the <h1 test below uses case-sensitive IndexOf. The
            ' tag-specific newline joins run before the general vbCrLf-to-space pass, which would
            ' otherwise consume them.
            Dim sHtml As String = EvlevikRetail.Common.IO.FilesAndDir.FileToStringBuilder(htmlFileName, System.Text.Encoding.Default).Replace(":" & Environment.NewLine, ":").
                Replace("<a" & vbCrLf & "href=", "<a href=").
                Replace("<a" & Environment.NewLine & "name=", "<a name=").
                Replace("<span" & Environment.NewLine, "<span ").
                Replace(Environment.NewLine & "<span", " <span").
                Replace(">" & Environment.NewLine & "</ol>", "></ol>").
                Replace(";" & Environment.NewLine, "; ").
                Replace(Environment.NewLine & " ", " ").
                Replace(vbCrLf & "style", " style").
                Replace("""" & vbCrLf, """ ").
                Replace("<img" & vbCrLf, "<img ").
                Replace(Environment.NewLine & "&nbsp;", "&nbsp;").
                Replace("../", "").
                Replace(vbCrLf, " ").
                Replace("<p class=MsoNormal", "<p").
                Replace("<li class=MsoNormal", "<li").
                Replace("<p align=center", "<p align=""center""").
                Replace("<p> </p>", "<p></p>").
                Replace("<span lang=EN-US> </span>", " ").
                Replace("/p> <", "/p><").
                Replace("/p>  <", "/p><").
                Replace("<b> </b>", " ").
                Replace("<b></b>", "").
                Replace("<i></i>", "").
                Replace("<br clear=all style='page-break-before:always'>", "").
                Replace("&lt;", "&#60;").
                Replace("&gt;", "&#62;").
                Replace("&quot;", "&#34;").
                Replace("&amp;", "&#38;").
                Replace("&reg;", "&#174;").
                Replace("&nbsp;", "&#160;").
                Replace("&copy;", "&#169;").
                Replace("&middot;", "&#183;").
                Replace("&iquest;", "&#191;").
                Replace("&eacute;", "&#233;").
                Replace("&oacute;", "&#243;").
                Replace("&trade;", "&#8482;").
                Replace("<br>", "<br />").
                Replace("<H1", "<h1").
                Replace("</H1", "</h1").
                Replace("<H2", "<h2").
                Replace("</H2", "</h2").
                Replace("<H3", "<h3").
                Replace("</H3", "</h3").
                Replace("<H4", "<h4").
                Replace("</H4", "</h4").
                Replace("<H5", "<h5").
                Replace("</H5", "</h5").
                Replace("<H6", "<h6").
                Replace("</H6", "</h6").
                Replace("<H7", "<h7").
                Replace("</H7", "</h7").
                Replace("<H8", "<h8").
                Replace("</H8", "</h8").
                Replace("<H9", "<h9").
                Replace("</H9", "</h9").
                Replace("<HTML", "<html").
                Replace("</HTML>", "</html>").ToString
            ' A source without a lower-case <h1 is not split. Bugs records the file and the method
            ' returns, still passing through Finally, which clears Common.Project.
            If sHtml.IndexOf("<h1") = -1 Then
                Bugs = htmlFileName & Me.Strings.Split_1
                Exit Sub
            Else

                Dim FindReplace As New EvlevikRetail.Common.RegexExp.FindReplace(sHtml)
                ' Remove class=internalnote paragraph
                Dim arr As ArrayList = FindReplace.GetMatchArrayList("<p\sclass=internalnotestart>.*?<p\sclass=internalnoteend>.*?</p>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
                ' Each matched note block, from an internalnotestart paragraph through the end of
                ' the next internalnoteend paragraph, is removed wherever it occurs.
                If Not (arr Is Nothing) AndAlso arr.Count > 0 Then
                    For i = 0 To arr.Count - 1
                        sHtml = sHtml.Replace(CStr(arr(i)), "")
                    Next
                End If
                ' FindReplace keeps its own copy of the text, so TextToParse is reset after every
                ' edit of sHtml before the next pattern runs.
                FindReplace.TextToParse = sHtml
                ' Remove class=ApplySection tag
                sHtml = FindReplace.Replace2("<div\sclass=(Word|)Section\d+>", "", EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                FindReplace.TextToParse = sHtml
                ' The = test and Select Case follow Option Compare Text, so LangId is compared
                ' ignoring case. With the Russian LangId, the language comes from the body lang
                ' attribute: ru stays ru; it, fr and de gain their region; an empty match becomes
                ' en-us; any other code stays as extracted, in lower case.
                If Common.Project.LangId = "1049 Russian (Russian Federation)" Then
                    language = FindReplace.GetOneMatch("<body\slang=(""?\w{2}-\w{2}""?|""?\w{2}""?)", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE).Replace("<body lang=", "").Replace("""", "").ToLower
                    Select Case language
                        Case "ru-ru", "ru", """ru""", """ru-ru"""
                            language = "ru"
                        Case "it", """it""", "it-it", """it-it"""
                            language = "it-it"
                        Case "fr", """fr""", "fr-fr", """fr-fr"""
                            language = "fr-fr"
                        Case "de", """de""", "de-de", """de-de"""
                            language = "de-de"
                        Case ""
                            language = "en-us"

                    End Select
                Else
                    ' Other LangIds map to fixed codes. A LangId that is not listed leaves
                    ' language unchanged.
                    Select Case Common.Project.LangId
                        Case "1033 English (USA)"
                            language = "en-us"
                        Case "1036 French (France)"
                            language = "fr-fr"
                        Case "1031 German (Germany)"
                            language = "de-de"
                    End Select
                End If
                ' Remove body tag
                sHtml = FindReplace.Replace2("<body\s[^>]*>", "", EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                FindReplace.TextToParse = sHtml
                ' Remove span tag
                If spanTag = True Then
                    ' Drops the lang attribute from spans, so <span lang=EN-US> becomes <span>. It
                    ' then applies the regex file and puts a non-breaking space between adjacent
                    ' spans that are separated by a single space.
                    sHtml = FindReplace.Replace2("<span\s+lang=(.?\w{2}-\w{2}|\w{2})('|"")?", "<span", EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                    sHtml = ClearMShtml(sHtml, (Me.m_regexPath))
                    sHtml = sHtml.Replace("span> <span", "span>&#160;<span")
                End If
                FindReplace.TextToParse = sHtml
                ' Deletes content marked with a background:yellow style, from the marked tag up to
                ' the next </p> or heading opener.
                sHtml = FindReplace.Replace2("(<.{1,2}\sstyle([^>]*?)background:yellow'>|(<p>|<h\d>).{0,3}<span\sstyle([^>]*?)background:yellow'>|<span([^>]*?)background:yellow'>).*?(</p>|<h\d>)", "", EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)

                FindReplace = Nothing

                ' The charset is searched for only in the first 1024 characters. Example: a match
                ' of charset=utf-8"> becomes charset=utf-8' after the quote and > replacements,
                ' which closes the single-quoted content attribute in the template.
                If sHtml.Length < 1024 Then
                    charset = sHtml
                Else

                    charset = sHtml.Substring(0, 1024)
                End If
                FindReplace = New EvlevikRetail.Common.RegexExp.FindReplace(charset)
                charset = FindReplace.GetOneMatch("charset=(.*?)"">", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                charset = charset.Replace("""", "'")
                charset = charset.Replace("/>", "").Replace(">", "").Replace("/", "")
                ' IndexOf > 0 needs unicode after the first character of the match. Switching to
                ' UTF-8 also saves isDefaultOrUtf8=False in the project file: appConfigFile is
                ' pointed at ProjectFile for the save and restored afterwards.
                If charset.IndexOf("unicode") > 0 OrElse Common.Project.TypeCompiledHelp = "Help3" OrElse Common.Project.TypeCompiledHelp = "ASPX" Then
                    isDefaultOrUtf8 = False
                    Common.Project.PageCoding = False
                    Dim sInitAppConfigFile As String
                    sInitAppConfigFile = Wrapper.appConfigFile
                    Wrapper.appConfigFile = Wrapper.ProjectFile

                    Wrapper.SaveValueToAppConfig("isDefaultOrUtf8", "False", "WordHtmlToHtmls", "", "")

                    Wrapper.appConfigFile = sInitAppConfigFile


                End If

                Dim arrInternalRef As New ArrayList
                Dim arrFiles As New ArrayList

                ' Copy all files files and all pictures Dir sorce to Dir project
                If IO.Path.GetExtension(Common.Project.FileFolder).ToLower <> ".htm" AndAlso IO.Path.GetExtension(Common.Project.FileFolder).ToLower <> ".html" Then
                    EvlevikRetail.Common.IO.FilesAndDir.CopyDirRecurse(IO.Path.GetDirectoryName(htmlFileName) & "\" & IO.Path.GetFileNameWithoutExtension(htmlFileName) & ".files", m_projectPath & "\" & IO.Path.GetFileNameWithoutExtension(htmlFileName) & ".files", ".*", True)
                    EvlevikRetail.Common.IO.FilesAndDir.CopyDirRecurse(IO.Path.GetDirectoryName(htmlFileName) & "\" & IO.Path.GetFileNameWithoutExtension(htmlFileName) & "_files", m_projectPath & "\" & IO.Path.GetFileNameWithoutExtension(htmlFileName) & "_files", ".*", True)
                    EvlevikRetail.Common.IO.FilesAndDir.DeleteDir(IO.Path.GetDirectoryName(htmlFileName) & "\" & IO.Path.GetFileNameWithoutExtension(htmlFileName) & ".files", True)
                    EvlevikRetail.Common.IO.FilesAndDir.DeleteDir(IO.Path.GetDirectoryName(htmlFileName) & "\" & IO.Path.GetFileNameWithoutExtension(htmlFileName) & "_files", True)
                End If
                ' When the generator marker string occurs after the first 100 characters, the png,
                ' jpg and gif files that GetFilesListByFilter finds in the source folder are
                ' copied flat into the project root under their own names.
                If sHtml.IndexOf("CONTENT=""LibreOffice ") > 100 Then
                    Dim pictureFiles As ArrayList = New ArrayList, fileNameWithoutExtension As String = IO.Path.GetFileNameWithoutExtension(htmlFileName), str3 As String = "", index As Integer
                    EvlevikRetail.Common.IO.FilesAndDir.GetFilesListByFilter(IO.Path.GetDirectoryName(htmlFileName), pictureFiles, 0, "*.png *.jpg *.gif", str3, fileNameWithoutExtension, True)
                    index = 0
                    Dim lastIndex As Integer = (pictureFiles.Count - 1)
                    index = 0
                    Do While (index <= lastIndex)
                        FileCopy(CStr(pictureFiles.Item(index)), (Me.m_projectPath & "\" & IO.Path.GetFileName(CStr(pictureFiles.Item(index)))))
                        index = (index + 1)

                    Loop

                End If
                ' m_projectPath is passed in parentheses, so ParseParagraph's ByRef path edits
                ' work on a copy and the field stays the project root.
                ParseParagraph(sHtml, arrReplace, (m_projectPath), "</h1>", arrInternalRef, arrFiles)

                Dim i2 As Integer
                ' Relinking runs only once every page exists, because a token in one page may
                ' point at an anchor in a page written later.
                For i2 = 0 To arrFiles.Count - 1
                    RestoreInFileRelativePath(arrFiles.Item(i2).ToString, arrInternalRef, m_projectPath)
                Next
                ' Outputs are written last: the contents lines are appended, and the alias and map
                ' sections are written whole with a trailing line break.
                EvlevikRetail.Common.IO.FilesAndDir.AppendToFile(m_projectPath & "\_FolderName.txt", vbCrLf & folderNameTxt)
                aliasSection += vbCrLf
                EvlevikRetail.Common.IO.FilesAndDir.WriteFile((m_projectPath & "\_aliasSection.txt"), aliasSection, "")
                mapSection += vbCrLf
                EvlevikRetail.Common.IO.FilesAndDir.WriteFile((m_projectPath & "\_mapSection.txt"), mapSection, "")


            End If
        Catch ex As Exception
            Throw New Exception("Error in WordHtml2Htmls.Split" & Environment.NewLine & _
            "details : " & Environment.NewLine & _
            "fileName = " & htmlFileName.ToString & Environment.NewLine & _
            "numberHeaders = " & numberHeaders.ToString & Environment.NewLine & _
            "folderName = " & folderName & _
            Environment.NewLine & Environment.NewLine & _
            FixIt.ErrorDetails(ex))
        Finally
            ' Runs on every exit, including the early Exit Sub. Common.Project and the name table
            ' are cleared, so helpers that read Common.Project cannot run again until a new
            ' instance is constructed.
            If Not (Common.Project Is Nothing) Then Common.Project = Nothing
            Common.hashNames = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <param name="searchAndPath"></param>
    ''' <param name="rootPath"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub RestoreInFileRelativePath(ByVal fileName As String, ByVal searchAndPath As ArrayList, ByVal rootPath As String)
        ' Returns without doing anything for null input, an empty list, a missing file or a
        ' missing root.
        If fileName Is Nothing OrElse searchAndPath Is Nothing OrElse rootPath Is Nothing OrElse Not (IO.File.Exists(fileName)) OrElse searchAndPath.Count = 0 OrElse Not (IO.Directory.Exists(rootPath)) Then Exit Sub
        Dim RelativePath As String, searchInternal As String, pathToFile As String
        Dim Streams As New EvlevikRetail.Common.IO.Streams
        Try

            ' Counts the file again for progress, so iFiles covers both writing and relinking.
            iFiles += 1
            RaiseEvent RecursionProcessed1(fileName, iFiles, iFolders, Common.EventType.File)
            Dim strFile As String
            If isDefaultOrUtf8 Then
                strFile = EvlevikRetail.Common.IO.FilesAndDir.FileToStringBuilder(fileName, System.Text.Encoding.Default).ToString
            Else
                strFile = EvlevikRetail.Common.IO.FilesAndDir.FileToStringBuilder(fileName, System.Text.Encoding.UTF8).ToString
            End If
            ' A file without " name=" holds no anchors, so no token can resolve into it.
            If strFile.IndexOf(" name=") = -1 Then Exit Sub
            For i As Integer = 0 To searchAndPath.Count - 1
                ' Each entry is a token, a double quote, then the path of the page that contains
                ' the token. Example: [abc]"C:\proj\h1_a\p1_x.htm gives searchInternal [abc] and
                ' pathToFile C:\proj\h1_a\p1_x.htm. The anchor name looked for is abc, with the
                ' brackets trimmed.
                searchInternal = searchAndPath(i).ToString.Substring(0, searchAndPath(i).ToString.IndexOf(""""c))
                pathToFile = searchAndPath(i).ToString.Replace(searchInternal & """", "")
                ' The file being read must hold <a name=abc>, in quoted or bare form, after its
                ' first character. An anchor at position 0 fails the > 0 test.
                If strFile.IndexOf("<a name=""" & searchInternal.Trim("["c).Trim("]"c)) > 0 OrElse strFile.IndexOf("<a name=" & searchInternal.Trim("["c).Trim("]"c)) > 0 OrElse strFile.IndexOf(" name=""" & searchInternal.Trim("["c).Trim("]"c)) > 0 Then

                    RelativePath = EvlevikRetail.Common.IO.FilesAndDir.GetRelativePathFromCurrentFile(pathToFile, fileName, rootPath)

                    If fileName <> pathToFile OrElse strFile.IndexOf("<a name=""" & searchInternal.Trim("["c).Trim("]"c)) > 0 OrElse strFile.IndexOf("<a name=" & searchInternal.Trim("["c).Trim("]"c)) > 0 OrElse strFile.IndexOf(" name=""" & searchInternal.Trim("["c).Trim("]"c)) > 0 Then
                        ' For ASPX targets the link is flattened: .htm becomes .aspx, ../ is
                        ' dropped and the remaining slashes become dashes, so ../h1_a/p1_x.htm
                        ' turns into h1_a-p1_x.aspx.
                        If Common.Project.TypeCompiledHelp = "ASPX" Then
                            RelativePath = RelativePath.Replace(".htm", ".aspx")
                            RelativePath = RelativePath.Replace("../", "").Replace("/", "-")
                        End If
                        ' The token in the referring page is replaced with the relative path plus
                        ' #anchor, in the encoding the pages were written with. Help3 pages, which
                        ' Split writes as UTF-8, get the path without the anchor.
                        If isDefaultOrUtf8 Then
                            Streams.ReplaceInFile(pathToFile, searchInternal, RelativePath & "#" & searchInternal.Trim("["c).Trim("]"c), System.Text.Encoding.Default)
                        Else
                            If Common.Project.TypeCompiledHelp = "Help3" Then
                                Streams.ReplaceInFile(pathToFile, searchInternal, RelativePath, System.Text.Encoding.UTF8)
                            Else
                                Streams.ReplaceInFile(pathToFile, searchInternal, RelativePath & "#" & searchInternal.Trim("["c).Trim("]"c), System.Text.Encoding.UTF8)
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Throw New Exception("Error in RestoreInFileRelativePath)" & Environment.NewLine & _
                "details :" & Environment.NewLine & _
                "fileName = " & fileName & Environment.NewLine & FixIt.ErrorDetails(ex))
        Finally
            Streams = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Recursive parsing Htm file on paragraph
    ''' </summary>
    ''' <param name="html">Html text</param>
    ''' <param name="arrHeaders">Array of header</param>
    ''' <param name="projectPath">Project root path</param>
    ''' <param name="closeTag">Closed Tag</param>
    ''' <param name="arrInternalRef">Array Internal references</param>
    ''' <param name="arrFiles">Array of written files</param>
    ''' <remarks></remarks>
    Protected Overridable Sub ParseParagraph(ByRef html As String, ByRef arrHeaders As String(,), _
                                             ByRef projectPath As String, ByVal closeTag As String, _
    ByRef arrInternalRef As ArrayList, _
    ByRef arrFiles As ArrayList)

        ' Exits without a message when there is nothing to parse or the folder is missing. The
        ' header table needs at least one row with a non-empty opener.
        If html Is Nothing OrElse arrHeaders Is Nothing OrElse projectPath Is Nothing OrElse closeTag Is Nothing _
        OrElse html = "" OrElse Not (IO.Directory.Exists(projectPath)) OrElse closeTag = "" Then Exit Sub
        Dim titleText As String
        Dim newArrHeaders As String(,), i, i2 As Integer

        Dim FindReplace As New EvlevikRetail.Common.RegexExp.FindReplace

        Try
            If arrHeaders(0, 0) = "" Then Exit Sub
            ' Before each pass, </body> becomes an <h1> opener, so the last section also has a
            ' following opener to end its match.
            For i = 0 To UBound(arrHeaders)
                html = Replace(html, "</body>", "<h1>", , , CompareMethod.Text)
                FindReplace.TextToParse = html
                ' Loops while a complete heading remains, from opener to close tag. titleText is
                ' then one section from an opener to the next opener. Replace keeps that next
                ' opener in html, so each pass cuts off one section and the next one still starts
                ' with the marker. CompareMethod.Text makes the Replace ignore case.
                While FindReplace.GetOneMatch(arrHeaders(0, 0) & ".*?" & arrHeaders(0, 1), False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE) <> ""
                    FindReplace.TextToParse = html
                    titleText = FindReplace.GetOneMatch(arrHeaders(0, 0) & ".*?" & arrHeaders(0, 0), False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                    html = Replace(html, titleText, arrHeaders(0, 0), , , CompareMethod.Text)
                    FindReplace.TextToParse = html


                    'creation of new folder
                    If UBound(arrHeaders) = 0 Then
                        titleText = titleText & "<del__del>"
                    Else
                        ' Builds the folder path from the level tag, an underscore and the level's
                        ' letter name, for example C:\proj\h1_a and then h1_b. Taking a name at
                        ' one level resets the counters of all deeper levels, so each folder's
                        ' subfolders start again at a.
                        projectPath = projectPath & "\" & closeTag.Replace("</", "").Replace(">", "") & "_"
                        Select Case closeTag
                            Case "</h1>"

                                projectPath = projectPath & GetDescindingName(False)
                                GetDescindingNameH2(True)
                                GetDescindingNameH3(True)
                                GetDescindingNameH4(True)
                                GetDescindingNameH59(True)
                            Case "</h2>"
                                projectPath = projectPath & GetDescindingNameH2(False)
                                GetDescindingNameH3(True)
                                GetDescindingNameH4(True)
                                GetDescindingNameH59(True)
                            Case "</h3>"
                                projectPath = projectPath & GetDescindingNameH3(False)
                                GetDescindingNameH4(True)
                                GetDescindingNameH59(True)
                            Case "</h4>"
                                projectPath = projectPath & GetDescindingNameH4(False)
                                GetDescindingNameH59(True)
                            Case Else
                                projectPath = projectPath & GetDescindingNameH59(False)
                        End Select

                        ' The heading text is upper-cased, transliterated, made file-safe and has
                        ' its spaces replaced. It is added only when lengthNodeName > 0, cut to
                        ' that length. Example: with lengthNodeName 5, a title that comes out as
                        ' GETTING_STARTED gives C:\proj\h1_a_GETTI.
                        iFolders += 1
                        RaiseEvent RecursionProcessed1(projectPath, iFiles, iFolders, Common.EventType.Folder)
                        Dim newFolderName As String = Common.GetTitle(titleText, closeTag)
                        newFolderName = newFolderName.ToUpper
                        newFolderName = EvlevikRetail.Common.Helper.Strings.RusToLat(newFolderName, False)

                        newFolderName = EvlevikRetail.Common.IO.FilesAndDir.GetSafeFileName(newFolderName)
                        newFolderName = newFolderName.Replace(" ", Common.Project.SpaceReplace)
                        If lengthNodeName > 0 Then
                            If newFolderName.Length > lengthNodeName Then
                                projectPath = projectPath & "_" & newFolderName.Substring(0, lengthNodeName).Trim.Trim("."c).Trim.Trim("."c)

                            Else
                                projectPath = projectPath & "_" & newFolderName
                            End If
                        End If

                        ' Trims -, (, ], dots and spaces from the ends of the whole path before
                        ' the folder is created.
                        projectPath = projectPath.Trim("-"c)
                        projectPath = projectPath.Trim("("c)
                        projectPath = projectPath.Trim("]"c).Trim().Trim("."c).Trim.Trim("."c)
                        EvlevikRetail.Common.IO.FilesAndDir.CreateDir(projectPath, "")

                        ' Page numbering restarts in every new folder, so the first page written
                        ' there is numbered 1.
                        GetDescindingNameFromNumber(True)
                        ' Appending the next level's opener and <del__del> gives the last
                        ' subsection an end for the recursive match, and later lets WriteHtmlPage
                        ' strip the leftover openers, as in <h1<h2<del__del>.
                        titleText = titleText & arrHeaders(i + 1, 0) & "<del__del>"

                    End If

                    ' if last header
                    If i = UBound(arrHeaders) Then
                        WriteHtmlPage(titleText, projectPath, closeTag, False, "p", arrInternalRef, arrFiles)
                    Else
                        ' Otherwise the method recurses on the section with the header table
                        ' shifted up one row, and newArrHeaders(0, 1) becomes the close tag.
                        ' projectPath is passed ByRef: this level appended a folder, and the child
                        ' cuts off one path segment at its end, so the path is back at this level
                        ' for the next section.
                        ReDim newArrHeaders(UBound(arrHeaders) - 1 - i, 1)
                        For i2 = 0 To UBound(arrHeaders) - 1 - i
                            newArrHeaders(i2, 0) = arrHeaders(i2 + 1, 0)
                            newArrHeaders(i2, 1) = arrHeaders(i2 + 1, 1)
                        Next
                        ParseParagraph(titleText, newArrHeaders, projectPath, newArrHeaders(0, 1), arrInternalRef, arrFiles)
                    End If
                End While
            Next i
            ' Moves the close tag up one level for the leftover text. </h2> gives Mid 2>, Val 2,
            ' and so </h1>; </h1> gives </h0>. Subtraction binds tighter than &, so the number is
            ' computed first.
            closeTag = "</h" & Val(Mid(closeTag, 4, 2)) - 1 & ">"

            ' Only the top-level text still holds <html, meaning the document head plus the text
            ' before the first h1; it becomes default.htm and the stylesheet. Deeper levels write
            ' their leftover text, the part before the first subheading, as an ordinary page.
            If InStr(1, html, "<html", CompareMethod.Text) > 0 Then
                'creation Style sheet
                html = Replace(html, "<h1>", "</body>", , , CompareMethod.Text)
                FindReplace.TextToParse = html
                Dim strCss As String = ""
                Dim arrStrCss As ArrayList
                ' Joins all <style> blocks, lets p share the MsoNormal rule and strips the comment
                ' markers. The margin declarations taken from @page Section1 replace the text
                ' page:Section1.
                arrStrCss = FindReplace.GetMatchArrayList("<style.*?</style>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
                For i = 0 To arrStrCss.Count - 1
                    strCss += arrStrCss(i).ToString
                Next
                strCss = strCss.Replace("p.MsoNormal,", "p, p.MsoNormal,")
                strCss = strCss.Replace("<style>", "").Replace("</style>", "").Replace("<!--", "").Replace("-->", "")
                strCss = strCss.Replace("Section1" & vbCrLf, "Section1")

                Dim pageStyle As String
                FindReplace.TextToParse = strCss
                pageStyle = FindReplace.GetOneMatch("@page.Section1.*;}", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)


                If Not (pageStyle Is Nothing) AndAlso pageStyle <> "" Then
                    FindReplace.TextToParse = pageStyle
                    pageStyle = FindReplace.GetOneMatch("margin.*;}", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE).Replace(";}", "")
                    strCss = strCss.Replace("page:Section1", pageStyle)
                End If
                ' Written under projectPath, which at the top level is the project root whose _css
                ' folder the constructor created.
                EvlevikRetail.Common.IO.FilesAndDir.WriteFile(projectPath & "\_css\_style.css", strCss, "")

                'title

                arrInternalRef = Common.GetArrayInternalRef(html, projectPath & "\default.htm", arrInternalRef)

                Dim relativePath = "<link rel='stylesheet' href='_css/_style.css' type='text/css' />", htmlTitle As String = ""
                ' htmlTitle stays empty when the head has a <title>, and WriteHtmlPage then takes
                ' the title from the text through Common.GetTitle.
                If html.IndexOf("<title>") = -1 Then
                    htmlTitle = chmCaption
                    relativePath = htmlTitle & vbCrLf & relativePath
                End If
                FindReplace.TextToParse = html
                ' Strips the head, the doctype and everything from </body> to </html>, leaving
                ' only the body content for the template.
                FindReplace.TextToParse = FindReplace.Replace2("<html.*?</HEAD>", "", EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                FindReplace.TextToParse = FindReplace.Replace2("<!DOCTYPE.*?>", "", EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                html = FindReplace.Replace2("</body>.*?</html>", "", EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                ' An empty suffix and the file name default produce default.htm in the project
                ' root. The close tag ? satisfies WriteHtmlPage's non-empty guard and reaches
                ' Common.GetTitle only when htmlTitle is empty.
                WriteHtmlPage(html, projectPath, "?", True, "", arrInternalRef, arrFiles, htmlTitle, "default")
            Else
                WriteHtmlPage(html, projectPath, closeTag, True, "p", arrInternalRef, arrFiles)
            End If
            ' Removes the last path segment, undoing the folder the caller appended (at the top
            ' level this changes only Split's copy), and restarts page numbering.
            projectPath = Mid(projectPath, 1, InStrRev(projectPath, "\") - 1)
            GetDescindingNameFromNumber(True)
        Catch ex As Exception
            Throw New Exception("Error in WordHtml2Htmls.ParseParagraph" & _
           ControlChars.CrLf & "detail : " & Environment.NewLine & _
           "html - it is not shown because of the size" & ControlChars.CrLf & "arrHeaders(,) - it is not shown because of the size" & Environment.NewLine & _
            "projectPath  = " & projectPath.ToString & Environment.NewLine & _
            "closeTag = " & closeTag.ToString & Environment.NewLine & Environment.NewLine & _
            FixIt.ErrorDetails(ex))
        End Try

    End Sub
    ''' <summary>
    ''' </summary>
    ''' <param name="html"></param>
    ''' <param name="pathName"></param>
    ''' <param name="closeTag"></param>
    ''' <param name="isCreateReference"></param>
    ''' <param name="suffix">p = Name file in the contents of parent or "?"</param>
    ''' <param name="arrInternalRef"></param>
    ''' <param name="arrFiles"></param>
    ''' <returns>Array Internal Ref</returns>
    ''' <remarks></remarks>
    Protected Overridable Function WriteHtmlPage(ByVal html As String, ByVal pathName As String, ByVal closeTag As String, _
    ByVal isCreateReference As Boolean, _
    ByVal suffix As String, _
    ByRef arrInternalRef As ArrayList, _
    ByRef arrFiles As ArrayList, _
    Optional ByVal title As String = "", _
    Optional ByVal fileName As String = "") As ArrayList
        Dim strTitle As String = "", strPath As String
        Dim arrListFiles As New ArrayList
        Dim htmlFileName As String = "", pathToDefault As String = ""
        Dim arrInteralRefs As New ArrayList, arrInternalNames As New ArrayList
        ' Returns Nothing and writes nothing on empty input or a missing folder. Both callers
        ' discard the return value and rely on the ByRef lists.
        If html Is Nothing OrElse pathName Is Nothing OrElse closeTag Is Nothing OrElse html = "" OrElse Not (IO.Directory.Exists(pathName)) OrElse closeTag = "" Then Return Nothing
        Dim FindReplace As EvlevikRetail.Common.RegexExp.FindReplace
        Try
            iFiles += 1
            RaiseEvent RecursionProcessed1(pathName, iFiles, iFolders, Common.EventType.File)

            Dim sb As New StringBuilder(html)
            ' Span unwrapping and div cleanup run before the newlines are removed, because
            ' DeleteDiv works line by line.
            If spanTag = True Then RemoveSpan(sb)
            html = sb.ToString
            sb = Nothing
            DeleteDiv(html)
            html = html.Replace(vbCrLf, "")
            FindReplace = New EvlevikRetail.Common.RegexExp.FindReplace(html)
            ' The title comes from the argument or from Common.GetTitle. The file name starts as
            ' the title unless the caller gave one, and is cut to LengthFileName when that setting
            ' is positive.
            If title = "" Then strTitle = Common.GetTitle(html, closeTag) Else strTitle = title
            If filename = "" Then filename = strTitle
            If Common.Project.LengthFileName > 0 Then
                If filename.Length > Common.Project.LengthFileName Then filename = filename.Substring(0, Common.Project.LengthFileName)
            End If
            If Common.Project.LengthFileName > 0 Then
                If filename.Length > Common.Project.LengthFileName Then
                    filename = filename.Substring(0, Common.Project.LengthFileName)
                End If
            End If
            ' Keeps the full path short. With a pathName of 200 characters and a name of 60, 60 +
            ' 7 + 200 + 1 = 268 reaches 260, so the name becomes the first 260 - 7 - 1 - 200 - 1 =
            ' 51 characters of strTitle.
            If filename.Length + 7 + pathName.Length + 1 >= 260 Then filename = strTitle.Substring(0, 260 - 7 - 1 - pathName.Length - 1)
            filename = filename.Trim.Trim("."c)
            filename = filename.Trim("."c).Trim()
            ' The page name is the suffix, the page counter, an underscore and the transliterated,
            ' file-safe title, lower-cased, for example p1_ followed by the title in a folder's
            ' first page. The test for default ignores case under Option Compare Text, and that
            ' page is named plainly default.htm.
            htmlFileName = suffix & GetDescindingNameFromNumber(False)

            htmlFileName += "_" & EvlevikRetail.Common.IO.FilesAndDir.GetSafeFileName(EvlevikRetail.Common.Helper.Strings.RusToLat(filename, False)) & ".htm"
            htmlFileName = Common.GetHtmlSafeFileName(htmlFileName, ".htm*").ToLower
            htmlFileName = htmlFileName.Replace(" ", Common.Project.SpaceReplace).Replace("’", "_")
            If filename = "default" Then
                htmlFileName = filename & ".htm"
            End If
            FindReplace.TextToParse = html
            ' Removes the leftover opener chains that end in <del__del>. An empty result falls
            ' back to the unmodified text.
            html = FindReplace.Replace("<h.<.*?_del>", "", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
            If html Is Nothing OrElse html = "" Then html = FindReplace.TextToParse
            'creating of array internal ref
            Common.GetArrayInternalRef(html, pathName & "\" & htmlFileName, arrInternalRef)
            arrInternalNames = GetArrayInternalNames(html, pathName & "\" & htmlFileName, arrInternalNames)
            AddExtGraphics(html, Common.Project.ProjectPath, IO.Path.GetDirectoryName(Common.Project.ProjectPath))
            Dim strTemp = ""


            ' Every src=" gets the relative path from this page to the project root, matched
            ' ignoring case. Help3 pages get no prefix.
            strTemp = EvlevikRetail.Common.IO.FilesAndDir.GetRelativePathFromCurrentFile((pathName & "\" & htmlFileName), m_projectPath & "\", m_projectPath)
            If Common.Project.TypeCompiledHelp = "Help3" Then strTemp = ""
            html = Replace(html, "src=""", "src=""" & strTemp, , , CompareMethod.Text)


            html = CorrectPathToExternalFiles(html, pathName & "\" & htmlFileName, Me.m_projectPath)
            ' RelativePathToCss/ in a custom template is replaced with the same page-to-root path.
            Dim html_temp As String = htmlTemp.Replace("RelativePathToCss/", EvlevikRetail.Common.IO.FilesAndDir.GetRelativePathFromCurrentFile((pathName & "\" & htmlFileName), m_projectPath & "\", m_projectPath))
            ' A noname title becomes the literal text varTitle for ASPX targets and the ChmCaption
            ' for all others.
            If strTitle.ToLower = "noname" AndAlso Common.Project.TypeCompiledHelp = "ASPX" Then strTitle = "varTitle"
            If strTitle.ToLower = "noname" AndAlso Common.Project.TypeCompiledHelp <> "ASPX" Then
                strTitle = Common.Project.ChmCaption
            End If
            ' The content is inserted before varCharset and the later placeholders are replaced,
            ' so those placeholder words are also substituted inside the body text. varTitle is
            ' filled first, so that word in the body stays as it is.
            html = html_temp.Replace("varTitle", strTitle).Replace("varContent", html).Replace("varCharset", charset)
            html = html.Replace("varKeywords", strTitle).Replace("varF1", strTitle)
            html = html.Replace("varLanguage", language)
            html = html.Replace("varBranding", Common.Project.Branding.ToString.ToLower)
            html = html.Replace("varTopicversion", Common.Project.Version)
            html = html.Replace("varVendor", Common.Project.Vendor).Replace("varProduct", Common.Project.Product)
            strPath = EvlevikRetail.Common.IO.FilesAndDir.GetRelativePathFromCurrentFile((pathName & "\" & htmlFileName), m_projectPath & "\", m_projectPath)
            If Common.Project.TypeCompiledHelp = "Help3" Then strPath = ""
            ' strPath is the page-to-root prefix that the expand, copy and slide helpers put
            ' before their _css/ references.
            If html.IndexOf("ExpandPictureBegin") > 0 Then InsertExpandImage(html, strPath)

            ' Insert CopyIt
            If html.IndexOf("<p class=CopyItBegin>") > 0 AndAlso html.IndexOf("<p class=CopyItEnd>") > 0 Then
                html = html.Replace("</head>", vbTab & "<script type=""text/javascript"" src=""" & strPath & "_css/expand.js"" ></script>" & vbCrLf & "</head>")
                CopyIt(html, strPath)
            End If
            ' Insert SlideShow
            If html.IndexOf("<p class=SlideStart>") > 0 AndAlso html.IndexOf("<p class=SlideEnd>") > 0 Then
                SlideShowNice(html, strPath, pathName)
            End If
            ' replace in text letter-spacing:.1pt and letter-spacing:-.1pt
            If html.IndexOf("letter-spacing:.1pt") > 0 OrElse html.IndexOf("letter-spacing:-.1pt") > 0 Then
                ReplaceInLetterSpacing(html)
            End If
            ' When collapsible sections were inserted, the expand script is linked and the
            ' plus/minus images are placed: in the project root for Help3, in the page folder
            ' otherwise. In both branches strPath then becomes the stylesheet link that fills
            ' varCss.
            If InsertExpand(html, (pathName & "\" & htmlFileName)) Then
                html = html.Replace("</head>", vbTab & "<script src=""" & strPath & "_css/expand.js"" type=""text/javascript""></script>" & vbCrLf & "</head>")
                strPath = "<link rel=""stylesheet"" type=""text/css"" href=""" & strPath & "_css/_style.css"" />" & Environment.NewLine
                If Common.Project.TypeCompiledHelp = "Help3" Then
                    Common.PutPlusMinusImg((m_projectPath & "\"))
                Else
                    Common.PutPlusMinusImg((pathName & "\"))
                End If
            Else
                strPath = "<link rel=""stylesheet"" type=""text/css"" href=""" & strPath & "_css/_style.css"" />" & Environment.NewLine
            End If
            html = html.Replace("varCss", strPath)

            ' convertio <p class=Linki> to <a href=/></a></p>
            If html.IndexOf("<p class=Linki") > 0 Then
                If Common.Project.TypeCompiledHelp <> "ASPX" Then
                    Common.InsertLink(html, pathName)
                End If
            End If
            ' Attribute and empty-tag normalisation by Common helpers, done after all markup
            ' insertions.
            Common.HrefAtribConversion(html)
            Common.ImageAtribConversion(html)
            Common.TableAtrConversion(html)
            Common.AnameAtrConversion(html)
            Common.AtributeConversion(html)
            Common.CloseEmptyTag(html)
            ' replace style
            Dim a() As String
            ' StyleReplacement is a comma list of Old-new pairs. The first pass turns <p
            ' class="Old">…</p> into <new>…</new>, for example Code-pre turns <p
            ' class="code">x</p> into <pre>x</pre>. Its literal Replace uses the lower-cased class
            ' name, so only classes written in lower case change. The second pass renames tags
            ' called Old. Both passes search the text set just before the loops.
            a = EvlevikRetail.Common.Helper.Strings.StringToArray(Common.Project.StyleReplacement, ",", " ")
            FindReplace.TextToParse = html
            If Common.Project.StyleReplacement <> "" Then
                For i = 0 To a.Length - 1
                    Dim b As String() = a(i).ToString.Split("-"c)
                    Dim regex As ArrayList = FindReplace.GetMatchArrayList("<p\sclass=""" & b(0) & """.*?</p>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
                    For i2 = 0 To regex.Count - 1
                        Dim old As String = regex(i2)
                        regex(i2) = regex(i2).ToString.Replace("<p class=""" & b(0).ToLower & """", "<" & b(1).ToLower).Replace("</p>", "</" & b(1).ToLower & ">")
                        html = html.Replace(old, CStr(regex(i2)))
                    Next
                Next
            End If
            If Common.Project.StyleReplacement <> "" Then
                For i = 0 To a.Length - 1
                    Dim b As String() = a(i).ToString.Split("-"c)
                    Dim regex As ArrayList = FindReplace.GetMatchArrayList("<" & b(0) & ".*?</" & b(0) & ">", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
                    For i2 = 0 To regex.Count - 1
                        Dim old As String = regex(i2)
                        regex(i2) = regex(i2).ToString.Replace(b(0).ToLower, b(1).ToLower)
                        html = html.Replace(old, CStr(regex(i2)))
                    Next
                Next
            End If
            ' Branded Help3 pages wrap the body content in an OH_title div.
            If Common.Project.Branding AndAlso Common.Project.TypeCompiledHelp = "Help3" Then
                html = html.Replace("<body>", "<body>" & vbCrLf & "<div class=""OH_title"">").Replace("</body>", "</div>" & vbCrLf & "</body>")
            End If
            ' Written in the encoding chosen for the run. RestoreInFileRelativePath later reads
            ' the page back with the same choice.
            If isDefaultOrUtf8 Then
                EvlevikRetail.Common.IO.FilesAndDir.WriteEncodedFile((pathName & "\" & htmlFileName), html, System.Text.Encoding.Default, False, "")
            Else
                EvlevikRetail.Common.IO.FilesAndDir.WriteEncodedFile((pathName & "\" & htmlFileName), html, System.Text.Encoding.UTF8, False, "")
            End If
            'END PARSE-------------------------------------------------------
            Dim pageId As String = (pathName & "\" & htmlFileName).Replace(m_projectPath & "\", "").GetHashCode.ToString.Replace("-", "")
            Try
                ' The ID is the String.GetHashCode of the page's path below the project folder,
                ' without the sign, so -1234567 and 1234567 give the same ID. nameHash rejects a
                ' repeated ID from such a clash. That page then gets the exception message as its
                ' alias key and no map line. String.GetHashCode is not guaranteed to match between
                ' framework versions or between 32- and 64-bit processes.
                nameHash.Add(pageId, "")
                aliasSection += pageId + "=" + (pathName & "\" & htmlFileName).Replace(m_projectPath & "\", "") & vbCrLf
                mapSection += "#define " + pageId + " " + pageId + vbCrLf
            Catch ex As Exception
                aliasSection += ex.Message + "=" + (pathName & "\" & htmlFileName).Replace(m_projectPath & "\", "") & vbCrLf
            End Try
            ' arrFiles drives the relink pass in Split.
            arrFiles.Add(pathName & "\" & htmlFileName)
            ' Contents line: the full page path, a double quote and the title.
            folderNameTxt += pathName & "\" & htmlFileName & """" & strTitle & Environment.NewLine
            ' For pages that stand for a folder, this adds a folder line of the form
            ' relFolder"title"relFolder\file. pathToDefault is the part of pathName after the
            ' root, for example h1_a\ for C:\proj\h1_a, and empty for the root. If the folder
            ' holds more than one .htm page, a browse line file"? follows.
            If isCreateReference Then
                pathToDefault = IO.Path.GetFileName(pathName)
                pathToDefault = Mid(pathName, Len(m_projectPath) + 2) & "\"
                folderNameTxt += pathToDefault.Trim("\"c) & """" & strTitle & """" & pathToDefault & htmlFileName & Environment.NewLine

                'Add line Browse
                EvlevikRetail.Common.IO.FilesAndDir.GetFilesListRecursion(pathName, arrListFiles, 0, "*.htm*", "")
                If arrListFiles.Count > 1 Then
                    folderNameTxt += htmlFileName & """?" & Environment.NewLine
                End If
            End If
            FindReplace = Nothing


            Return arrInternalRef
        Catch ex As Exception
            Throw New Exception("Error in WriteHtmlPage" & vbCrLf _
                                & "details : " & vbCrLf & _
                                "html = " & html & vbCrLf & _
                                "pathName = " & pathName.ToString & vbCrLf & _
                                "closeTag  = " & closeTag.ToString & vbCrLf & _
                                "isCreateReference  = " & isCreateReference.ToString & _
                                vbCrLf & "suffix  = " & suffix.ToString & vbCrLf & vbCrLf & _
                                FixIt.ErrorDetails(ex) _
        )
        End Try
    End Function
    ''' <summary>
    ''' InsertExpand
    ''' </summary>
    ''' <param name="html"></param>
    ''' <param name="fileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InsertExpand(ByRef html As String, _
                              ByVal fileName As String) As Boolean
        If html Is Nothing OrElse html = "" Then Return False
        Try

            Dim newText As String, i, searchToggle As Integer
            Dim FindReplace As New EvlevikRetail.Common.RegexExp.FindReplace(html)
            ' Both match lists come from the text as it was on entry, because FindReplace is not
            ' updated, so the edits to html do not disturb later searches.
            Dim arrSrc As ArrayList = FindReplace.GetMatchArrayList("<p.class=expandToggle>.*?expandBegin.*?</p>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
            If arrSrc Is Nothing OrElse arrSrc.Count = 0 Then Return False
            searchToggle = arrSrc.Count - 1
            ' The text of each toggle paragraph before <p class=expandBegin> becomes the caption
            ' inside Common.expandToggle, followed by Common.expand. scI becomes sc0, sc1 and so
            ' on, so each inserted block carries its own number.
            For i = 0 To arrSrc.Count - 1
                newText = arrSrc(i).Replace("<p class=expandToggle>", "").Replace("</p>", "")
                Dim newIntChar As Integer = newText.IndexOf("<p class=expandBegin>")
                newText = newText.Substring(0, newIntChar)
                newText = Common.expandToggle & newText & "</a></p>" & Common.expand
                newText = newText.Replace("scI", "sc" & i)
                html = html.Replace(CStr(arrSrc.Item(i)), newText)
            Next
            searchToggle = arrSrc.Count - 1
            arrSrc = FindReplace.GetMatchArrayList("<p\sclass=expandEnd.*?</p>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
            ' Every expandEnd paragraph closes a block with </div>. The counts must match: 3
            ' toggles and 2 ends compare 2 with 1, and the method throws with the file name.
            For i = 0 To arrSrc.Count - 1
                newText = "</div>" & vbCrLf
                html = html.Replace(CStr(arrSrc.Item(i)), newText)
            Next
            If searchToggle <> arrSrc.Count - 1 Then Throw New Exception(Errors.InsertExpand_2 & fileName)

            arrSrc = FindReplace.GetMatchArrayList("<p\sclass=sweepToggle.*?</p>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
            ' The init script goes before the PageEnd marker for ASPX and before </body>
            ' otherwise. Only the first sweepToggle paragraph is replaced, with the Russian or the
            ' English variant chosen by langId.
            If Common.Project.TypeCompiledHelp = "ASPX" Then
                html = html.Replace("<!-- PageEnd -->", Common.scInitScript & "<!-- PageEnd -->")
            Else
                html = html.Replace("</body>", Common.scInitScript & "</body>")
            End If


            If langId = "1049 Russian (Russian Federation)" Then
                If Not (arrSrc Is Nothing) AndAlso arrSrc.Count > 0 Then html = html.Replace(CStr(arrSrc(0)), Common.sweeptoggle)

            Else
                If Not (arrSrc Is Nothing) AndAlso arrSrc.Count > 0 Then html = html.Replace(CStr(arrSrc(0)), Common.sweeptoggleEn)
            End If
            ' True tells WriteHtmlPage to link expand.js and place the plus/minus images.
            Return True
        Catch ex As Exception
            Dim strFName As String = Reflection.MethodBase.GetCurrentMethod().Name
            Throw New Exception(Strings.ErrorIn & strFName & " " & (Strings.TTInsertToggle + vbCrLf + Strings.ErrorDetails) & ("html = " & html.ToString & vbCrLf & FixIt.ErrorDetails(ex)))
        End Try
    End Function
    ''' <summary>
    ''' insert copy it
    ''' </summary>
    ''' <param name="html"></param>
    ''' <param name="relPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CopyIt(ByRef html As String, ByVal relPath As String) As Boolean
        If html Is Nothing OrElse html = "" Then Return False
        Try

            Dim newText As String, i, searchToggle As Integer
            Dim FindReplace As New EvlevikRetail.Common.RegexExp.FindReplace(html)
            ' Each block runs from a CopyItBegin paragraph to a CopyItEnd paragraph whose content
            ' is only a non-breaking space, in one of three written forms.
            Dim arrSrc As ArrayList = FindReplace.GetMatchArrayList("<p.class=CopyItBegin>.*?<p\sclass=CopyItEnd>(<span>&\#160;</span>|&\#160;|&nbsp;)</p>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
            If arrSrc Is Nothing OrElse arrSrc.Count = 0 Then Return False
            searchToggle = arrSrc.Count - 1
            For i = 0 To arrSrc.Count - 1
                ' Within one block, the begin paragraph is cut off and then the end paragraph,
                ' leaving the inner markup src2. src2 replaces CopyIt<BlockReplacement> in
                ' Common.CopyItScript, and the finished script replaces the block in html.
                FindReplace.TextToParse = arrSrc(i)
                FindReplace.TextToParse = FindReplace.Replace2("<p.class=CopyItBegin>.*?(<span>&\#160;</span>|&\#160;|&nbsp;)</p>", "", EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                newText = Common.CopyItScript
                Dim src2 As String = FindReplace.Replace2("<p.class=CopyItEnd>.*?(<span>&\#160;</span>|&\#160;|&nbsp;)</p>", "", EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                ' The _css/ paths in the script and in the image markup are prefixed with relPath
                ' so they resolve from the page's folder.
                newText = newText.Replace("_css/", relPath & "_css/")
                newText = newText.Replace("CopyIt<BlockReplacement>", src2)
                html = html.Replace(CStr(arrSrc.Item(i)), newText)
            Next
            html = html.Replace("<body>", "<body>" & vbCrLf & Common.CopyItImages.Replace("_css/", relPath & "_css/"))
            FindReplace = Nothing
            Return True
        Catch ex As Exception
            Dim strFName As String = Reflection.MethodBase.GetCurrentMethod().Name
            Throw New Exception(Strings.ErrorIn & strFName & " " & (Strings.TTInsertToggle + vbCrLf + Strings.ErrorDetails) & ("html = " & html.ToString & vbCrLf & FixIt.ErrorDetails(ex)))
        End Try
    End Function
    ''' <summary>
    ''' obsolete
    ''' </summary>
    ''' <param name="html"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SlideShow(ByRef html As String) As Boolean
        ' Turns every slide block into a table. Rows with one cell add an image only; rows with
        ' two cells add a caption from the first cell and an image from the second. RowNumber is
        ' set to the row count plus 2. WriteHtmlPage calls SlideShowNice, not this method.
        If html Is Nothing OrElse html = "" Then Return False
        Try
            Dim td As String = "", tr As String = "", img As String, Text As String, cell As String
            Dim cellText As String = ""
            Dim FindReplace As New EvlevikRetail.Common.RegexExp.FindReplace(html)
            ' SlideEnd paragraphs are shortened to their bare opening tag so the block pattern can
            ' end there. An empty result falls back to the original text.
            FindReplace.TextToParse = FindReplace.Replace("<p\sclass=SlideEnd>.*?</p>", "<p class=SlideEnd>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
            If FindReplace.TextToParse = "" Then FindReplace.TextToParse = html
            Dim arrSrc As ArrayList = FindReplace.GetMatchArrayList("<p\sclass=SlideStart>.*?<p\sclass=SlideEnd>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
            If arrSrc Is Nothing OrElse arrSrc.Count = 0 Then Return False
            For i = 0 To arrSrc.Count - 1
                FindReplace.TextToParse = arrSrc(i)


                Dim arrTR As ArrayList = FindReplace.GetMatchArrayList("<tr>.*?</tr>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
                If Not (arrTR Is Nothing) AndAlso arrTR.Count >= 0 Then
                    td = vbCrLf & Common.tableStart.Replace("RowNumber", CStr(arrTR.Count + 2))
                    For Y = 0 To arrTR.Count - 1
                        td = td.Replace("foto_mainXXX", "foto_main" & i)


                        FindReplace.TextToParse = arrTR(Y)
                        Dim arrTD As ArrayList = FindReplace.GetMatchArrayList("<td.*?</td>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
                        If Not (arrTD Is Nothing) AndAlso arrTD.Count >= 0 Then
                            If arrTD.Count = 1 Then
                                FindReplace.TextToParse = arrTD(0)
                                img = FindReplace.GetOneMatch("src=(.*?)>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                                img = img.Replace("src=""", "").Replace(""">", "")
                                td = td.Replace("FirstImg", img)
                                cell = Common.cell
                                cell = cell.Replace("foto_mainXXX", "foto_main" & i)
                                td += cell.Replace("ImgXXX", img).Replace("TextXXX", "").Replace("HeightXXX", "70 ")

                            End If
                            If arrTD.Count = 2 Then
                                FindReplace.TextToParse = arrTD(0)
                                Text = FindReplace.GetOneMatch("<p\s.*?>(.*?)</p>|<p.*?>(.*?)</p>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                                FindReplace.TextToParse = arrTD(1)
                                img = FindReplace.GetOneMatch("src=(.*?)>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                                img = img.Replace("src=""", "").Replace(""">", "")
                                td = td.Replace("FirstImg", img)
                                cell = Common.cell
                                cell = cell.Replace("foto_mainXXX", "foto_main" & i)
                                td += cell.Replace("ImgXXX", img).Replace("HeightXXX", "70")
                                cellText = Common.cellText
                                tr += cellText.Replace("TextXXX", Text)
                            End If
                        End If
                    Next
                    ' Without caption rows, only the closing parts are appended; otherwise the
                    ' collected captions go into a row of their own.
                    If tr = "" Then
                        td += Common.trForTextEnd & Common.tableEnd
                    Else
                        td += Common.trForImageEnd & Common.trForTextStart & tr & _
                        Common.trForTextEnd & Common.tableEnd
                    End If
                    html = html.Replace(CStr(arrSrc.Item(i)), td)
                    td = ""
                    tr = ""
                End If
            Next
            Return True
        Catch ex As Exception
            Dim strFName As String = Reflection.MethodBase.GetCurrentMethod().Name
            Throw New Exception(Strings.ErrorIn & strFName & " " & (Strings.TTInsertToggle + vbCrLf + Strings.ErrorDetails) & ("html = " & html.ToString & vbCrLf & FixIt.ErrorDetails(ex)))
        End Try
    End Function
    ''' <summary>
    ''' </summary>
    ''' <param name="html"></param>
    ''' <param name="cssPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SlideShowNice(ByRef html As String, ByVal cssPath As String, ByVal pathName As String) As Boolean
        If html Is Nothing OrElse html = "" Then Return False
        Try
            Dim img As String = "", Text As String
            Dim arrListPictures As String = "", onePictureNice As String, p As Integer
            Dim FindReplace As New EvlevikRetail.Common.RegexExp.FindReplace(html)
            ' Shortens each SlideEnd paragraph to its opening tag and keeps that version in html,
            ' so the block match replaced later is found verbatim.
            FindReplace.TextToParse = FindReplace.Replace("<p\sclass=SlideEnd>.*?</p>", "<p class=SlideEnd>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
            html = FindReplace.TextToParse
            If FindReplace.TextToParse = "" Then
                FindReplace.TextToParse = html
            End If
            Dim arrSrc As ArrayList = FindReplace.GetMatchArrayList("<p\sclass=SlideStart>.*?<p\sclass=SlideEnd>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
            If arrSrc Is Nothing OrElse arrSrc.Count = 0 Then Return False
            ' Only the first slide block is converted.
            For i = 0 To 0

                FindReplace.TextToParse = arrSrc(i)
                Dim arrTR As ArrayList = FindReplace.GetMatchArrayList("<tr>.*?</tr>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
                If Not (arrTR Is Nothing) AndAlso arrTR.Count >= 0 Then
                    onePictureNice = Common.imgXXXNice
                    ' Rows are read in pairs: an image row, then a caption row. Y += 1 inside the
                    ' For advances the loop variable, so the loop steps by two. An odd row count
                    ' makes arrTR(Y) run past the end, and the method throws.
                    For Y = 0 To arrTR.Count - 1

                        FindReplace.TextToParse = arrTR(Y)
                        img = FindReplace.GetOneMatch("src=(.*?)>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                        img = img.Replace("src=""", "").Replace(""">", "")
                        Dim smallPictureName As String = IO.Path.GetFileNameWithoutExtension(img)
                        Try
                            ' Thumbnails are ThumbHeight high, and their width is ThumbHeight
                            ' times the factor from CalculateAspectRatioAndSetDimensions, rounded
                            ' by CInt. Example: ThumbHeight 80 and a factor of 1.5 give 120. Each
                            ' thumbnail is saved as <name>Small.jpg next to its source image, with
                            ' 75 as the quality argument.
                            p = CInt(Common.Project.ThumbHeight)
                        Catch ex As Exception
                            Throw New Exception("Parameter ThumbHeight is not valid", ex)
                        End Try
                        Dim thumbWidth As String = CInt(p * Images.CalculateAspectRatioAndSetDimensions(Images.LoadImageFile(Common.Project.ProjectPath & "\" & img.Replace("../", "").Replace("/", "\")))).ToString

                        Images.ImageSaveAs(Images.LoadImageFile(Common.Project.ProjectPath & "\" & img.Replace("../", "").Replace("/", "\")), Common.Project.ProjectPath & "\" & IO.Path.GetDirectoryName(img).Replace("/", "\").Replace("..\", "") & "\" & smallPictureName & "Small.jpg", "Jpeg", "75", True, thumbWidth, p.ToString)
                        Y += 1

                        FindReplace.TextToParse = arrTR(Y)
                        Text = FindReplace.GetOneMatch("<p\s.*?>(.*?)</p>|<p.*?>(.*?)</p>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                        FindReplace.TextToParse = Text
                        Text = FindReplace.Replace("<p.*?>", "", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE).Replace("</p>", "")
                        Text = Text.Trim.Replace(vbCr, "").Replace(vbLf, "")
                        ' Each pair fills a fresh copy of Common.imgXXXNice. The placeholders are
                        ' replaced across the whole list, which touches only the new copy, because
                        ' earlier copies no longer contain them.
                        arrListPictures += onePictureNice.Replace("PictureTitle", "")
                        arrListPictures = arrListPictures.Replace("PicturePath", img)
                        arrListPictures = arrListPictures.Replace("PictureDescription", Text)
                        arrListPictures = arrListPictures.Replace("PictureThumbnailsPath", (IO.Path.GetDirectoryName(img) & "\" & smallPictureName & "Small.jpg").Replace("\", "/"))

                    Next
                End If
            Next
            arrListPictures = Common.SLideShowNiceStart & vbCrLf & arrListPictures & vbCrLf & Common.SLideShowNiceEnd


            html = html.Replace(CStr(arrSrc(0)), arrListPictures)
            html = html.Replace("</title>", "</title>" & vbCrLf & Common.SlideShowCssLine)

            If Common.Project.TypeCompiledHelp = "ASPX" Then
                html = html.Replace("<!-- PageEnd -->", Common.SlideShowNiceScript.Replace("CssRelativePath", cssPath) & vbCrLf & "<!-- PageEnd -->")
            Else
                html = html.Replace("</body>", Common.SlideShowNiceScript.Replace("CssRelativePath", cssPath) & vbCrLf & "</body>")
            End If

            If Common.Project.TypeCompiledHelp <> "ASPX" Then
                html = html.Replace("<html>", Common.htmlFistLine & vbCrLf & "<html>")
            End If


            ' The wrapper sizes come from the last image processed. A width of 800 gives a slide
            ' area of 755 and a wrapper of 805, and a ThumbHeight of 80 gives a slider height of
            ' 85.
            Dim imgWidth, imgHeight As Integer
            imgWidth = Images.LoadImageFile(Common.Project.ProjectPath & "\" & img.Replace("../", "").Replace("/", "\")).Image.Width
            imgHeight = Images.LoadImageFile(Common.Project.ProjectPath & "\" & img.Replace("../", "").Replace("/", "\")).Image.Height
            Dim slideareaWidth, wrapperWidth As String
            slideareaWidth = (imgWidth - 45).ToString
            wrapperWidth = (imgWidth + 5).ToString
            ' slideshow.css is written once per folder, so the first slide page in a folder fixes
            ' these sizes for every later page there.
            If Not (IO.File.Exists(pathName & "\slideshow.css")) Then
                Dim cssText As String = EvlevikRetail.Common.IO.FilesAndDir.GetEmbeddedResource(Reflection.Assembly.GetExecutingAssembly().Location, "SlideShow.css", Nothing).ToString()
                cssText = cssText.Replace("CssRelativePath", cssPath).Replace("PictureWidth", imgWidth.ToString)
                cssText = cssText.Replace("wrapperWidth", wrapperWidth).Replace("PictureHeight", imgHeight.ToString)
                cssText = cssText.Replace("slideareaWidth", slideareaWidth)
                cssText = cssText.Replace("sliderHeight", (p + 5).ToString)
                EvlevikRetail.Common.IO.FilesAndDir.WriteFile(pathName & "\slideshow.css", cssText, "")
            End If

            Return True
        Catch ex As Exception
            Dim strFName As String = Reflection.MethodBase.GetCurrentMethod().Name
            Throw New Exception(Strings.ErrorIn & strFName & " " & (Strings.TTInsertToggle + vbCrLf + Strings.ErrorDetails) & ("html = " & html.ToString & vbCrLf & FixIt.ErrorDetails(ex)))
        End Try
    End Function
    ''' <summary>
    ''' </summary>
    ''' <param name="html"></param>
    ''' <param name="relPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InsertExpandImage(ByRef html As String, ByVal relPath As String) As Boolean
        If html Is Nothing OrElse html = "" Then Return False
        Try

            Dim FindReplace As New EvlevikRetail.Common.RegexExp.FindReplace(html)
            Dim arrSrc As ArrayList = FindReplace.GetMatchArrayList("<p.class=ExpandPictureBegin>.*?<p\sclass=ExpandPictureEnd>(<span>&\#160;</span>|&\#160;|&nbsp;)</p>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
            If arrSrc Is Nothing OrElse arrSrc.Count = 0 Then Return False
            Dim Path As String, style As String, name As String
            For i = 0 To arrSrc.Count - 1
                FindReplace.TextToParse = arrSrc(i)
                ' For each block, Path is the greedy text after src=" up to the last "> in the
                ' block, name is the first <a name=…> value, and style is the markup between the
                ' begin paragraph and that anchor.
                Path = FindReplace.GetOneMatch("src="".*"">", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE).Replace("src=""", "").Replace("""" & ">", "")
                name = FindReplace.GetOneMatchByNumber("<a.name=\w*>", EvlevikRetail.Common.RegexExp.FindReplace.numberMatch.FIRST_MATCH, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE).Replace("<a name=", "").Replace(">", "")
                style = FindReplace.GetOneMatch("<p.class=ExpandPictureBegin>.*?<a.name", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)

                FindReplace.TextToParse = style
                style = FindReplace.Replace2("<p.class=ExpandPictureBegin>.*?(<span>&\#160;</span>|&\#160;|&nbsp;)</p>", "", EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                style = style.Replace("<a name", "").Trim
                Dim altImg, srcBig As String
                FindReplace.TextToParse = Path
                ' The large image sits in the source image's folder as <name>Big.jpg. Example:
                ' src="img/pic.png" alt="Chart"> with <a name=Shot> gives Path img/pic.png"
                ' alt="Chart, altImg alt="Chart and srcBig img/ShotBig.jpg, so imgBigPath becomes
                ' img/ShotBig.jpg" alt="Chart.
                altImg = FindReplace.GetOneMatch("alt.*", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE)
                Dim SmallImg As String = name & "Big"
                If altImg = "" Then altImg = "alt="""
                srcBig = IO.Path.GetDirectoryName(Path.Replace(altImg, "").Trim.Trim(""""c)).Replace("\", "/") & "/" & SmallImg & ".jpg"
                FindReplace.TextToParse = arrSrc(i)
                Dim imgPath As String = FindReplace.GetOneMatch("<img.*"">", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE).Replace(">", "/>")
                imgPath = style & imgPath & "</p>"
                html = html.Replace("</head>", vbTab & "<script type=""text/javascript"" src=""" & relPath & "_css/expand.js"" ></script>" & vbCrLf & "</head>")
                ' The placeholders are replaced across the whole page right after each insertion,
                ' so one block's placeholders are resolved before the next block goes in. bigX and
                ' smallX become big0 and small0, then big1 and small1.
                html = html.Replace(CStr(arrSrc.Item(i)), Common.imageExpandDefinition)
                html = html.Replace("imgBigPath", srcBig & """ " & altImg)
                html = html.Replace("PictureStyle", style)
                html = html.Replace("imgPath", imgPath)
                html = html.Replace("bigX", "big" & i.ToString).Replace("smallX", "small" & i.ToString)

            Next
            Return True
        Catch ex As Exception
            Dim strFName As String = Reflection.MethodBase.GetCurrentMethod().Name
            Throw New Exception(Strings.ErrorIn & strFName & " " & (Strings.TTInsertToggle + vbCrLf + Strings.ErrorDetails) & ("html = " & html.ToString & vbCrLf & "relPath = " & relPath.ToString & vbCrLf & FixIt.ErrorDetails(ex)))
        End Try
    End Function
    ''' <summary>
    ''' </summary>
    ''' <param name="sb"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RemoveSpan(ByRef sb As StringBuilder) As String
        ' Unwraps bare <span>…</span> pairs in sb; the returned string is always empty and the
        ' result is the changed builder. Newlines are added before attributed spans only in the
        ' searched copy, so a match that crosses one contains a newline, is not found in sb and
        ' stays as it is. Empty span content becomes a single space.
        If sb Is Nothing Then Return ""
        Try
            Dim spanText As String
            Dim FindReplace As New EvlevikRetail.Common.RegexExp.FindReplace((sb.ToString.Replace("<span ", vbCrLf & "<span ")))
            Dim arrSrc As ArrayList = FindReplace.GetMatchArrayList("<span>(.\w*.|.*?)</span>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
            If arrSrc Is Nothing OrElse arrSrc.Count = 0 Then Return ""
            For i = 0 To arrSrc.Count - 1
                spanText = arrSrc(i).Replace("<span>", "").Replace("</span>", "")
                If spanText = "" Then spanText = " "
                sb = sb.Replace(CStr(arrSrc(i)), spanText)
            Next
            Return ""

        Catch ex As Exception
            Dim strFName As String = Reflection.MethodBase.GetCurrentMethod().Name
            Throw New Exception("Error in " & strFName & vbCrLf & "ErrorDetails : " & vbCrLf & FixIt.ErrorDetails(ex))
        End Try
    End Function
    ''' <summary>
    ''' Find maximum name in CHM Folder
    ''' </summary>
    ''' <param name="isNewBuild">true - Build new list of names (when go to High level header)
    '''  false - get maximum name in CHM Folder</param>
    ''' <returns>System.String - maximum name in CHM Folder</returns>
    ''' <remarks></remarks>
    Public Function GetDescindingName(ByVal isNewBuild As Boolean) As String
        ' Calls GetDescindingNameH2(True) on every call, whatever the argument, so taking a
        ' first-level name also resets the second-, third- and fourth-level counters through the
        ' cascade.
        GetDescindingNameH2(True)
        Try
            ' Static locals keep their values between calls on the same instance. After a reset,
            ' calls 1 to 26 return a to z. Call 27 appends z to the prefix and restarts, returning
            ' za, then zb to zz, then zza. Each name sorts after the one before it.
            Static i As Integer, name As String

            If isNewBuild Then
                i = 0
                name = ""
                Return ""
            Else
                i += 1
                If i < 27 Then Return name & ChrW(96 + i)
                If i = 27 Then
                    name += "z"
                    i = 1
                End If
                Return name & "a"
            End If

        Catch ex As Exception
            Throw New Exception("Error in в WordDocToHtml.GetDescindingName" & vbCrLf _
            & "details : " & vbCrLf _
            & "isNewBuild = " & isNewBuild.ToString & vbCrLf & vbCrLf _
            & FixIt.ErrorDetails(ex))
        End Try
    End Function
    'Next Folder Name
    Public Function GetDescindingNameH2(ByVal isNewBuild As Boolean) As String
        ' Same counter scheme as GetDescindingName, for second-level folders. Each call resets the
        ' third- and fourth-level counters.
        GetDescindingNameH3(True)
        Try
            Static i As Integer, name As String

            If isNewBuild Then
                i = 0
                name = ""
                Return ""
            Else
                i += 1
                If i < 27 Then Return name & ChrW(96 + i)
                If i = 27 Then
                    name += "z"
                    i = 1
                End If
                Return name & "a"
            End If

        Catch ex As Exception
            Throw New Exception("Error in в WordDocToHtml.GetDescindingName" & vbCrLf _
            & "details : " & vbCrLf _
            & "isNewBuild = " & isNewBuild.ToString & vbCrLf & vbCrLf _
            & FixIt.ErrorDetails(ex))
        End Try
    End Function
    Public Function GetDescindingNameH3(ByVal isNewBuild As Boolean) As String
        ' Third-level counter. Each call resets the fourth-level counter.
        GetDescindingNameH4(True)
        Try
            Static i As Integer, name As String

            If isNewBuild Then
                i = 0
                name = ""
                Return ""
            Else
                i += 1
                If i < 27 Then Return name & ChrW(96 + i)
                If i = 27 Then
                    name += "z"
                    i = 1
                End If
                Return name & "a"
            End If

        Catch ex As Exception
            Throw New Exception("Error in в WordDocToHtml.GetDescindingName" & vbCrLf _
            & "details : " & vbCrLf _
            & "isNewBuild = " & isNewBuild.ToString & vbCrLf & vbCrLf _
            & FixIt.ErrorDetails(ex))
        End Try
    End Function
    ''' <summary>
    ''' Next Folder Name
    ''' </summary>
    ''' <param name="isNewBuild"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDescindingNameH4(ByVal isNewBuild As Boolean) As String

        ' Fourth-level counter. It resets no other counter.
        Try
            Static i As Integer, name As String

            If isNewBuild Then
                i = 0
                name = ""
                Return ""
            Else
                i += 1
                If i < 27 Then Return name & ChrW(96 + i)
                If i = 27 Then
                    name += "z"
                    i = 1
                End If
                Return name & "a"
            End If

        Catch ex As Exception
            Throw New Exception("Error in в WordDocToHtml.GetDescindingName" & vbCrLf _
            & "details : " & vbCrLf _
            & "isNewBuild = " & isNewBuild.ToString & vbCrLf & vbCrLf _
            & FixIt.ErrorDetails(ex))
        End Try
    End Function
    ''' <summary>
    ''' Next Folder Name
    ''' </summary>
    ''' <param name="isNewBuild"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDescindingNameH59(ByVal isNewBuild As Boolean) As String

        ' One shared sequence for the fifth to ninth levels. Only the first- to fourth-level
        ' branches of ParseParagraph reset it, never the cascade.
        Try
            Static i As Integer, name As String

            If isNewBuild Then
                i = 0
                name = ""
                Return ""
            Else
                i += 1
                If i < 27 Then Return name & ChrW(96 + i)
                If i = 27 Then
                    name += "z"
                    i = 1
                End If
                Return name & "a"
            End If

        Catch ex As Exception
            Throw New Exception("Error in в WordDocToHtml.GetDescindingName" & vbCrLf _
            & "details : " & vbCrLf _
            & "isNewBuild = " & isNewBuild.ToString & vbCrLf & vbCrLf _
            & FixIt.ErrorDetails(ex))
        End Try
    End Function
    ''' <summary>
    ''' </summary>
    ''' <param name="isNewBuild"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDescindingNameFromNumber(ByVal isNewBuild As Boolean) As String
        ' Page number counter. Every call first adds one; True then sets it to 0 and returns "0",
        ' so the following False calls return "1", "2" and so on. The Catch path returns i + 1 as
        ' text.
        Static i As Integer
        Try
            i += 1
            If Not isNewBuild Then Return i.ToString
            i = 0
            Return i.ToString

        Catch ex As Exception
            Return (i + 1).ToString
        End Try
    End Function
    ''' <summary>
    ''' </summary>
    ''' <param name="html"></param>
    ''' <param name="fileName"></param>
    ''' <param name="arrInternalName"></param>
    ''' <returns>Array Internal Names</returns>
    ''' <remarks></remarks>
    Protected Overridable Function GetArrayInternalNames(ByRef html As String, ByVal fileName As String, _
    ByVal arrInternalName As ArrayList) As ArrayList
        Dim FindReplace As New EvlevikRetail.Common.RegexExp.FindReplace(html)
        Try
            ' Each <a name=…> tag adds an entry name"file"#name to the caller's list, and that
            ' same list is returned. Example: <a name=_Toc1> in C:\proj\h1_a\p1_x.htm gives
            ' _Toc1"C:\proj\h1_a\p1_x.htm"#_Toc1.
            Dim arrListInternalName As ArrayList = FindReplace.GetMatchArrayList("<a\sname=.*?>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
            For i = 0 To arrListInternalName.Count - 1
                arrListInternalName(i) = arrListInternalName(i).ToString.Replace("<a name=", "")
                arrListInternalName(i) = arrListInternalName(i).ToString.Replace(">", "")
                arrInternalName.Add(arrListInternalName(i).ToString + """" & fileName + """" + "#" + arrListInternalName(i).ToString)
            Next i
            Return arrInternalName
        Catch ex As Exception
            Throw New Exception("Error in WordHtml2Htmls.GetArrayInternalNames" & "details : " & vbCrLf & _
            "html = " & html.ToString & vbCrLf & _
            "fileName = " & fileName.ToString & vbCrLf & _
            vbCrLf & _
            FixIt.ErrorDetails(ex))
        Finally
            FindReplace = Nothing
        End Try
    End Function
    ''' <summary>
    ''' </summary>
    ''' <param name="htmlPage"></param>
    ''' <param name="regexFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ClearMShtml(ByVal htmlPage As String, ByVal regexFileName As String) As String
        ' Returns the page unchanged when it is empty or the regex file is missing. Otherwise each
        ' line of the file goes to RegexReplacement together with "#", and RegexReplacement
        ' decides how a line is read.
        If htmlPage Is Nothing OrElse regexFileName Is Nothing OrElse htmlPage = "" OrElse Not (IO.File.Exists(regexFileName)) Then
            Return htmlPage
        Else
            Try
                Dim arr As String() = EvlevikRetail.Common.IO.FilesAndDir.FileToArray(regexFileName, vbCrLf)
                Return EvlevikRetail.Common.RegexExp.FindReplace.RegexReplacement(htmlPage, arr, "#")
            Catch ex As Exception
                Throw New Exception("Error in ClearMShtml " & vbCrLf & "details: " & vbCrLf & "htmlPage( HTML page )  " & vbCrLf & _
                                    "regexFileName( filePath regex File ) = " & regexFileName.ToString & vbCrLf & _
                                    FixIt.ErrorDetails(ex))
            End Try
        End If
    End Function

    ''' <summary>
    ''' Correction path to external files
    ''' </summary>
    ''' <param name="html">Html file</param>
    ''' <param name="htmlFile">High Html File</param>
    ''' <param name="projectPath">Project Root Path</param>
    ''' <returns>Corrected text</returns>
    ''' <remarks></remarks>
    Public Function CorrectPathToExternalFiles(ByVal html As String, ByVal htmlFile As String, ByVal projectPath As String) As String

        Dim FindReplace As New EvlevikRetail.Common.RegexExp.FindReplace(html)
        Try
            Dim i As Integer, newTag As String
            ' regexExternalRef rejects a first character of #, | or [ and links starting with
            ' http:, https:, ftp: or file:. So in-page anchors, web and file links and bracketed
            ' tokens are not prefixed. chm::/ and mailto: links are skipped too. The rest get the
            ' path from the page back to the root.
            Dim searchToggle As ArrayList = FindReplace.GetMatchArrayList("<a\shref=""" & regexExternalRef, False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
            ' The prefix is the same for every link on the page, because htmlFile is fixed. When a
            ' link appears twice, the first Replace rewrites both copies; the second search no
            ' longer finds the unprefixed text, so no link is prefixed twice.
            For i = 0 To searchToggle.Count - 1
                If searchToggle.Item(i).ToString.IndexOf("chm::/") = -1 AndAlso searchToggle.Item(i).ToString.IndexOf("mailto:") = -1 Then

                    newTag = searchToggle.Item(i).ToString.Replace("a href=""", "a href=""" & EvlevikRetail.Common.IO.FilesAndDir.GetRelativePathFromCurrentFile(htmlFile, projectPath & "\", projectPath))
                    html = html.Replace(searchToggle.Item(i).ToString, newTag)
                End If
            Next
            Return html
        Catch ex As Exception
            Throw New Exception("Error in WordHtml2Htmls.CorrectPathToExternalFiles" & "details : " & vbCrLf & _
                "html = " & html.ToString & vbCrLf & _
                "htmlFile = " & htmlFile.ToString & vbCrLf & _
                "projectPath = " & projectPath.ToString & _
                vbCrLf & _
                FixIt.ErrorDetails(ex))
        Finally
            FindReplace = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Delete tag letter-spacing to spash!
    ''' </summary>
    ''' <param name="html"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReplaceInLetterSpacing(ByRef html As String) As Boolean
        If html Is Nothing OrElse html = "" Then Return False
        Try

            Dim newText As String = "", i As Integer
            ' The newlines before each <span exist only in the searched copy, so the lazy pattern
            ' stops at span boundaries. The pattern's ..?1pt accepts both .1pt and -.1pt.
            Dim FindReplace As New EvlevikRetail.Common.RegexExp.FindReplace(html.Replace("<span", vbCrLf & "<span"))
            Dim arr As ArrayList = FindReplace.GetMatchArrayList("<span\sstyle=.letter-spacing:..?1pt.*?>.*?</span>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
            If arr Is Nothing OrElse arr.Count = 0 Then Return False
            For i = 0 To arr.Count - 1
                FindReplace.TextToParse = arr(i)
                ' The text inside the span is passed to Common.GetLink, and the result replaces
                ' that text within the span before the span is swapped into html. Empty
                ' letter-spacing spans are removed afterwards.
                newText = FindReplace.GetOneMatch(">.*?</span>", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE).Replace("</span>", "").Replace(">", "")
                FindReplace.TextToParse = html
                newText = arr.Item(i).Replace(newText, Common.GetLink(newText, Nothing, ""))
                html = html.Replace(CStr(arr.Item(i)), newText)

            Next
            html = html.Replace("<span style='letter-spacing:-.1pt'></span>", "")
            html = html.Replace("<span style='letter-spacing:.1pt'></span>", "")
            Return True

        Catch ex As Exception
            Dim strFName As String = Reflection.MethodBase.GetCurrentMethod().Name
            Throw New Exception(Strings.ErrorIn & strFName & " " & (vbCrLf + Strings.ErrorDetails) & ("html = " & html.ToString & vbCrLf & FixIt.ErrorDetails(ex)))
        End Try
    End Function

    Public Shared Sub AddExtGraphics(ByRef html As String, ByVal rootPath As String, ByVal localPath As String)
        ' Shared; it does nothing unless all three strings are non-empty.
        If Not (html Is Nothing) AndAlso Not (rootPath Is Nothing) AndAlso Not (localPath Is Nothing) AndAlso html <> "" AndAlso rootPath <> "" AndAlso localPath <> "" Then

            Dim FindReplace As New EvlevikRetail.Common.RegexExp.FindReplace, i As Integer
            ' localPath becomes the folder without its drive root, with forward slashes and a
            ' trailing slash: C:\Docs\Book gives namePart C:\ and beforeCorrect Docs/Book/.
            Dim namePart As String = IO.Path.GetPathRoot(localPath)
            localPath = localPath.Replace(namePart, "").Trim("\"c).Replace("\", "/") & "/"
            Dim beforeCorrect As String = localPath, correctFileName As String = ""
            Try
                FindReplace.TextToParse = html
                Dim arrListFiles As ArrayList = FindReplace.GetMatchArrayList("src="".*?""", False, EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.RIGHT_TO_LEFT + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.IGNORE_CASE + EvlevikRetail.Common.RegexExp.FindReplace.regexExpOptions.SINGLE_LINE, False)
                ' Each src value is stripped to its path, and the beforeCorrect prefix is removed
                ' ignoring case. Only paths with exactly one slash left are handled. For
                ' pic_files/image001.png, C:\pic_files\image001.png is tried first, then
                ' C:\Docs\Book\pic_files\image001.png. When the second is found, it is copied to
                ' rootPath\pic_files\image001.png and every Docs/Book/ is removed from html.
                For i = 0 To arrListFiles.Count - 1
                    arrListFiles.Item(i) = arrListFiles.Item(i).Replace(">", "").Replace("src=", "").Replace(""""c, "")
                    localPath = Replace(arrListFiles.Item(i).ToString, beforeCorrect, "", , , CompareMethod.Text)
                    If EvlevikRetail.Common.Helper.Strings.CountSubstringInString(localPath, "/") = 1 Then
                        correctFileName = namePart.Trim("\"c) & "\" & CStr(arrListFiles.Item(i)).Replace("/", "\")
                        If Not IO.File.Exists(correctFileName) Then
                            correctFileName = namePart.Trim("\"c) & "\" & (beforeCorrect & arrListFiles.Item(i)).Replace("/", "\")
                            If IO.File.Exists(correctFileName) Then
                                arrListFiles(i) = correctFileName
                                localPath = IO.Path.GetFileName(IO.Path.GetDirectoryName(arrListFiles(i)))
                                localPath = rootPath.Trim("\"c) & "\" & localPath.Trim("\"c) & "\" & IO.Path.GetFileName(arrListFiles(i))
                                EvlevikRetail.Common.IO.FilesAndDir.CopyFile(arrListFiles(i), localPath, False)
                                html = Replace(html, beforeCorrect.Replace("\", "/"), "", , , CompareMethod.Text)
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
                Dim strFName As String = Reflection.MethodBase.GetCurrentMethod().Name
                Throw New Exception("Error in " & strFName & " " & vbCrLf & "ErrorDetails: " & vbCrLf & _
            "html = " & html.ToString & vbCrLf & _
            "rootPath = " & rootPath.ToString & vbCrLf & _
            "localPath = " & localPath.ToString & vbCrLf & _
                FixIt.ErrorDetails(ex))
            Finally
                FindReplace = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Drops closing &lt;/div&gt; lines that have no earlier unpaired &lt;div. Each &lt;/div&gt;
    ''' pairs with the nearest earlier line still holding &lt;div, and paired lines are blanked in a
    ''' working array only, so they cannot pair again. The output is rebuilt from the unchanged text
    ''' with just the unpaired closers removed. Example: &lt;div class=x&gt;, text, &lt;/div&gt;,
    ''' &lt;/div&gt; keeps the first three lines. WriteHtmlPage strips the added newlines
    ''' afterwards.
    ''' </summary>
    Public Sub DeleteDiv(ByRef html As String)
        html = html.Replace("</div>", vbCrLf & "</div>" & vbCrLf)
        html = html.Replace("<div", vbCrLf & "<div")
        Dim arr() As String = EvlevikRetail.Common.Helper.Strings.StringToArray(html, vbCrLf, "")
        Dim List As New ArrayList, i As Integer, y As Integer, j As Integer
        For i = 0 To arr.Length - 1
            If arr(i).IndexOf("</div>") >= 0 Then
                y = i
                While y >= 0
                    If arr(y).LastIndexOf("<div") >= 0 Then
                        For j = y To i
                            arr(j) = ""
                        Next
                        Exit While
                    End If
                    y -= 1
                End While
                If y = -1 Then
                    List.Add(i)
                    arr(i) = ""
                End If
            End If
        Next
        arr = EvlevikRetail.Common.Helper.Strings.StringToArray(html, vbCrLf, "")
        For i = 0 To List.Count - 1
            arr(CInt(List(i))) = vbCrLf
        Next
        html = ""
        For i = 0 To arr.Length - 1
            html += CStr(arr.GetValue(i)) & vbCrLf
        Next
        html = html.Replace(vbCrLf & vbCrLf, vbCrLf)
    End Sub
End Class
