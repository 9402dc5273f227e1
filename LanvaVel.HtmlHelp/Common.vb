Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions
Imports EvlevikRetail.Common.IO

''' <summary>
''' State shared by HelpWare, WordHtmlToHtmls and Collection during one build, the templates of the
''' pages and scripts they write, and the helpers they share.
''' </summary>
Public Module Common

    Public Enum EventType
        ThreadStart
        File
        Folder
        EventOk
    End Enum

#Region "Shared state"

    ''' <summary>The settings of the project being built; cleared when a build ends.</summary>
    Public Project As OneClickHelp.Configuration.PropertyGrid
    Public m_projectPath As String
    ''' <summary>Entries of the [FILES] section of the hhp file, relative to the project folder.</summary>
    Public hhpFilesSection As New ArrayList
    ''' <summary>Row 0 holds a text to find in links, row 1 its replacement, one pair per column.</summary>
    Public replacementsList(1, 0) As String
    ''' <summary>The hhp file while it is built.</summary>
    Public hhpHeader As String = ""
    ''' <summary>Names from _FolderName.txt: key (path, file or name) to name"url.</summary>
    Public hashNames As Hashtable
    Public namesFile As Object
    ''' <summary>The settings file that names the programs hhc.exe, hxconv.exe and hxcomp.exe.</summary>
    Public ConfigFile As String = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
    ''' <summary>The code FileToString gets for pages saved by a word processor: "" detects their encoding.</summary>
    Public errorString As String = ""

#End Region

#Region "Templates"

    Public hhpHeaderFile As String = "[OPTIONS]" & vbCrLf &
        "Auto Index=Yes" & vbCrLf &
        "Compatibility=1.1 or later" & vbCrLf &
        "Compiled file=|CompiledFile|.chm" & vbCrLf &
        "Contents file=|Contents|" & vbCrLf &
        "Default Window=Main" & vbCrLf &
        "Default topic=|DefaultTopic|" & vbCrLf &
        "Display compile progress=No" & vbCrLf &
        "Full-text search=Yes" & vbCrLf &
        "Index file=|CompiledFile|.hhk" & vbCrLf &
        "Language=|LangId|" & vbCrLf &
        "Title=|Title|" & vbCrLf & vbCrLf &
        "[WINDOWS]" & vbCrLf &
        "Main=""|Title|"",""|Contents|"",""|CompiledFile|.hhk"",""|DefaultTopic|"",""|DefaultTopic|"",Jump1Url,Jump1Text,Jump2Url,Jump2Text,0x63520,,0x|Jump1Jump2|hhpMainLineEnd" & vbCrLf & vbCrLf &
        "[FILES]" & vbCrLf

    Public contentsHeader As String = "<html><head><link rel=""stylesheet"" href=""_css/_tree.css"" type=""text/css""></head><body>" & vbCrLf
    Public webPage As String = "<div class=""page""><a href=""|ListUrl|"" target=""main"">|ListName|</a></div>" & vbCrLf
    Public webBook As String = "<div class=""book""><a href=""|NodeUrl|"" target=""main"">|NodeName|</a><div class=""nodes"">" & vbCrLf

    Public MasterPageEn As String = "<%@ Master Language=""C#"" AutoEventWireup=""true"" CodeFile=""MasterPage.master.cs"" Inherits=""MasterPage"" %>" & vbCrLf &
        "<html><head runat=""server""><title>TreeRootTree</title><link rel=""stylesheet"" href=""_css/_WebStyle.css"" type=""text/css"" /></head>" & vbCrLf &
        "<body><form id=""form1"" runat=""server"">" & vbCrLf &
        "<asp:SiteMapDataSource ID=""SiteMapDataSource1"" runat=""server"" />" & vbCrLf &
        "<div class=""tree""><h3>TreeRootTree</h3><asp:TreeView ID=""TreeView1"" runat=""server"" DataSourceID=""SiteMapDataSource1"" /></div>" & vbCrLf &
        "<div class=""page""><asp:ContentPlaceHolder ID=""ContentPlaceHolder1"" runat=""server"" /></div>" & vbCrLf &
        "</form></body></html>"
    Public MasterPageRu As String = MasterPageEn.Replace("<html>", "<html lang=""ru"">")

    Public headerReg As String = "<div\s+style='mso-element:header'\s+id=""?h\d""?>.*?</div>"
    Public footerReg As String = "<div\s+style='mso-element:footer'\s+id=""?f\d""?>.*?</div>"
    Public commentsReg As String = "<!--\[if gte vml 1\]>.*?<!\[endif\]-->"
    Public pictureReg As String = "<v:imagedata\s+src="".*?"""

    Public expandToggle As String = "<p class=""expandToggle""><a href=""javascript:void(0)"" onclick=""expandcontent(this, 'scI')""><img src=""plus.gif"" alt="""" /> "
    Public expand As String = "<div id=""scI"" class=""switchcontent"" style=""display:none"">"
    Public scInitScript As String = "<script type=""text/javascript"">expandInit();</script>" & vbCrLf
    Public sweeptoggle As String = "<p class=""sweepToggle""><a href=""javascript:sweeptoggle('expand')"">Развернуть все</a> | <a href=""javascript:sweeptoggle('contract')"">Свернуть все</a></p>"
    Public sweeptoggleEn As String = "<p class=""sweepToggle""><a href=""javascript:sweeptoggle('expand')"">Expand all</a> | <a href=""javascript:sweeptoggle('contract')"">Collapse all</a></p>"

    Public CopyItScript As String = "<div class=""CopyIt""><img src=""_css/copy.gif"" alt=""Copy"" onclick=""copyIt(this)"" /><div class=""CopyItText"">CopyIt<BlockReplacement></div></div>"
    Public CopyItImages As String = "<img src=""_css/copyOn.png"" alt="""" style=""display:none"" />"

    Public tableStart As String = "<table class=""slides""><tr><td rowspan=""RowNumber""><img id=""foto_mainXXX"" src=""FirstImg"" alt="""" /></td></tr>" & vbCrLf
    Public cell As String = "<tr><td><img src=""ImgXXX"" height=""HeightXXX"" alt=""TextXXX"" onclick=""document.getElementById('foto_mainXXX').src=this.src"" /></td></tr>" & vbCrLf
    Public cellText As String = "<td>TextXXX</td>"
    Public trForImageEnd As String = "</tr>" & vbCrLf
    Public trForTextStart As String = "<tr>"
    Public trForTextEnd As String = "</tr>" & vbCrLf
    Public tableEnd As String = "</table>" & vbCrLf

    Public imgXXXNice As String = "<li><a href=""PicturePath"" title=""PictureTitle""><img src=""PictureThumbnailsPath"" alt=""PictureDescription"" /></a></li>" & vbCrLf
    Public SLideShowNiceStart As String = "<div class=""slideshow""><ul class=""slides"">"
    Public SLideShowNiceEnd As String = "</ul></div>"
    Public SlideShowCssLine As String = "<link rel=""stylesheet"" type=""text/css"" href=""slideshow.css"" />"
    Public SlideShowNiceScript As String = "<script type=""text/javascript"" src=""CssRelativePath_css/slideshow.js""></script>"
    Public htmlFistLine As String = "<!DOCTYPE html>"
    Public imageExpandDefinition As String = "<div class=""expandImage"">PictureStyle" &
        "<a href=""javascript:void(0)"" onclick=""expandImage('smallX', 'bigX')""><span id=""smallX"">imgPath</span></a>" &
        "<a href=""javascript:void(0)"" onclick=""expandImage('bigX', 'smallX')""><img id=""bigX"" style=""display:none"" src=""imgBigPath"" /></a></div>"

#End Region

#Region "Language"

    ''' <summary>
    ''' The texts and errors in the language of the project (Russian for LangId 1049, otherwise
    ''' English): strings receives the texts, lang the language code ("ru" or "en") when it was
    ''' empty, and the errors come back.
    ''' </summary>
    Public Function GetLanguage(ByRef strings As Object, ByRef lang As String) As Object
        Try
            If lang Is Nothing OrElse lang = "" Then
                If Project IsNot Nothing AndAlso Project.LangId <> "" Then
                    lang = If(Project.LangId.StartsWith("1049"), "ru", "en")
                Else
                    lang = Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName
                End If
            End If
            If lang.StartsWith("ru") Then
                strings = New Strings()
                Return New Errors()
            End If
            strings = New StringsEn()
            Return New ErrorsEn()
        Catch ex As Exception
            Throw New Exception(StringsEn.ErrorIn & "GetLanguage " & ErrorsEn.GetLanguage_1 & vbCrLf & EvlevikRetail.Common.Logger.FixIt.ErrorDetails(ex))
        End Try
    End Function

#End Region

#Region "Names"

    Private Function RelativeKey(ByVal name As String, ByVal projectPath As String) As String
        name = name.Replace("/", "\")
        If projectPath <> "" Then
            Dim root As String = projectPath.Replace("/", "\").TrimEnd("\"c) & "\"
            If name.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then name = name.Substring(root.Length)
            If name.Equals(root.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase) Then name = ""
        End If
        Return name.Trim("\"c)
    End Function

    ''' <summary>
    ''' Reads _FolderName.txt (lines key"name or key"name"url, as Split and BuildChmFiles write
    ''' them) into hashNames; the first line of a key counts.
    ''' </summary>
    Public Sub BuildHashNames(ByVal fileName As String)
        hashNames = ReadNames(fileName)
    End Sub

    Private Function ReadNames(ByVal fileName As String) As Hashtable
        Dim names As New Hashtable(StringComparer.OrdinalIgnoreCase)
        If Not File.Exists(fileName) Then Return names
        Dim root As String = Path.GetDirectoryName(fileName)
        For Each line As String In FilesAndDir.FileToString(fileName, "", "").Replace(vbCr, "").Split(CChar(vbLf))
            Dim cut As Integer = line.IndexOf(""""c)
            If cut < 0 Then Continue For
            Dim key As String = RelativeKey(line.Substring(0, cut), root)
            If Not names.ContainsKey(key) Then names.Add(key, line.Substring(cut + 1))
        Next
        Return names
    End Function

    ''' <summary>
    ''' The name _FolderName.txt gives to a page, folder or bookmark ("" when it names none; "?"
    ''' hides a node, "-" keeps a page out of the contents), looked up by the path under
    ''' projectPath, then as given, then by the file name alone. url receives the link of the
    ''' entry when it has one.
    ''' </summary>
    Public Function GetNodeName(ByVal name As String, ByVal projectPath As String, Optional ByRef url As String = "") As String
        If name Is Nothing OrElse name = "" Then Return ""
        If hashNames Is Nothing Then BuildHashNames(If(m_projectPath, projectPath) & "\_FolderName.txt")
        For Each key As String In New String() {RelativeKey(name, projectPath), name, Path.GetFileName(name.Replace("\", "/"))}
            If key Is Nothing OrElse Not hashNames.ContainsKey(key) Then Continue For
            Dim fields As String() = hashNames(key).ToString.Split(""""c)
            If fields.Length > 1 AndAlso fields(1) <> "" Then url = fields(1).Trim("\"c)
            Return fields(0)
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Makes name safe for the file and folder names of CHM/HxS: "#" becomes "N", "&amp;" "and",
    ''' and characters with a meaning in links, dots and (without keepSpaces) spaces become "_".
    ''' True when the name changed.
    ''' </summary>
    Public Function GetSafeHtmlString(ByRef name As String, ByVal path As String, ByVal keepSpaces As Boolean) As Boolean
        If name Is Nothing Then Return False
        Dim safe As String = name.Replace("#", "N").Replace("&", "and")
        safe = Regex.Replace(safe, "[%+;,=@\[\]{}^~`'!$().]", "_")
        If Not keepSpaces Then safe = safe.Replace(" ", "_")
        If String.Equals(safe, name, StringComparison.Ordinal) Then Return False
        name = safe
        Return True
    End Function

    ''' <summary>Shows a safe name with spaces again.</summary>
    Public Sub RestoreAfterSafeHtmlString(ByRef name As String)
        If name IsNot Nothing Then name = name.Replace("_", " ")
    End Sub

    ''' <summary>The file name made safe for CHM/HxS (its extension kept, spaces left for SpaceReplace).</summary>
    Public Function GetHtmlSafeFileName(ByVal fileName As String, ByVal filter As String) As String
        Dim name As String = Path.GetFileNameWithoutExtension(fileName)
        GetSafeHtmlString(name, "", True)
        Return name & Path.GetExtension(fileName)
    End Function

    ''' <summary>
    ''' Renames on disk the listed files (full or relative to m_projectPath) whose names are not
    ''' safe for CHM/HxS, updates the list, and records each old and new link in replacementsList.
    ''' </summary>
    Public Sub GetHtmlSafeFileName(ByVal files As ArrayList, ByVal filter As String)
        If files Is Nothing Then Exit Sub
        For i As Integer = 0 To files.Count - 1
            Dim entry As String = files(i).ToString
            Dim full As String = If(Path.IsPathRooted(entry), entry, m_projectPath & "\" & entry)
            Dim name As String = Path.GetFileNameWithoutExtension(entry)
            Dim oldName As String = Path.GetFileName(entry)
            If Not File.Exists(full) OrElse Not GetSafeHtmlString(name, "", False) Then Continue For
            Dim newName As String = name & Path.GetExtension(entry)
            Dim target As String = full.Substring(0, full.Length - oldName.Length) & newName
            FilesAndDir.FileDelete(target)
            File.Move(full, target)
            files(i) = entry.Substring(0, entry.Length - oldName.Length) & newName
            Dim size As Integer = replacementsList.GetUpperBound(1) + 1
            ReDim Preserve replacementsList(1, size)
            replacementsList(0, size) = oldName.Replace(" ", "%20").Replace("#", "%23").Replace("&", "and")
            replacementsList(1, size) = newName
        Next
    End Sub

    ''' <summary>
    ''' Turns each in-page link href="#name" of the page into the token href="[name]" and lists
    ''' [name]"fileName, so that RestoreInFileRelativePath can point it at the page holding the
    ''' anchor once every page is written.
    ''' </summary>
    Public Function GetArrayInternalRef(ByRef html As String, ByVal fileName As String, ByVal list As ArrayList) As ArrayList
        If list Is Nothing Then list = New ArrayList
        If html Is Nothing Then Return list
        Dim found As ArrayList = list
        html = Regex.Replace(html, "href=(""|')?#([^""'\s>]+)(""|')?",
                             Function(m As Match)
                                 Dim token As String = "[" & m.Groups(2).Value & "]"
                                 If Not found.Contains(token & """" & fileName) Then found.Add(token & """" & fileName)
                                 Return "href=""" & token & """"
                             End Function, RegexOptions.IgnoreCase)
        Return list
    End Function

    ''' <summary>The text of the heading closed by closeTag, without tags and extra spaces; "noname" when there is none.</summary>
    Public Function GetTitle(ByVal html As String, ByVal closeTag As String) As String
        If html Is Nothing Then Return "noname"
        Dim level As String = Regex.Match(If(closeTag, ""), "\d").Value
        Dim m As Match = Regex.Match(html, If(level = "", "<title>(.*?)</title>", "<h" & level & "[^>]*>(.*?)</h" & level & ">"), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then Return "noname"
        Dim title As String = Regex.Replace(m.Groups(1).Value, "<[^>]*>", "")
        title = System.Net.WebUtility.HtmlDecode(title).Replace(ChrW(160), " ")
        title = Regex.Replace(title, "\s+", " ").Trim
        Return If(title = "", "noname", title)
    End Function

#End Region

#Region "Links, buttons and pictures"

    ''' <summary>
    ''' The text as a link to the page _FolderName.txt names for it (a line text"name"url), or the
    ''' text unchanged. names may hand in the table to use.
    ''' </summary>
    Public Function GetLink(ByVal text As String, ByVal names As Object, ByVal relativePath As String) As String
        Dim table As Hashtable = If(TryCast(names, Hashtable), hashNames)
        If table Is Nothing AndAlso m_projectPath <> "" Then table = ReadNames(m_projectPath & "\_FolderName.txt")
        Dim key As String = Regex.Replace(If(text, ""), "<[^>]*>", "").Trim
        If table Is Nothing OrElse Not table.ContainsKey(key) Then Return text
        Dim fields As String() = table(key).ToString.Split(""""c)
        If fields.Length < 2 OrElse fields(1) = "" Then Return text
        Return "<a href=""" & relativePath & fields(1).Replace("\", "/") & """>" & text & "</a>"
    End Function

    ''' <summary>Each paragraph of class Linki becomes a link to the page named by its text.</summary>
    Public Sub InsertLink(ByRef html As String, ByVal path As String)
        Dim relativePath As String = ""
        If m_projectPath <> "" AndAlso path <> "" Then relativePath = FilesAndDir.GetRelativePathFromCurrentFile(path & "\page.htm", m_projectPath & "\", m_projectPath)
        html = Regex.Replace(html, "(<p\s+class=""?linki""?[^>]*>)(.*?)(</p>)",
                             Function(m As Match) m.Groups(1).Value & GetLink(m.Groups(2).Value, Nothing, relativePath) & m.Groups(3).Value,
                             RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Sub

    ''' <summary>Writes the plus and minus pictures of the expand blocks into the folder (path ends with "\").</summary>
    Public Sub PutPlusMinusImg(ByVal path As String)
        Dim assembly As String = Reflection.Assembly.GetExecutingAssembly().Location
        If Not File.Exists(path & "plus.gif") Then FilesAndDir.GetEmbeddedResource(assembly, "_treenodeplus.gif", Nothing).Save(path & "plus.gif", Imaging.ImageFormat.Gif)
        If Not File.Exists(path & "minus.gif") Then FilesAndDir.GetEmbeddedResource(assembly, "_treenodeminus.gif", Nothing).Save(path & "minus.gif", Imaging.ImageFormat.Gif)
    End Sub

    ''' <summary>Adds the plus and minus pictures of a folder (relative to the project) to the hhp file list.</summary>
    Public Sub AddImagesToHhp(ByVal relativeDir As String)
        relativeDir = RelativeKey(relativeDir, m_projectPath)
        Dim prefix As String = If(relativeDir = "", "", relativeDir & "\")
        For Each picture As String In New String() {"plus.gif", "minus.gif"}
            If Not hhpFilesSection.Contains(prefix & picture) Then hhpFilesSection.Add(prefix & picture)
        Next
    End Sub

    Private Function JumpButtons(ByVal hhp As String, ByVal url1 As String, ByVal url2 As String) As String
        Dim flags As Integer = If(url1 <> "", 4, 0) + If(url2 <> "", 8, 0)
        hhp = hhp.Replace("Jump1Url", If(url1 = "", "", """" & url1 & """")).Replace("Jump2Url", If(url2 = "", "", """" & url2 & """"))
        hhp = hhp.Replace("Jump1Text", If(url1 = "", "", """" & Project.Jump1Text & """")).Replace("Jump2Text", If(url2 = "", "", """" & Project.Jump2Text & """"))
        Return hhp.Replace("|Jump1Jump2|", If(flags = 0, "", Hex(flags)))
    End Function

    ''' <summary>
    ''' Fills the jump buttons of the [WINDOWS] line: a bookmark named Jump1Url or Jump2Url in
    ''' _FolderName.txt gives the link, else the setting does; each button shown adds its flag.
    ''' </summary>
    Public Function BuildJumpButtons(ByVal hhp As String, ByVal bookmarks As Hashtable) As String
        Dim url1 As String = Project.Jump1Url, url2 As String = Project.Jump2Url
        If bookmarks IsNot Nothing AndAlso bookmarks.ContainsKey("Jump1Url") Then url1 = bookmarks("Jump1Url").ToString
        If bookmarks IsNot Nothing AndAlso bookmarks.ContainsKey("Jump2Url") Then url2 = bookmarks("Jump2Url").ToString
        Return JumpButtons(hhp, url1, url2)
    End Function

    ''' <summary>Fills the jump buttons of a collection's [WINDOWS] line from the settings.</summary>
    Public Function BuildJumpButtonsCollections(ByVal hhp As String) As String
        Return JumpButtons(hhp, Project.Jump1Url, Project.Jump2Url)
    End Function

#End Region

#Region "Markup"

    ''' <summary>Puts in quotes the unquoted values of the attributes named by attribute, in the tags named by tag.</summary>
    Private Function QuoteAttributes(ByVal html As String, ByVal tag As String, ByVal attribute As String) As String
        Dim names As New Regex("^(?:" & attribute & ")$", RegexOptions.IgnoreCase)
        Dim quote As MatchEvaluator = Function(a As Match) If(a.Groups(2).Value.StartsWith("""") OrElse a.Groups(2).Value.StartsWith("'") OrElse
                                                              Not names.IsMatch(a.Groups(1).Value.Trim), a.Value, a.Groups(1).Value & "=""" & a.Groups(2).Value & """")
        Return Regex.Replace(html, "<(" & tag & ")(\s[^>]*)?>",
                             Function(t As Match) "<" & t.Groups(1).Value & Regex.Replace(t.Groups(2).Value, "(\s[\w:-]+)\s*=\s*(""[^""]*""|'[^']*'|[^\s""'>]+)", quote) & ">",
                             RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function

    Public Sub HrefAtribConversion(ByRef html As String)
        html = QuoteAttributes(html, "a|link|area", "href")
    End Sub

    Public Sub ImageAtribConversion(ByRef html As String)
        html = QuoteAttributes(html, "img", "[\w:-]+")
    End Sub

    Public Sub TableAtrConversion(ByRef html As String)
        html = QuoteAttributes(html, "table|tr|td|th|col|colgroup", "[\w:-]+")
    End Sub

    Public Sub AnameAtrConversion(ByRef html As String)
        html = QuoteAttributes(html, "a", "name|id")
    End Sub

    Public Sub AtributeConversion(ByRef html As String)
        html = QuoteAttributes(html, "[a-z][\w:]*", "[\w:-]+")
    End Sub

    ''' <summary>Closes the empty elements br, hr, img, input, meta and link the XHTML way.</summary>
    Public Sub CloseEmptyTag(ByRef html As String)
        html = Regex.Replace(html, "<(br|hr|img|input|meta|link)(\s[^>]*?)?\s*/?>", "<$1$2 />", RegexOptions.IgnoreCase)
    End Sub

#End Region

End Module
