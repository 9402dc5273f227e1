' Edits the settings of a help-project XML file in a property grid. The file named in the
' constructor, or picked with the Load button, is read key by key into the Project object that the
' grid shows for editing. Saving works the other way. It first patches the raw text of older
' files: it renames Body keys and adds missing Help3 and Chm2Word sections. It then writes each
' Project value back under its key and section through an AppSettings helper, and adds keys that
' older files lack. Loading ends with a save, so opening a file also migrates it on disk.
' Project.IsDirty is cleared by each successful save and decides whether the Close button and the
' Closed handler ask to save first.
Imports OneClickHelp
Imports EvlevikRetail.Common
Imports EvlevikRetail.Common.IO.FilesAndDir
''' <summary>
''' Create the form with a project path to load that file during construction, or with no arguments
''' and then pick a file through the Load button.
''' </summary>
Public Class frmPropertyGrid

    ''' <summary>
    ''' Path of the file being edited. It is Nothing after the parameterless constructor, and it
    ''' must name a real file before any save can read it.
    ''' </summary>
    Public ConfigurationFile As String
    ''' <summary>
    ''' Within this form the normalized value only chooses which .chm help file the HelpProvider
    ''' opens.
    ''' </summary>
    Public Language As String = "ru"
    ''' <summary>
    ''' The settings object bound to the grid. LoadConfiguration fills this same instance and
    ''' returns it, so assigning its result back to Project keeps the reference unchanged. Keys
    ''' absent from a newly loaded file keep the values set before.
    ''' </summary>
    Public Project As New PropertyGrid
    ''' <summary>
    ''' Form-level flag set by btnSave_Click; the closing prompts read Project.IsDirty instead.
    ''' </summary>
    Private IsDirty As Boolean = True
    ''' <summary>
    ''' Caption, tooltip and error-message texts, created once here, so the captions do not change
    ''' with Language.
    ''' </summary>
    Private Strings As New StringsEn
    Private Errors As New ErrorsEn

    ' Конструктор
    Public Sub New(ByVal projectFile As String)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Loading runs in the constructor, before the form is shown. A bad file therefore throws
        ' out of New with the wrapped message from LoadConfiguration, instead of being reported by
        ' the Load handler.
        Project = LoadConfiguration(projectFile)
        ' Set after loading, because LoadConfiguration passes its own parameter to
        ' SaveConfiguration and does not read this field.
        ConfigurationFile = projectFile
    End Sub

    ''' <summary>
    ''' Leaves Project as a fresh empty object and ConfigurationFile as Nothing. The Load handler
    ''' then stops before binding the grid, because File.Exists(Nothing) returns False.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ' Горячие клавиши
    Private Sub frmPropertyGrid_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Escape goes through Close, so the Closed handler still asks about unsaved changes.
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
        ' Ctrl+S is ignored until ConfigurationFile names an existing file, so SaveConfiguration
        ' is never asked to read a missing file from here.
        If e.Control = True AndAlso e.KeyCode = Keys.S AndAlso System.IO.File.Exists(ConfigurationFile) Then
            ' Reuses the Save button handler, so the confirmation box and error reporting are the
            ' same; its sender and event arguments are not read.
            btnSave_Click("", Nothing)
        End If
    End Sub

    ' Загружается форма
    Private Sub frmPropertyGrid_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs after the constructor, so Project is already filled when a path was given. This
        ' handler only settles the language, sets the help texts and binds the grid.
        Try
            '******************************************************************************************************************/
            '*                                          Определяем язык и отображаем его в интерфейсе                          */
            '******************************************************************************************************************/
            Select Case Language
                ' Matching is an exact string comparison against this list. "ru-RU" maps to "Ru"
                ' and 1ch-ru.chm, while "RU-ru", "uk" or an empty string fall to the English
                ' branch and 1ch-en.chm.
                Case "ru", "ruru", "rur", "r", "ru-ru", "ru-Ru", "Ru-ru", "R", "Ru", "RU", "ru-RU"
                    Language = "Ru"
                    HelpProvider.HelpNamespace = System.Windows.Forms.Application.StartupPath & "\1ch-ru.chm"
                Case Else
                    Language = "En"
                    HelpProvider.HelpNamespace = System.Windows.Forms.Application.StartupPath & "\1ch-en.chm"
            End Select
            ' PrepareHelp puts placeholder text into txtConfigFile, so it must run before the step
            ' below replaces that text with the real path.
            PrepareHelp()

            ' Показываем конфигурационный файл
            If Not System.IO.File.Exists(Me.ConfigurationFile) Then Exit Sub
            txtConfigFile.Text = Me.ConfigurationFile

            ' Вносим изменения
            PropertyGrid1.SelectedObject = Project
            PropertyGrid1.Refresh()
            ' The project counts as unchanged right after binding, so closing without edits asks
            ' nothing.
            Project.IsDirty = False
        Catch ex As Exception
            Dim currMethodName As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            ' Problems here are shown as a warning, and the form stays open with whatever was set
            ' before the failure.
            Logger.Wrapper.ShowError(Strings.ErrorIn & currMethodName & " " & Strings.TTfrmPropertyGrid_Load & vbNewLine & Strings.ErrorDetails & vbNewLine & Logger.FixIt.ErrorDetails(ex), Constants.MessageType.Warning, True, False, True)
        End Try
    End Sub

    ' Загружает Конфигурацию из файла
    Public Function LoadConfiguration(ByVal configurationFile As String) As PropertyGrid
        ' Fills Project from each add element under each child section of the root configuration
        ' element. Keys are matched by exact, case-sensitive name, and unknown keys are ignored.
        ' It then saves back to the same file, which migrates older files and adds missing keys,
        ' and returns the shared Project object. Any failure, including a value that CBool or CInt
        ' cannot convert, is rethrown as a new exception that carries the file path.
        Try

            Dim xmlDocument As New System.Xml.XmlDocument
            Dim myNodeLists As System.Xml.XmlNodeList
            Dim myNodeList As System.Xml.XmlNodeList

            ' Загружаем xml с настройками
            xmlDocument.XmlResolver = Nothing
            ' With XmlResolver set to Nothing, Load does not fetch external DTDs or entities
            ' referenced by the file.
            xmlDocument.Load(configurationFile)

            ' Получаем список дочерних элементов головного раздела <configuration> ... </configuration>
            myNodeLists = xmlDocument.SelectSingleNode("configuration").ChildNodes

            ' Читаем подразделы <ChmCollection> ... </ChmCollection>, <config1> ... </config1>, <HtmlHelp> ... </HtmlHelp> ... 
            ' мы читаем здесь в цикле получая последовательно имена всех подразделов
            For i As Integer = 0 To myNodeLists.Count - 1
                ' читаем ключи для этого раздела - получая пары ключ(Attribute(0).Value) - значение(AttributeI(N).Value)
                myNodeList = xmlDocument.SelectNodes("configuration/" & myNodeLists(i).Name & "/add")
                ' В myNodeList будут только строки с <add>key ...</add> одного подраздела

                If myNodeList.Count <> 0 And myNodeList IsNot Nothing Then
                    For j As Integer = 0 To myNodeList.Count - 1
                        ' Attributes are looked up by name, so their order in the element does not
                        ' matter. Description and type are read, but only key and value decide
                        ' what is stored.
                        Dim attrKey = myNodeList(j).Attributes("key")
                        Dim attrValue = myNodeList(j).Attributes("value")
                        Dim attrDescription = myNodeList(j).Attributes("description")
                        Dim attrType = myNodeList(j).Attributes("type")
                        ' Elements lacking key or value are skipped without failing the load.
                        If attrKey IsNot Nothing AndAlso attrValue IsNot Nothing Then
                            If attrDescription Is Nothing Then attrDescription = attrKey
                            Select Case attrKey.Value
                                Case "ChmCollectionSortList" : Me.Project.ChmCollectionSortList = attrValue.Value.ToString
                                ' Boolean keys go through CBool, which accepts "True" or "False"
                                ' in any letter case and numeric text such as "0" or "1". Text
                                ' like "yes" throws and aborts the whole load.
                                Case "HxsCompilation" : Me.Project.HxsCompilation = CBool(attrValue.Value.ToString)
                                Case "IsOpenWordFile" : Me.Project.IsOpenWordFile = CBool(attrValue.Value.ToString)
                                Case "RegexFile" : Me.Project.RegexFile = attrValue.Value.ToString
                                Case "AfterDeCompile" : Me.Project.ProgramAfterDeCompile = attrValue.Value.ToString
                                Case "FileFolder" : Me.Project.FileFolder = attrValue.Value.ToString
                                Case "Filter" : Me.Project.Filter = attrValue.Value.ToString
                                Case "ProjectPath" : Me.Project.ProjectPath = attrValue.Value.ToString
                                Case "ChmCaption" : Me.Project.ChmCaption = attrValue.Value.ToString
                                Case "FolderName" : Me.Project.FolderName = attrValue.Value.ToString
                                Case "OpenHelp" : Me.Project.OpenHelp = CBool(attrValue.Value.ToString)
                                Case "TypeCompiledHelp" : Me.Project.TypeCompiledHelp = attrValue.Value.ToString
                                Case "LangId" : Me.Project.LangId = attrValue.Value.ToString
                                Case "NavigationImagesPath" : Me.Project.NavigationImagesPath = attrValue.Value.ToString
                                Case "CssFile" : Me.Project.CssFile = attrValue.Value.ToString
                                Case "ActiveTabPage" : Me.Project.ActiveTabPage = attrValue.Value.ToString
                                Case "RegexSkipFolders" : Me.Project.RegexSkipFolders = attrValue.Value.ToString
                                Case "startPages" : Me.Project.startPages = attrValue.Value.ToString
                                Case "defaultPage" : Me.Project.defaultPage = attrValue.Value.ToString
                                Case "homePage" : Me.Project.homePage = attrValue.Value.ToString
                                Case "Jump1Text" : Me.Project.Jump1Text = attrValue.Value.ToString
                                Case "Jump1Url" : Me.Project.Jump1Url = attrValue.Value.ToString
                                Case "Jump2Text" : Me.Project.Jump2Text = attrValue.Value.ToString
                                Case "Jump2Url" : Me.Project.Jump2Url = attrValue.Value.ToString
                                Case "BookType" : Me.Project.BookType = CBool(attrValue.Value.ToString)
                                Case "BookTypeHtml" : Me.Project.BookTypeHtml = CBool(attrValue.Value.ToString)
                                Case "HhpMainLineEnd" : Me.Project.HhpMainLineEnd = attrValue.Value.ToString
                                Case "SiteMap" : Me.Project.SiteMap = attrValue.Value.ToString
                                Case "ProgramBeforeWord2Html" : Me.Project.ProgramBeforeWord2Html = attrValue.Value.ToString
                                Case "ProgramAfterWord2Html" : Me.Project.ProgramAfterWord2Html = attrValue.Value.ToString
                                Case "ProgramAfterHtml2Htmls" : Me.Project.ProgramAfterHtml2Htmls = attrValue.Value.ToString
                                Case "ProgramAfterBackHomeNext" : Me.Project.ProgramAfterBackHome = attrValue.Value.ToString
                                Case "ProgramAfterBuildChmFiles" : Me.Project.ProgramAfterBuildChmFiles = attrValue.Value.ToString
                                Case "ProgramAfterChmCompilation" : Me.Project.ProgramAfterChmCompilation = attrValue.Value.ToString
                                ' HtmlTemplatePath, HtmlTemplate and the old files' Body all fill
                                ' Project.HtmlTemplate, so the one that comes later in the
                                ' document wins. If HtmlTemplatePath="a" comes before
                                ' HtmlTemplate="b", the result is "b".
                                Case "HtmlTemplatePath" : Me.Project.HtmlTemplate = attrValue.Value.ToString
                                Case "Body" : Me.Project.HtmlTemplate = attrValue.Value.ToString
                                Case "HeaderNavigation" : Me.Project.HeaderNavigation = attrValue.Value.ToString
                                Case "FooterNavigation" : Me.Project.FooterNavigation = attrValue.Value.ToString
                                ' CInt turns "12" into 12; an empty or non-numeric value throws
                                ' and aborts the load.
                                Case "LengthFileName" : Me.Project.LengthFileName = CInt(attrValue.Value.ToString)
                                Case "PageCoding" : Me.Project.PageCoding = CBool(attrValue.Value.ToString)
                                Case "AliasHhp" : Me.Project.AliasHhp = CBool(attrValue.Value.ToString)
                                Case "SpanTag" : Me.Project.SpanTag = CBool(attrValue.Value.ToString)
                                Case "LengthNodeName" : Me.Project.LengthNodeName = CInt(attrValue.Value.ToString)
                                Case "SpaceReplace" : Me.Project.SpaceReplace = attrValue.Value.ToString
                                Case "ThumbHeight" : Me.Project.ThumbHeight = attrValue.Value.ToString
                                Case "HtmlTemplate" : Me.Project.HtmlTemplate = attrValue.Value.ToString
                                Case "StyleReplacement" : Me.Project.StyleReplacement = attrValue.Value.ToString
                                Case "Next" : Me.Project.Next = attrValue.Value.ToString
                                Case "Back" : Me.Project.Back = attrValue.Value.ToString
                                Case "Home" : Me.Project.Home = attrValue.Value.ToString
                                Case "NextTip" : Me.Project.NextTip = attrValue.Value.ToString
                                Case "BackTip" : Me.Project.BackTip = attrValue.Value.ToString
                                Case "HomeTip" : Me.Project.HomeTip = attrValue.Value.ToString
                                Case "Navigation" : Me.Project.Navigation = CBool(attrValue.Value.ToString)
                                Case "HeaderOn" : Me.Project.HeaderOn = CBool(attrValue.Value.ToString)
                                Case "FooterOn" : Me.Project.FooterOn = CBool(attrValue.Value.ToString)
                                Case "HeaderFile" : Me.Project.HeaderFile = attrValue.Value.ToString
                                Case "FooterFile" : Me.Project.FooterFile = attrValue.Value.ToString
                                Case "RelativePathToCss" : Me.Project.RelativePathToCss = attrValue.Value.ToString
                                Case "Branding" : Me.Project.Branding = CBool(attrValue.Value.ToString)
                                Case "Version" : Me.Project.Version = attrValue.Value.ToString
                                Case "Vendor" : Me.Project.Vendor = attrValue.Value.ToString
                                Case "Product" : Me.Project.Product = attrValue.Value.ToString
                            End Select
                        End If
                    Next
                End If
            Next

            xmlDocument = Nothing
            ' Saving straight after reading writes the just-loaded values back, renames old Body
            ' keys and creates missing sections and keys, so merely opening a project can rewrite
            ' its file. It also clears Project.IsDirty.
            SaveConfiguration(configurationFile)

            ' Returns the same instance held in Project, not a new object.
            Return Project
        Catch ex As Exception
            Dim currMethodName As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            ' The new exception is built from a message only, with no inner exception, so the
            ' details of the cause travel in the text.
            Throw New Exception(Strings.ErrorIn & currMethodName & " " & Strings.TTLoadConfiguration & vbNewLine & Strings.ErrorDetails & vbNewLine & _
                                "configurationFile = " & configurationFile.ToString & vbNewLine & _
                                Logger.FixIt.ErrorDetails(ex))
        End Try
    End Function

    ' Сохраняем конфигурационный файл
    Public Sub SaveConfiguration(ByVal configurationFile As String)
        ' Writes every Project value into the file in two stages. First come raw text edits that
        ' bring an older file up to the current layout, each written to disk as soon as it is
        ' made. Then come keyed updates through the settings helper, committed together by
        ' settings.Save. Keys wrapped in a Try are added when Update throws; the rest must already
        ' exist. Any failure is rethrown with the path and Project.ToString in the message.
        Try
            ' The whole file is read as UTF-8 text, so the migration checks below can be plain
            ' substring searches.
            Dim configurationString As String = FileToString(configurationFile, System.Text.Encoding.UTF8)

            ' Обнаруживаем старый конфигурационный файл.
            If configurationString.IndexOf("<add key=""Body""") > 0 Then
                ' Replace renames every such key at once: <add key="Body" value="t.htm"/> becomes
                ' <add key="HtmlTemplate" value="t.htm"/>, matching how LoadConfiguration already
                ' treated Body in memory.
                configurationString = configurationString.Replace("<add key=""Body""", "<add key=""HtmlTemplate""")
                ' The later checks extend this same string, so each later write keeps the rename.
                WriteEncodedFile(configurationFile, configurationString, System.Text.Encoding.UTF8, False, "")
            End If

            ' Если секции не сущетсвует, то создаём её, как совместимость со старыми проектами.
            If configurationString.IndexOf("<Help3") = -1 Then
                ' The empty section goes just before the closing root tag. The search is for
                ' "<Help3" without ">", so a Help3 tag carrying attributes also counts as present.
                configurationString = configurationString.Replace("</configuration>", "  <Help3>" & Environment.NewLine & _
                                                                        "  </Help3>" & Environment.NewLine & "</configuration>")

                WriteEncodedFile(configurationFile, configurationString, System.Text.Encoding.UTF8, False, "")
            End If

            ' Если секции не сущетсвует, то создаём её, как совместимость со старыми проектами. Для секции Chm2Word.
            If configurationString.IndexOf("<Chm2Word>") = -1 Then
                ' This check needs the exact "<Chm2Word>" tag. When both sections are missing, the
                ' file ends with Help3 followed by Chm2Word, because this Replace works on the
                ' string that already holds Help3.
                configurationString = configurationString.Replace("</configuration>", "  <Chm2Word>" & Environment.NewLine & _
                                                                        "  </Chm2Word>" & Environment.NewLine & "</configuration>")

                WriteEncodedFile(configurationFile, configurationString, System.Text.Encoding.UTF8, False, "")
            End If

            ' The helper is opened only after the text edits are on disk, so it sees the sections
            ' just added.
            Dim settings = New EvlevikRetail.Common.XML.AppSettings(configurationFile, True, "", "Collection")

            ' Запись в секции "Collection".
            settings.APPSETTINGS_ELEMENT = "configuration//Collection"
            ' APPSETTINGS_ELEMENT picks the section that each Update works in and stays in force
            ' until the next assignment, so each group of Updates must follow its own assignment.
            settings.Update("ChmCollectionSortList", Project.ChmCollectionSortList)

            ' Далее работаем с секцией "Decompilation"
            settings.APPSETTINGS_ELEMENT = "configuration//Decompilation"
            ' Booleans are written with CStr, giving "True" or "False", which CBool reads back on
            ' the next load.
            settings.Update("HxsCompilation", CStr(Project.HxsCompilation))

            ' Если ключа не сущетсвует, то создаём его, как совместимость со старыми проектами.
            settings.APPSETTINGS_ELEMENT = "configuration//Chm2Word"
            Try
                settings.Update("IsOpenWordFile", CStr(Project.IsOpenWordFile))
            Catch ex As Exception
                ' An exception from Update is taken to mean the key is absent. Add then needs the
                ' section path in SectionElement, set to the same path as APPSETTINGS_ELEMENT. The
                ' Chm2Word section itself is ensured by the text migration above.
                settings.SectionElement = "configuration//Chm2Word"
                settings.Add("IsOpenWordFile", CStr(Project.IsOpenWordFile), "", "")
            End Try
            Try
                settings.Update("RegexFile", Project.RegexFile)
            Catch ex As Exception
                settings.SectionElement = "configuration//Chm2Word"
                settings.Add("RegexFile", Project.RegexFile, "", "")
            End Try
            Try
                settings.Update("AfterDeCompile", Project.ProgramAfterDeCompile)
            Catch ex As Exception
                settings.SectionElement = "configuration//Chm2Word"
                settings.Add("AfterDeCompile", Project.ProgramAfterDeCompile, "", "")
            End Try

            ' Далее будет рабочая секция, нужно сделать явное присваивление секции.
            settings.APPSETTINGS_ELEMENT = "configuration//ProjectSettings"
            ' These Updates have no Add fallback. If one of these keys is missing, the whole save
            ' stops, nothing from settings is saved, and IsDirty stays set.
            settings.Update("FileFolder", Project.FileFolder)
            settings.Update("Filter", Project.Filter)
            settings.Update("ProjectPath", Project.ProjectPath)
            settings.Update("ChmCaption", Project.ChmCaption)
            settings.Update("FolderName", Project.FolderName)
            settings.Update("OpenHelp", CStr(Project.OpenHelp))
            settings.Update("TypeCompiledHelp", Project.TypeCompiledHelp)
            settings.Update("LangId", Project.LangId)
            settings.Update("NavigationImagesPath", Project.NavigationImagesPath)
            settings.Update("CssFile", Project.CssFile)
            settings.Update("ActiveTabPage", Project.ActiveTabPage)
            settings.Update("RegexSkipFolders", Project.RegexSkipFolders)

            ' Далее работаем с секцией "Html Help"
            settings.APPSETTINGS_ELEMENT = "configuration//HtmlHelp"
            ' HtmlHelp keys from startPages to BookTypeHtml must already exist; only
            ' HhpMainLineEnd and SiteMap below are created when missing.
            settings.Update("startPages", Project.startPages)
            settings.Update("defaultPage", Project.defaultPage)
            settings.Update("homePage", Project.homePage)
            settings.Update("Jump1Text", Project.Jump1Text)
            settings.Update("Jump1Url", Project.Jump1Url)
            settings.Update("Jump2Text", Project.Jump2Text)
            settings.Update("Jump2Url", Project.Jump2Url)
            settings.Update("BookType", CStr(Project.BookType))
            settings.Update("BookTypeHtml", CStr(Project.BookTypeHtml))

            ' Если нужного ключа нет, то создаём его.
            Try
                settings.Update("HhpMainLineEnd", Project.HhpMainLineEnd)
            Catch ex As Exception
                settings.SectionElement = "configuration//HtmlHelp"
                settings.Add("HhpMainLineEnd", Project.HhpMainLineEnd, "", "")
            End Try

            ' Если нужного ключа нет, то создаём его.
            Try
                settings.Update("SiteMap", Project.SiteMap)
            Catch ex As Exception
                settings.SectionElement = "configuration//HtmlHelp"
                settings.Add("SiteMap", Project.SiteMap, "", "")
            End Try


            ' Далее будет рабочая секция, нужно сделать явное присваивление секции.
            settings.APPSETTINGS_ELEMENT = "configuration//Word2Help"
            ' Only ProgramBeforeWord2Html has an Add fallback in this section; the five keys after
            ' it must already be in the file.
            Try
                settings.Update("ProgramBeforeWord2Html", Project.ProgramBeforeWord2Html)
            Catch ex As Exception
                settings.SectionElement = "configuration//Word2Help"
                settings.Add("ProgramBeforeWord2Html", Project.ProgramBeforeWord2Html, "", "")
            End Try
            settings.Update("ProgramAfterWord2Html", Project.ProgramAfterWord2Html)
            settings.Update("ProgramAfterHtml2Htmls", Project.ProgramAfterHtml2Htmls)
            ' Written under ProgramAfterBackHomeNext, the same key that LoadConfiguration reads
            ' into ProgramAfterBackHome.
            settings.Update("ProgramAfterBackHomeNext", Project.ProgramAfterBackHome)
            settings.Update("ProgramAfterBuildChmFiles", Project.ProgramAfterBuildChmFiles)
            settings.Update("ProgramAfterChmCompilation", Project.ProgramAfterChmCompilation)


            ' Далее будет рабочая секция, нужно сделать явное присваивление секции.
            settings.APPSETTINGS_ELEMENT = "configuration//WordHtmlToHtmls"
            settings.Update("HeaderNavigation", Project.HeaderNavigation)
            settings.Update("FooterNavigation", Project.FooterNavigation)
            Try
                ' Integer settings are turned into text with CStr, so 12 is stored as "12", which
                ' CInt reads back on load.
                settings.Update("LengthFileName", CStr(Project.LengthFileName))
            Catch ex As Exception
                settings.SectionElement = "configuration//WordHtmlToHtmls"
                settings.Add("LengthFileName", CStr(Project.LengthFileName), "", "")
            End Try
            Try
                settings.Update("PageCoding", CStr(Project.PageCoding))
            Catch ex As Exception
                settings.SectionElement = "configuration//WordHtmlToHtmls"
                settings.Add("PageCoding", CStr(Project.PageCoding), "", "")
            End Try
            settings.Update("AliasHhp", CStr(Project.AliasHhp))
            Try
                settings.Update("SpanTag", CStr(Project.SpanTag))
            Catch ex As Exception
                settings.SectionElement = "configuration//WordHtmlToHtmls"
                settings.Add("SpanTag", CStr(Project.SpanTag), "", "")
            End Try
            Try
                settings.Update("LengthNodeName", CStr(Project.LengthNodeName))
            Catch ex As Exception
                settings.SectionElement = "configuration//WordHtmlToHtmls"
                settings.Add("LengthNodeName", CStr(Project.LengthNodeName), "", "")
            End Try
            Try
                settings.Update("SpaceReplace", Project.SpaceReplace)
            Catch ex As Exception
                settings.SectionElement = "configuration//WordHtmlToHtmls"
                settings.Add("SpaceReplace", Project.SpaceReplace, "", "")
            End Try
            Try
                settings.Update("ThumbHeight", Project.ThumbHeight)
            Catch ex As Exception
                settings.SectionElement = "configuration//WordHtmlToHtmls"
                ' A missing ThumbHeight is created with "75" rather than Project.ThumbHeight. The
                ' project value reaches the file only on a later save, when Update finds the key.
                settings.Add("ThumbHeight", "75", "", "")
            End Try

            ' Создаём тэг если его нет, для старых проектов.
            Try
                settings.Update("HtmlTemplate", Project.HtmlTemplate)
            Catch ex As Exception
                settings.SectionElement = "configuration//WordHtmlToHtmls"
                ' A missing HtmlTemplate is created empty. A value held in Project at that moment
                ' is written only by the next save.
                settings.Add("HtmlTemplate", "", "", "")
            End Try

            ' Создаём тэг если его нет, для старых проектов.
            Try
                settings.Update("StyleReplacement", Project.StyleReplacement)
            Catch ex As Exception
                settings.SectionElement = "configuration//WordHtmlToHtmls"
                ' Same as HtmlTemplate: the key is created empty, and the project value follows on
                ' the next save.
                settings.Add("StyleReplacement", "", "", "")
            End Try

            ' Далее будет рабочая секция, нужно сделать явное присваивление секции.
            settings.APPSETTINGS_ELEMENT = "configuration//BackHomeNext"
            ' All BackHomeNext keys except Navigation must already exist in the file.
            settings.Update("Next", Project.Next)
            settings.Update("Back", Project.Back)
            settings.Update("Home", Project.Home)
            settings.Update("NextTip", Project.NextTip)
            settings.Update("BackTip", Project.BackTip)
            settings.Update("HomeTip", Project.HomeTip)
            settings.Update("HeaderOn", CStr(Project.HeaderOn))
            settings.Update("FooterOn", CStr(Project.FooterOn))
            settings.Update("HeaderFile", Project.HeaderFile)
            settings.Update("FooterFile", Project.FooterFile)
            settings.Update("RelativePathToCss", Project.RelativePathToCss)
            Try
                settings.Update("Navigation", CStr(Project.Navigation))
            Catch ex As Exception
                settings.SectionElement = "configuration//BackHomeNext"
                settings.Add("Navigation", CStr(Project.Navigation), "", "")
            End Try

            ' Секция Help3: ключи создаются, если их нет.
            settings.APPSETTINGS_ELEMENT = "configuration//Help3"
            ' The migration above guarantees the Help3 section, and each of its four keys is
            ' created when missing, so a file without them gains all four here.
            Try
                settings.Update("Branding", CStr(Project.Branding))
            Catch ex As Exception
                settings.SectionElement = "configuration//Help3"
                settings.Add("Branding", CStr(Project.Branding), "", "")
            End Try
            Try
                settings.Update("Version", Project.Version)
            Catch ex As Exception
                settings.SectionElement = "configuration//Help3"
                settings.Add("Version", Project.Version, "", "")
            End Try
            Try
                settings.Update("Vendor", Project.Vendor)
            Catch ex As Exception
                settings.SectionElement = "configuration//Help3"
                settings.Add("Vendor", Project.Vendor, "", "")
            End Try
            Try
                settings.Update("Product", Project.Product)
            Catch ex As Exception
                settings.SectionElement = "configuration//Help3"
                settings.Add("Product", Project.Product, "", "")
            End Try

            ' Project.IsDirty is cleared only after settings.Save returns without an exception.
            settings.Save()
            Project.IsDirty = False
        Catch ex As Exception
            Dim currMethodName As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Throw New Exception(Strings.ErrorIn & currMethodName & " " & Strings.TTSaveConfiguration & vbNewLine & Strings.ErrorDetails & vbNewLine & _
                                "configurationFile = " & configurationFile.ToString & vbNewLine & _
                                "project = " & Project.ToString & vbNewLine & _
                                Logger.FixIt.ErrorDetails(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Adopts the given project, shows it in the grid and saves it. ConfigurationFile must already
    ''' be set, because this overload takes no path of its own.
    ''' </summary>
    Public Sub SaveConfiguration(ByVal Project As PropertyGrid)
        ' The given project becomes the one this form edits and saves.
        Me.Project = Project
        PropertyGrid1.SelectedObject = Project
        ' Resolves to the String overload, because ConfigurationFile is a String.
        SaveConfiguration(ConfigurationFile)
    End Sub

    ' Обрабатываем кнопку Сохранить 
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            ' Сохраняем проект
            SaveConfiguration(Me.ConfigurationFile)
            ' The message appears only when SaveConfiguration returned normally. A save error goes
            ' to the Catch instead, and the form stays open with its changes.
            MessageBox.Show("Project settings changes have been saved.", "Application Configuration", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Project.IsDirty was already cleared by SaveConfiguration; this sets the form's own
            ' flag.
            Me.IsDirty = False
        Catch ex As Exception
            Dim currMethodName As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Logger.Wrapper.ShowError(Strings.ErrorIn & currMethodName & " " & Strings.TTbtnSave & vbNewLine & Strings.ErrorDetails & Logger.FixIt.ErrorDetails(ex), Constants.MessageType.Error, True, False, True)
        End Try
    End Sub

    '******************************************************************************************************************/
    '*                                          Действия со вкладкой СПРАВКА                                           */
    '******************************************************************************************************************/

    ' Настраиваем справку, подписи и подсказки кнопок
    Private Sub PrepareHelp()
        ' Sets help navigation, captions and tooltips for the controls. The empty Catch means that
        ' a failure partway through leaves the remaining controls with their designer settings and
        ' reports nothing.
        Try
            ' Прописываем кнопочки и оформляем их в кнопки системного стиля с надписями.
            HelpProvider.SetHelpNavigator(Me, HelpNavigator.TableOfContents)
            ' F1 on the grid or the path box opens the help index at the keyword from
            ' Strings.TTPropertyGrid; F1 elsewhere on the form opens the table of contents.
            HelpProvider.SetHelpKeyword(Me.PropertyGrid1, Strings.TTPropertyGrid)
            HelpProvider.SetHelpNavigator(Me.PropertyGrid1, HelpNavigator.KeywordIndex)
            btnLoad.Text = Strings.btnLoad
            ToolTip.SetToolTip(btnLoad, Strings.TTbtnLoad)
            btnLoad.FlatStyle = System.Windows.Forms.FlatStyle.System
            btnClose.Text = Strings.btnClose
            ToolTip.SetToolTip(btnClose, Strings.TTbtnClose)
            btnClose.FlatStyle = System.Windows.Forms.FlatStyle.System
            btnSave.Text = Strings.btnSave
            ToolTip.SetToolTip(btnSave, Strings.TTbtnSave)
            btnSave.FlatStyle = System.Windows.Forms.FlatStyle.System
            ' Placeholder text. The Load handler replaces it with the path only when that file
            ' exists.
            txtConfigFile.Text = Strings.txtConfigFile
            ToolTip.SetToolTip(txtConfigFile, Strings.TTtxtConfigFile)

            HelpProvider.SetHelpKeyword(Me.txtConfigFile, Strings.TTPropertyGrid)
            HelpProvider.SetHelpNavigator(Me.txtConfigFile, HelpNavigator.KeywordIndex)
        Catch ex As Exception

        End Try
    End Sub

    ' Обрабатываем кнопку Закрыть
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' When the result from the MessageBox is yes, the project is saved and the form closes. 
        ' When you click no, the form closes without saving; cancel does nothing.
        If Project.IsDirty Then
            Dim result As DialogResult
            result = MessageBox.Show("Save Application Configuration changes before closing?", "Application Configuration", _
                    MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If result = DialogResult.Yes Then
                ' A failed save shows the error, and the form stays open with its unsaved changes.
                Try
                    SaveConfiguration(Me.ConfigurationFile)
                    ' A successful save has cleared Project.IsDirty, so the Closed handler that
                    ' follows Close does not prompt again.
                    Me.Close()
                Catch ex As Exception
                    Dim currMethodName As String = System.Reflection.MethodBase.GetCurrentMethod().Name
                    Logger.Wrapper.ShowError(Strings.ErrorIn & currMethodName & " " & Strings.TTbtnClose & vbNewLine & Strings.ErrorDetails & Logger.FixIt.ErrorDetails(ex), Constants.MessageType.Error, True, False, True)
                End Try
            ElseIf result = DialogResult.No Then
                ' Clearing the flag before Close keeps the Closed handler from asking the same
                ' question a second time.
                Project.IsDirty = False
                Me.Close()
            End If
        Else
            Me.Close()
        End If
    End Sub

    ' Событие срабатывает если FrmPropertyGrid закрывается
    Private Sub frmPropertyGrid_Close(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
        ' When the result from the MessageBox is yes, the project is saved. 
        ' When you click no, the changes are discarded.
        If Me.Project.IsDirty Then
            ' Closed fires after the form has closed, so the question offers only Yes and No and
            ' there is nothing left to cancel.
            Dim result As DialogResult
            result = MessageBox.Show("Save Application Configuration changes before closing?", "Application Configuration", _
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If result = DialogResult.Yes Then
                Try
                    SaveConfiguration(Me.ConfigurationFile)
                    Me.Close()
                Catch ex As Exception
                    Dim currMethodName As String = System.Reflection.MethodBase.GetCurrentMethod().Name
                    ' Here the form is already closed, so a failed save can only be reported.
                    Logger.Wrapper.ShowError(Strings.ErrorIn & currMethodName & " " & Strings.TTbtnClose & vbNewLine & Strings.ErrorDetails & Logger.FixIt.ErrorDetails(ex), Constants.MessageType.Error, True, False, True)
                End Try
            ElseIf result = DialogResult.No Then
                Project.IsDirty = False
                Me.Close()
            End If
        Else
            Try
                Me.Close()
            Catch : End Try
        End If
    End Sub

    ' Обрабатываем кнопку Загрузить
    Private Sub btnLoad_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLoad.Click
        ' Lets the user pick another project file and shows it in the grid. LoadConfiguration
        ' fills the existing Project, so keys missing from the new file keep the previous file's
        ' values. Loading also saves the file, so Project.IsDirty ends cleared.
        Dim OpenFileDialog1 As New OpenFileDialog()
        Try
            OpenFileDialog1.Filter = "project files (*.1ch)|*.1ch|All files (*.*)|*.*"
            ' RestoreDirectory puts the process's current directory back after the dialog closes,
            ' so later relative paths do not depend on the folder the user browsed to.
            OpenFileDialog1.RestoreDirectory = True
            If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Me.ConfigurationFile = OpenFileDialog1.FileName
                Project = LoadConfiguration(ConfigurationFile)
                ' The object reference is unchanged, so Refresh is what makes the grid redraw with
                ' the values just read.
                PropertyGrid1.SelectedObject = Project
                PropertyGrid1.Refresh()
                txtConfigFile.Text = Me.ConfigurationFile
            End If
        Catch ex As Exception
            Dim currMethodName As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Logger.Wrapper.ShowError(Strings.ErrorIn & currMethodName & " " & Strings.TTbtnLoad & vbNewLine & Strings.ErrorDetails & Logger.FixIt.ErrorDetails(ex), Constants.MessageType.Error, True, False, True)
        End Try
    End Sub

    ' Обрабатываем текстовое поле имени конфигурационного файла
    Private Sub txtConfigFile_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtConfigFile.DoubleClick
        Try
            ' Only an existing file is opened, so double-clicking the placeholder text opens
            ' nothing unless a file by that name exists.
            If System.IO.File.Exists(txtConfigFile.Text) Then
                EvlevikRetail.Common.Shell.Utils.ShowInNotepad(txtConfigFile.Text)
            End If
        Catch ex As Exception
            Dim currMethodName As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Logger.Wrapper.ShowError(Strings.ErrorIn & currMethodName & " " & Strings.TTtxtConfigFile & vbNewLine & Strings.ErrorDetails & Logger.FixIt.ErrorDetails(ex), Constants.MessageType.Error, True, False, True)
        End Try
    End Sub

End Class
