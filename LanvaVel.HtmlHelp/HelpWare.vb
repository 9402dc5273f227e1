' Holds the templates and per-instance state for generating help project files: HTML Help contents
' and index, a sitemap XML, and Help 2 collection and file-list headers with |placeholder| tokens.
' The full constructor resolves the default topic and home page against files that exist in the
' project folder. It then derives the output file paths from the folder and project name and
' resets the shared files list and replacement table. Option Compare Text makes every = and <>
' string comparison here case-insensitive.
Option Compare Text

Imports System.IO

Partial Public Class HelpWare

    Public Shared Event RecursionProcessed2 As RecursionProcessed2EventHandler
    Public Shared Event RecursionProcessed1 As RecursionProcessed1EventHandler

    Private m_projectName As String
    Private m_langId As String
    Private m_filesFilter As String
    Private m_defaultTopic As String
    Private m_homePage As String
    Private m_title As String
    Private m_startPages As String
    Private bookType As Boolean = False
    Private bookTypeHtml As Boolean = False


    ''' <summary>
    ''' Contents entry template: |FolderName| is the token to fill, and the Local value is always
    ''' empty because an empty string is concatenated between the quotes.
    ''' </summary>
    Dim node As String = vbTab + "<LI> <OBJECT type=""text/sitemap"">" + System.Environment.NewLine + vbTab + "<param name=""Name"" value=""|FolderName|"">" + System.Environment.NewLine + vbTab + "<param name=""Local"" value=""" + "" + """>" + System.Environment.NewLine + vbTab + "</OBJECT>" + System.Environment.NewLine

    ''' <summary>
    ''' Unlike hhkHeader, this header does not open a &lt;UL&gt; list.
    ''' </summary>
    Dim hhcHeader As String = "<HTML>" + System.Environment.NewLine + _
                              "<HEAD><meta name=""GENERATOR"" content=""1CH""></HEAD>" + System.Environment.NewLine + _
                              "<BODY>" + System.Environment.NewLine + _
                              "<OBJECT type=""text/site properties""><param name=""Window Styles"" value=""0x225""></OBJECT>" + System.Environment.NewLine
    Dim hhkHeader As String = "<HTML>" + System.Environment.NewLine + _
                     " <HEAD><META name=""GENERATOR"" content=""1CH""><!-- Sitemap 1.0 --></HEAD>" + System.Environment.NewLine + _
                    "<BODY>" + System.Environment.NewLine + _
                    " <OBJECT type=""text/site properties""></OBJECT>" + System.Environment.NewLine + "<UL>" + System.Environment.NewLine

    Dim hhcFile As String
    Dim hhpFile As String
    Dim hhkFile As String
    Dim aspxTreeFile As String
    Dim contentsFile As String
    ''' <summary>
    ''' The lazy group captures up to the first closing tag. Without RegexOptions.Singleline, '.'
    ''' skips line breaks, so a title split across lines does not match.
    ''' </summary>
    Dim regexTitle As String = "<title>(.*?)</title>"
    ''' <summary>
    ''' Matches "&lt;a" followed by whitespace or CRLF, then name= with or without a quote, then a
    ''' name starting with TT, up to the first '&gt;'.
    ''' </summary>
    Dim regexAname As String = "<a(\s|\r\n)name=(|"")TT.*?>" 'constant part of the string
    Dim anameBookmark As New Hashtable()
    Dim arrBooksPages As New ArrayList()

    Dim iFiles As Integer = 0
    Dim iFolders As Integer = 0

    Dim siteMapHeader As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" + System.Environment.NewLine + "<urlset xmlns=""http://www.sitemaps.org/schemas/sitemap/0.9"">"
    ''' <summary>
    ''' The literal "http" and "date" in loc and lastmod are the text to replace for each URL.
    ''' </summary>
    Dim siteMapSection As String = "   <url>" + System.Environment.NewLine + "      <loc>http</loc>" + System.Environment.NewLine + "      <lastmod>date</lastmod>" + System.Environment.NewLine + "      <changefreq>monthly</changefreq>" + System.Environment.NewLine + "   </url>"
    Dim siteMapfooter As String = vbCrLf + "</urlset>"

    Private Strings As Object = New StringsEn()
    Private Errors As Object = New ErrorsEn()

    Private _backgroundWorker1 As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Shared, so one error message is visible to every instance.
    ''' </summary>
    Public Shared errMessage As String = ""
    ''' <summary>
    ''' Tokens between bars (|Title|, |hxs|, |HxF|, |hxt|, |hxk|, |DefaultTOC| and others) are the
    ''' spots to replace before writing.
    ''' </summary>
    Dim hxcHeader As String = "<?xml version=""1.0""?>" & vbCrLf & "<!DOCTYPE HelpCollection SYSTEM ""ms-help://Hx/Resources/HelpCollection.DTD"">" & vbCrLf & "<HelpCollection" & vbCrLf & "  DTDVersion=""1.0""" & vbCrLf & "  Id=""|Collection ID|""" & vbCrLf & "  FileVersion=""1.0.0.0""" & vbCrLf & "  LangId=""|LangId|""" & vbCrLf & "  Charset=""204""" & vbCrLf & "  Title=""|Title|""" & vbCrLf & "  Copyright=""Copyright"">" & vbCrLf & vbCrLf & "  <CompilerOptions CompileResult=""Hxs"" OutputFile=""|hxs|"">" & vbCrLf & "    <IncludeFile File=""|HxF|""/>" & vbCrLf & "  </CompilerOptions>" & vbCrLf & vbCrLf & "  <TOCDef File=""|hxt|""/>" & vbCrLf & vbCrLf & "  <KeywordIndexDef File=""|hxk|""/>" & vbCrLf & vbCrLf & "  <ItemMoniker Name=""!DefaultFullTextSearch"" ProgId=""HxDs.HxFullTextSearch"" InitData=""FTS""/>" & System.Environment.NewLine + "  <ItemMoniker Name=""!DefaultTOC"" ProgId=""HxDs.HxHierarchy"" InitData=""|DefaultTOC|""/>" & vbCrLf & "  <ItemMoniker Name=""!DefaultKeywordIndex"" ProgId=""HxDs.HxIndex"" InitData=""K""/>" & vbCrLf & vbCrLf & "</HelpCollection>"
    ''' <summary>
    ''' Opens HelpFileList without closing it, so entries and the closing tag must be appended.
    ''' </summary>
    Dim hxfHeader As String = "<?xml version=""1.0"" encoding=""windows-1251""?>" & vbCrLf & "<!DOCTYPE HelpFileList SYSTEM ""MS-Help://Hx/Resources/HelpFileList.DTD"">" & vbCrLf & "<HelpFileList DTDVersion = ""1.0"">" & vbCrLf

    Public Sub New()
    End Sub

    Public Shared currentPath As String


    ''' <summary>
    ''' Initializes a new instance of the <see cref="HelpWare"  /> class. Sets properties required
    ''' </summary>
    ''' <param name="filter">Files filter</param>
    Public Sub New(filter As String)
        ' Only the filter is set; paths, topics and lists keep their defaults.
        m_filesFilter = filter
    End Sub

    Public Sub New(projectPath As String, projectName As String, defaultTopic As String, homePage As String, title As String, langId As String, filter As String, startPages As String, Properties As OneClickHelp.Configuration.PropertyGrid)
        ' The normalized path is the base for every existence check and output path below.
        m_projectPath = GetHtmlSafeFolderName(projectPath)

        m_projectName = projectName

        ' Fallback order is argument, then Properties.defaultPage. With an empty argument and
        ' defaultPage "index.htm", the topic becomes "index.htm".
        If (defaultTopic Is Nothing OrElse defaultTopic = "") Then
            m_defaultTopic = Properties.defaultPage
            If (m_defaultTopic Is Nothing OrElse m_defaultTopic = "") Then
                m_defaultTopic = ""
            End If
        Else
            m_defaultTopic = defaultTopic
        End If
        ' A missing file clears the topic. With an empty topic the path names the folder itself,
        ' and File.Exists is false for directories, so the value stays empty.
        If (Not File.Exists(m_projectPath + "\" + m_defaultTopic)) Then
            m_defaultTopic = ""
        End If

        ' Falls back to the default topic, which must already be validated, so this block must
        ' follow the one above.
        If (homePage Is Nothing OrElse homePage = "") Then
            m_homePage = Properties.homePage
            If (m_homePage Is Nothing OrElse m_homePage = "") Then
                m_homePage = m_defaultTopic
            End If
        Else
            m_homePage = homePage
        End If
        ' Same rule: a home page that is not a file in the project folder is cleared.
        If (Not File.Exists(m_projectPath + "\" + m_homePage)) Then
            m_homePage = ""
        End If

        m_title = title
        m_langId = langId
        m_filesFilter = filter
        m_startPages = startPages

        '1.Create the  hhc and hhp files names 
        hhcFile = m_projectPath & "\" & m_projectName & ".hhc"
        ' For a project folder C:\Docs and name Manual, this gives C:\Docs\Manual.hhp.
        hhpFile = m_projectPath & "\" & m_projectName & ".hhp"
        hhkFile = m_projectPath & "\" & m_projectName & ".hhk"
        contentsFile = m_projectPath & "\_contents.html"

        If (hhpFilesSection Is Nothing) Then
            hhpFilesSection = New ArrayList()
        End If

        ' Every construction starts with a new empty list, so the count printed next is 0.
        hhpFilesSection = New ArrayList()
        Console.WriteLine("hhpFilesSection= " & hhpFilesSection.Count)

        ' Gives a fresh 2-by-1 table (indices 0..1, 0..0) with no earlier contents.
        ReDim replacementsList(1, 0)


        Project = Properties

        Console.WriteLine("ChmNew appConfigFile = " + EvlevikRetail.Common.Logger.Wrapper.appConfigFile)
    End Sub

End Class
