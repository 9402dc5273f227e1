' Builds a master HTML Help collection from the .chm files lying in one folder. It fills the hhp,
' hhc and hhk templates held in the fields and lists each .chm as a merge file. It picks a default
' topic, writes the three CollectionMaster files, then compiles the project through HelpWare. The
' four-argument constructor must run first, because it stores the settings in Common.Project,
' which the jump buttons read. CreateChmCollection clears that shared setting when it ends,
' whether it succeeds or fails.
Option Compare Text
Imports System.IO
Imports EvlevikRetail.Common.Logger
Imports EvlevikRetail.Common.IO.FilesAndDir
Imports EvlevikRetail.Common.Helper
Imports OneClickHelp.Configuration

Public Class Collection


#Region "Events"

    ''' <summary>
    ''' General progress status and filenames in object directory
    ''' </summary>
    ''' <param name="sourceName"></param>
    ''' <param name="countFiles">Number of files </param>
    ''' <param name="countFolders">Number of directories </param>
    ''' <param name="type"></param>
    ''' <remarks></remarks>
    Public Shared Event RecursionProcessed1(ByVal sourceName As String, ByVal countFiles As Integer, ByVal countFolders As Integer, ByVal type As Common.EventType)
#End Region

    Dim m_projectPath As String
    Dim m_langId As String
    Dim m_title As String
    Dim defaultTopic As String

    Dim iFiles As Integer = 0
    Dim iFolders As Integer = 0

    ' Project file hhp
    Dim hhp As String = "[OPTIONS]" & Environment.NewLine & _
    "Auto Index=Yes" & Environment.NewLine & _
    "Compatibility=1.1 or later" & Environment.NewLine & _
    "Compiled file=CollectionMaster.chm" & Environment.NewLine & _
    "Contents file=CollectionMaster.hhc" & Environment.NewLine & _
    "Default Window=Windows" & Environment.NewLine & _
    "Default topic=|CollectionMaster|" & Environment.NewLine & _
    "Display compile progress=No" & Environment.NewLine & _
    "Enhanced decompilation=Yes" & Environment.NewLine & _
    "Index file=CollectionMaster.hhk" & Environment.NewLine & _
    "Full-text search=Yes" & Environment.NewLine & _
    "Language=|LangId|" & Environment.NewLine & _
    "Title=|Title|" & Environment.NewLine & _
    Environment.NewLine & _
    "[WINDOWS]" & Environment.NewLine & _
    "Windows=""|Title|"",""CollectionMaster.hhc"",""CollectionMaster.hhk"",""|CollectionMaster|"",""|CollectionMaster|"",Jump1Url,Jump1Text,Jump2Url,Jump2Text,0x63520,,0x|Jump1Jump2|hhpMainLineEnd" & Environment.NewLine & _
    Environment.NewLine & _
    "[MERGE FILES]" & Environment.NewLine

    ' --- File hhc - Table of Contents ---
    Dim hhc As String = "<!DOCTYPE HTML PUBLIC ""-//IETF//DTD HTML//EN"">" & Environment.NewLine & _
    "<HTML>" & Environment.NewLine & _
    "<HEAD>" & Environment.NewLine & _
    "<meta name=""GENERATOR"" content=""Microsoft&reg; HTML Help Workshop 4.1"">" & Environment.NewLine & _
    "<!-- Sitemap 1.0 -->" & Environment.NewLine & _
    "</HEAD><BODY>" & Environment.NewLine & _
    "<OBJECT type=""text/site properties"">" & Environment.NewLine & _
    "        <param name=""ImageType"" value=""Book"">" & Environment.NewLine & _
    "</OBJECT>" & Environment.NewLine & _
    "<UL>" & Environment.NewLine & _
    "        <LI> <OBJECT type=""text/sitemap"">" & Environment.NewLine & _
    "                <param name=""Name"" value=""|Title|"">" & Environment.NewLine & _
    "                <param name=""Local"" value=""|CollectionMaster|"">" & Environment.NewLine & _
    "                <param name=""ImageNumber"" value=""15"">" & Environment.NewLine & _
    "                </OBJECT>" & Environment.NewLine & _
    "HhcElements" & Environment.NewLine & _
    "</UL>" & Environment.NewLine & _
    "</BODY></HTML>"

    ''' <summary>
    ''' One merge entry of the contents file, where "xxx" becomes the file name without extension.
    ''' For example, Guide.chm gives the value "Guide.chm::\Guide.hhc", so each merged file is
    ''' expected to hold an hhc of the same base name.
    ''' </summary>
    Dim hhcElement As String = Environment.NewLine & _
    vbTab & "<OBJECT type=""text/sitemap"">" & Environment.NewLine & _
    "                <param name=""Merge"" value=""xxx.chm::\xxx.hhc"">" & Environment.NewLine & _
    "                </OBJECT>" & Environment.NewLine

    ' Project html file - only for info
    Public MasterHtml As String = "<HTML>" & Environment.NewLine & _
    "<HEAD>" & Environment.NewLine & _
    "<TITLE>Help Collection</TITLE>" & Environment.NewLine & _
    "<meta http-equiv=Content-Type content='text/html; charset=windows-1251'>" & vbCrLf & _
    "<META HTTP-EQUIV=""Content-Type"" CONTENT=""text/html"">" & Environment.NewLine & _
    "<meta name=""MS-HKWD"" content=""General information"">" & Environment.NewLine & _
    "</HEAD>" & Environment.NewLine & _
    Environment.NewLine & _
    "<BODY BGCOLOR=""#FFFFFF"" TEXT=""#000000"">" & Environment.NewLine & _
    "<P ALIGN=""CENTER""><FONT SIZE=""5""><B>Collection: File list</B></FONT></P>" & Environment.NewLine & _
    "<P>&nbsp; </P>" & Environment.NewLine & _
    "</BODY>" & Environment.NewLine & _
    "</HTML>"

    ' Index file hhk
    Dim hhk As String = "<!DOCTYPE HTML PUBLIC ""-//IETF//DTD HTML//EN"">" & Environment.NewLine & _
    "<HTML><HEAD>" & Environment.NewLine & _
    "<meta name=""GENERATOR"" content=""OneClickHelp"">" & Environment.NewLine & _
    "<!-- Sitemap 1.0 -->" & Environment.NewLine & _
    "</HEAD><BODY>" & Environment.NewLine & _
    "<OBJECT type=""text/site properties""><param name=""FrameName"" value=""name""><param name=""WindowName"" value=""right""></OBJECT>" & Environment.NewLine & _
    "<UL>" & Environment.NewLine & _
    vbTab & "<LI> <OBJECT type=""text/sitemap""><param name=""Name"" value=""CollectionMaster""><param name=""Local"" value=""|HtmlFile|""></OBJECT>" & Environment.NewLine & _
    "</UL>" & Environment.NewLine & _
    "</BODY></HTML>"

    ''' <summary>
    ''' Sets a title of "Help" and language 1033, but leaves the project path, sort list, line-end
    ''' setting and Common.Project unset.
    ''' </summary>
    Public Sub New()
        Me.m_title = "Help"
        Me.m_langId = "1033"
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="projectPath">Project path</param>
    ''' <param name="title">Title of chm file</param>
    ''' <param name="langId">Language Id</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal projectPath As String, _
                   ByVal title As String, _
                   ByVal langId As String, _
                   ByVal properties As PropertyGrid)

        Me.m_projectPath = projectPath
        Me.m_title = title
        Me.m_langId = langId

        ' The sort order and the window line end are copied from the settings here, because
        ' CreateChmCollection reads only these fields.
        Me._ChmCollectionSortList = properties.ChmCollectionSortList
        Me._HhpMainLineEnd = properties.HhpMainLineEnd
        ' This is shared module state: BuildJumpButtonsCollections reads the jump URLs and texts
        ' from it during CreateChmCollection.
        Common.Project = properties
    End Sub

    Dim _ChmCollectionSortList As String
    Dim _HhpMainLineEnd As String

    ''' <summary>
    ''' Create Help Collection - chm files
    ''' </summary>
    ''' <param name="projectPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateChmCollection(ByVal projectPath As String) As String
        ' The folder must exist before anything is written; the check runs outside the Try, so the
        ' Catch below can rely on projectPath not being Nothing.
        If projectPath Is Nothing OrElse Not IO.Directory.Exists(projectPath) Then
            Throw New Exception(projectPath & ErrorsEn.DirectoryNotExists)
        End If

        ' The templates are filled in local copies, so the fields keep their placeholders for the
        ' next call on this instance.
        Dim hhp As String = Me.hhp, hhc As String = Me.hhc, hhk As String = Me.hhk, MasterHtml As String = Me.MasterHtml

        Try
            RaiseEvent RecursionProcessed1("Running CreateChmCollection...", 0, 0, Common.EventType.ThreadStart)

            ' Test title
            If m_title Is Nothing OrElse m_title = "" Then
                ' An empty title falls back to the folder path and is stored in the field, so
                ' later calls keep it.
                m_title = projectPath
            End If

            ' Replace Title
            hhp = hhp.Replace("|Title|", m_title)
            hhc = hhc.Replace("|Title|", m_title)
            ' Replace langId
            hhp = hhp.Replace("|LangId|", m_langId)

            ' Delete file 
            FileDelete(projectPath & "\" & "CollectionMaster.chm", "")

            Dim chmFiles = New ArrayList
            ' The old CollectionMaster.chm has just been deleted, so it is not picked up here and
            ' merged into itself.
            GetFilesListRecursion(projectPath, chmFiles, IsRecursion.No, "*.chm", "")

            Dim i As Integer
            For i = 0 To chmFiles.Count - 1
                ' The [MERGE FILES] section gets the names in listing order, while the contents
                ' entries below follow the sorted list.
                hhp &= Path.GetFileName(chmFiles(i).ToString) & Environment.NewLine
            Next

            Dim newListTopics = EvlevikRetail.Common.Helper.Strings.RemoveEmptyLinesFromArray(EvlevikRetail.Common.Helper.Strings.ArrayListToArray(chmFiles), False)

            ' A folder without any .chm file stops the build with an error.
            If newListTopics Is Nothing OrElse newListTopics.Length = 0 Then
                Throw New Exception(ErrorsEn.CreateChmCollection_1)
            End If

            Dim _sortList As String()

            ' Sort list
            Try
                ' The comma-separated setting gives the wanted order; if splitting or sorting
                ' fails, the error is swallowed and the listing order stays.
                _sortList = EvlevikRetail.Common.Helper.Strings.StringToArray(_ChmCollectionSortList, ",", " ")
                EvlevikRetail.Common.Helper.Strings.SortByList(newListTopics, _sortList, "")
            Catch ex As Exception
            End Try

            ' --- Create hhc file ---
            Dim hhcElementsResult = ""

            ' Fill hhc file
            For i = 0 To newListTopics.Length - 1
                hhcElementsResult &= Me.hhcElement.Replace("xxx", Path.GetFileNameWithoutExtension(newListTopics(i)))
            Next

            ' All merge entries replace the single HhcElements marker inside the root list.
            hhc = hhc.Replace("HhcElements", hhcElementsResult)

            ' --- Create project html ---
            Dim htmlFiles = New ArrayList
            ' The first HTML page found in the folder becomes the default topic.
            GetFilesListByFilter(projectPath, htmlFiles, IsRecursion.No, ".htm*", "", "", True)

            ' Reset on every call, so a page chosen by an earlier run is not reused.
            defaultTopic = ""
            If htmlFiles IsNot Nothing AndAlso htmlFiles.Count <> 0 Then
                defaultTopic = Path.GetFileName(htmlFiles(0).ToString)
            End If

            ' Check exist default topic in project files
            If defaultTopic = "" Then
                ' index topics
                Dim htmlRows = ""

                For i = 0 To newListTopics.Length - 1
                    htmlRows &= Path.GetFileNameWithoutExtension(newListTopics(i)) & vbCrLf & "<br>"
                Next

                ' The names are inserted just before the closing body tag. For Guide.chm and
                ' Api.chm the result is "<br>Guide", CRLF, "<br>Api", CRLF, "<br></BODY>".
                MasterHtml = MasterHtml.Replace("</BODY>", "<br>" & htmlRows & "</BODY>")
                WriteFile(projectPath & "\" & "CollectionMaster.htm", MasterHtml, "")
                ' The generated page is used as the default topic only when the folder holds no
                ' HTML page of its own.
                defaultTopic = "CollectionMaster.htm"
            End If

            ' Replace default topic
            hhp = hhp.Replace("|CollectionMaster|", defaultTopic)
            ' The same topic is used for the window, the root contents entry and the index entry.
            hhc = hhc.Replace("|CollectionMaster|", defaultTopic)
            hhk = hhk.Replace("|HtmlFile|", defaultTopic)

            ' Jump buttons come from Common.Project: 4 for a first URL and 8 for a second, written
            ' as hex after "0x".
            hhp = Common.BuildJumpButtonsCollections(hhp)

            ' hhp Main Line End
            Dim MainLineEnd = _HhpMainLineEnd

            If MainLineEnd Is Nothing OrElse MainLineEnd = "" Then
                ' With only a first jump URL, the window line ends as
                ' "0x4307e,[0,0,800,600],,,,,,,0".
                MainLineEnd = "307e,[0,0,800,600],,,,,,,0"
            End If

            hhp = hhp.Replace("hhpMainLineEnd", MainLineEnd)

            ' All three files are written before compiling, since the hhp names the hhc and hhk
            ' files.
            WriteFile(projectPath & "\" & "CollectionMaster.hhp", hhp, "")

            WriteFile(projectPath & "\" & "CollectionMaster.hhc", hhc, "")

            WriteFile(projectPath & "\" & "CollectionMaster.hhk", hhk, "")

            Dim app As New HelpWare
            app.CompileChm(projectPath & "\" & "CollectionMaster.hhp")

            ' Success is reported only after compilation returns without an exception.
            RaiseEvent RecursionProcessed1("", 0, 0, Common.EventType.EventOk)

            ' The caller gets the final hhp text as written to disk.
            CreateChmCollection = hhp
        Catch ex As Exception
            ' Any failure is rethrown with the folder path and the inner error details.
            Throw New Exception("Error in DirectoryRecursion.CreateChmCollection " & vbCrLf & _
                                "details : " & vbCrLf & _
                                "projectPath = " & projectPath.ToString & vbCrLf & vbCrLf & FixIt.ErrorDetails(ex))
        Finally

            ' The shared settings are cleared on every exit, so another call needs a new instance
            ' built with settings.
            If Not Common.Project Is Nothing Then
                Common.Project = Nothing
            End If
        End Try
    End Function

End Class
