''' <summary>
''' Templates of the web (HTML) and ASP.NET outputs, with the placeholders the build replaces.
''' </summary>
Partial Public Class HelpWare

    ' Web output: index.html (frames), _contents.html and the tree data _css\_tree.js.
    Dim index As String
    ''' <summary>
    ''' Two frames side by side: 30% for the contents page, named "contents", and the rest for a
    ''' blank frame named "main"; |TITLE| is the window title.
    ''' </summary>
    Dim _index As String = "<html><head><meta content=OneClickHelpIndex name=1ch_index><title>|TITLE|</title></head>" & vbCrLf &
        "<frameset cols=""30%,*""><frame src=""_contents.html"" name=""contents""><frame src=""about:blank"" name=""main""></frameset></html>"
    ''' <summary>
    ''' The tree scripts load in the head, so initializeDocument can run once the tree div above it
    ''' exists.
    ''' </summary>
    Dim contents As String = "<html><head><link rel=""stylesheet"" href=""_css/_tree.css"" type=""text/css"">" & vbCrLf &
        "<script type=""text/javascript"" src=""_css/ua.js""></script><script type=""text/javascript"" src=""_css/ftiens4.js""></script>" & vbCrLf &
        "<script type=""text/javascript"" src=""_css/_tree.js""></script></head>" & vbCrLf &
        "<body><div id=""tree""></div><script type=""text/javascript"">initializeDocument();</script></body></html>"
    ''' <summary>
    ''' Each tree template ends with a line break, so rows can be appended one after another into
    ''' one script.
    ''' </summary>
    Dim startTree As String = "USETEXTLINKS = 1" & vbCrLf & "aux1 = gFld(""|TITLE|"", """", 1)" & vbCrLf
    Dim bookTmp As String = "auxIND = insFld(ParentName, gFld(""Caption"", ""htmlRef"", <isOpen>))" & vbCrLf
    Dim pageTmp As String = "insDoc(ParentName, gLnk(""R"", ""Caption"", ""htmlRef""))" & vbCrLf

    ' ASP.NET output: AspxTree.htm, Web.SiteMap and the master page's code.
    Dim aspxTreeStart As String = "<html><body><div class=""tree"">" & vbCrLf
    Dim aspxTreeEnd As String = "</div></body></html>"
    ''' <summary>
    ''' The div is left open so child nodes can be written inside it before aspxNodeEnd closes it,
    ''' which gives the nesting.
    ''' </summary>
    Dim aspxNodeBody As String = "<div class=""node""><a href=""httpUrl"">NodeText</a>" & vbCrLf
    Dim aspxNodeEnd As String = "</div>"
    Dim siteMapStart As String = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf & "<siteMap xmlns=""http://schemas.microsoft.com/AspNet/SiteMap-File-1.0"">" & vbCrLf
    Dim siteMapEnd As String = "</siteMap>"
    ''' <summary>
    ''' Like the HTML node, this element stays open until siteMapNodeEnd, so nodes written in
    ''' between become its children.
    ''' </summary>
    Dim siteMapNodeBody As String = "<siteMapNode title=""NodeText"" url=""httpUrl"" description=""valuePathString"" level=""nodeLevel"">"
    Dim siteMapNodeEnd As String = "</siteMapNode>"
    ''' <summary>
    ''' C# source text for the master page's code-behind; TreeRootTree is the token that the page
    ''' title is set to.
    ''' </summary>
    Dim AspxCsFile As String = "using System;" & vbCrLf & vbCrLf &
        "public partial class MasterPage : System.Web.UI.MasterPage" & vbCrLf & "{" & vbCrLf &
        "    protected void Page_Load(object sender, EventArgs e)" & vbCrLf & "    {" & vbCrLf &
        "        Page.Title = ""TreeRootTree"";" & vbCrLf & "    }" & vbCrLf & "}" & vbCrLf

End Class
