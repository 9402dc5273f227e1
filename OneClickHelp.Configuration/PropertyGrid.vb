Imports System.ComponentModel
Imports System.Drawing.Design

''' <summary>
''' The settings of one project file, shown in the editor's grid and handed to the library. The
''' categories are the sections of the file; every change sets IsDirty.
''' </summary>
Public Class PropertyGrid

    ''' <summary>
    ''' True once a value has changed since the project was loaded or saved.
    ''' </summary>
    <Browsable(False)>
    Public Property IsDirty As Boolean

    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so a fresh project reads back "" from the
    ''' getter; every String field in this class follows the same rule.
    ''' </summary>
    Private _chmCollectionSortList As String = ""
    <Category("Collection")>
    Public Property ChmCollectionSortList As String
        Get
            Return _chmCollectionSortList
        End Get
        Set(ByVal value As String)
            ' The setter stores any value, Nothing included, without comparing it to the old one,
            ' so assigning "a,b" twice in a row still marks the project as changed.
            _chmCollectionSortList = value
            ' Every setter in this class only ever sets IsDirty to True; nothing here sets it back
            ' to False, so anything that fills the object through these setters leaves it True
            ' until it is cleared from outside.
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Booleans here carry no initializer and start as False, the Visual Basic default, so a
    ''' project that never sets this flag keeps it off.
    ''' </summary>
    Private _hxsCompilation As Boolean
    ''' <summary>
    ''' Category only decides which heading of the grid shows the property; it has no effect on how
    ''' the value is stored or read.
    ''' </summary>
    <Category("Decompilation")>
    Public Property HxsCompilation As Boolean
        Get
            Return _hxsCompilation
        End Get
        Set(ByVal value As Boolean)
            _hxsCompilation = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Starts False, like every Boolean field in this class.
    ''' </summary>
    Private _isOpenWordFile As Boolean
    <Category("Chm2Word")>
    Public Property IsOpenWordFile As Boolean
        Get
            Return _isOpenWordFile
        End Get
        Set(ByVal value As Boolean)
            _isOpenWordFile = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' The Editor attribute puts a "..." button on this row that opens FilesEditor; a value picked
    ''' there still goes through this setter, so IsDirty is set just as for typed text.
    ''' </summary>
    Private _regexFile As String = ""
    <Category("Chm2Word")> <Editor(GetType(FilesEditor), GetType(UITypeEditor))>
    Public Property RegexFile As String
        Get
            Return _regexFile
        End Get
        Set(ByVal value As String)
            _regexFile = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Holds a path as plain text; nothing here checks that the file exists or is a program.
    ''' </summary>
    Private _programAfterDeCompile As String = ""
    <Category("Chm2Word")> <Editor(GetType(FilesEditor), GetType(UITypeEditor))>
    Public Property ProgramAfterDeCompile As String
        Get
            Return _programAfterDeCompile
        End Get
        Set(ByVal value As String)
            _programAfterDeCompile = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Edited through FilesEditor like the other path properties that carry that attribute.
    ''' </summary>
    Private _fileFolder As String = ""
    <Category("ProjectSettings")> <Editor(GetType(FilesEditor), GetType(UITypeEditor))>
    Public Property FileFolder As String
        Get
            Return _fileFolder
        End Get
        Set(ByVal value As String)
            _fileFolder = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Stored exactly as typed; its syntax is not checked here.
    ''' </summary>
    Private _filter As String = ""
    <Category("ProjectSettings")>
    Public Property Filter As String
        Get
            Return _filter
        End Get
        Set(ByVal value As String)
            _filter = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' FoldersEditor is used instead of FilesEditor, so the "..." button opens the folder picker
    ''' described in Folders rather than a file dialog.
    ''' </summary>
    Private _projectPath As String = ""
    <Category("ProjectSettings")> <Editor(GetType(FoldersEditor), GetType(UITypeEditor))>
    Public Property ProjectPath As String
        Get
            Return _projectPath
        End Get
        Set(ByVal value As String)
            ' A trailing backslash or a relative path is kept as given; the setter does no
            ' normalisation.
            _projectPath = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Free text; an empty caption is a valid stored value.
    ''' </summary>
    Private _chmCaption As String = ""
    <Category("ProjectSettings")>
    Public Property ChmCaption As String
        Get
            Return _chmCaption
        End Get
        Set(ByVal value As String)
            _chmCaption = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Edited through FilesEditor, so its "..." button offers a file dialog, not the folder picker.
    ''' </summary>
    Private _folderName As String = ""
    <Category("ProjectSettings")> <Editor(GetType(FilesEditor), GetType(UITypeEditor))>
    Public Property FolderName As String
        Get
            Return _folderName
        End Get
        Set(ByVal value As String)
            _folderName = value
            IsDirty = True
        End Set
    End Property

    Private _openHelp As Boolean
    <Category("ProjectSettings")>
    Public Property OpenHelp As Boolean
        Get
            Return _openHelp
        End Get
        Set(ByVal value As Boolean)
            _openHelp = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' A plain String, so any text is accepted; the grid offers no fixed list of values for it.
    ''' </summary>
    Private _typeCompiledHelp As String = ""
    <Category("ProjectSettings")>
    Public Property TypeCompiledHelp As String
        Get
            Return _typeCompiledHelp
        End Get
        Set(ByVal value As String)
            _typeCompiledHelp = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' The TypeConverter attribute makes the grid convert between the shown text and the value
    ''' through the LangId type, while the stored value stays a String.
    ''' </summary>
    Private _langId As String = ""
    <Category("ProjectSettings")> <TypeConverter(GetType(LangId))>
    Public Property LangId As String
        Get
            Return _langId
        End Get
        Set(ByVal value As String)
            ' Whatever the converter hands back is stored unchanged.
            _langId = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Edited with the folder picker, like ProjectPath.
    ''' </summary>
    Private _navigationImagesPath As String = ""
    <Category("ProjectSettings")> <Editor(GetType(FoldersEditor), GetType(UITypeEditor))>
    Public Property NavigationImagesPath As String
        Get
            Return _navigationImagesPath
        End Get
        Set(ByVal value As String)
            _navigationImagesPath = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Holds the path of the style sheet, not its contents.
    ''' </summary>
    Private _cssFile As String = ""
    <Category("ProjectSettings")> <Editor(GetType(FilesEditor), GetType(UITypeEditor))>
    Public Property CssFile As String
        Get
            Return _cssFile
        End Get
        Set(ByVal value As String)
            _cssFile = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Kept as text; nothing here ties it to an existing tab page.
    ''' </summary>
    Private _activeTabPage As String = ""
    <Category("ProjectSettings")>
    Public Property ActiveTabPage As String
        Get
            Return _activeTabPage
        End Get
        Set(ByVal value As String)
            _activeTabPage = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Stored as plain text; a malformed pattern is accepted by this setter without any check.
    ''' </summary>
    Private _regexSkipFolders As String = ""
    <Category("ProjectSettings")>
    Public Property RegexSkipFolders As String
        Get
            Return _regexSkipFolders
        End Get
        Set(ByVal value As String)
            _regexSkipFolders = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' HelpWare's constructor takes its start pages as a separate argument instead of reading this
    ''' property from the Properties object it receives.
    ''' </summary>
    Private _startPages As String = ""
    <Category("HtmlHelp")>
    Public Property startPages As String
        Get
            Return _startPages
        End Get
        Set(ByVal value As String)
            _startPages = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' HelpWare reads this only when its own default topic argument is empty; with defaultPage set
    ''' to "index.htm" it keeps the name only if File.Exists finds it under the converted project
    ''' folder, and otherwise the topic becomes "".
    ''' </summary>
    Private _defaultPage As String = ""
    <Category("HtmlHelp")>
    Public Property defaultPage As String
        Get
            Return _defaultPage
        End Get
        Set(ByVal value As String)
            _defaultPage = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' HelpWare uses this when its home page argument is empty, falls back to the already checked
    ''' default topic when this is empty too, and drops a name whose file is missing under the
    ''' project folder.
    ''' </summary>
    Private _homePage As String = ""
    <Category("HtmlHelp")>
    Public Property homePage As String
        Get
            Return _homePage
        End Get
        Set(ByVal value As String)
            _homePage = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Jump1Text and Jump1Url are separate strings; nothing here requires both to be filled
    ''' together.
    ''' </summary>
    Private _jump1Text As String = ""
    <Category("HtmlHelp")>
    Public Property Jump1Text As String
        Get
            Return _jump1Text
        End Get
        Set(ByVal value As String)
            _jump1Text = value
            IsDirty = True
        End Set
    End Property

    Private _jump1Url As String = ""
    <Category("HtmlHelp")>
    Public Property Jump1Url As String
        Get
            Return _jump1Url
        End Get
        Set(ByVal value As String)
            _jump1Url = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' The second jump works the same way: its text and URL are set independently.
    ''' </summary>
    Private _jump2Text As String = ""
    <Category("HtmlHelp")>
    Public Property Jump2Text As String
        Get
            Return _jump2Text
        End Get
        Set(ByVal value As String)
            _jump2Text = value
            IsDirty = True
        End Set
    End Property

    Private _jump2Url As String = ""
    <Category("HtmlHelp")>
    Public Property Jump2Url As String
        Get
            Return _jump2Url
        End Get
        Set(ByVal value As String)
            _jump2Url = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Set independently of BookTypeHtml, so both flags can be True at the same time.
    ''' </summary>
    Private _bookType As Boolean
    <Category("HtmlHelp")>
    Public Property BookType As Boolean
        Get
            Return _bookType
        End Get
        Set(ByVal value As Boolean)
            _bookType = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' The class does not enforce that only one of BookType and BookTypeHtml is on.
    ''' </summary>
    Private _bookTypeHtml As Boolean
    <Category("HtmlHelp")>
    Public Property BookTypeHtml As Boolean
        Get
            Return _bookTypeHtml
        End Get
        Set(ByVal value As Boolean)
            _bookTypeHtml = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Stored as typed and empty by default.
    ''' </summary>
    Private _hhpMainLineEnd As String = ""
    <Category("HtmlHelp")>
    Public Property HhpMainLineEnd As String
        Get
            Return _hhpMainLineEnd
        End Get
        Set(ByVal value As String)
            _hhpMainLineEnd = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Empty by default; any text is kept as given.
    ''' </summary>
    Private _siteMap As String = ""
    <Category("HtmlHelp")>
    Public Property SiteMap As String
        Get
            Return _siteMap
        End Get
        Set(ByVal value As String)
            _siteMap = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' One of several Word2Help paths that all use the file picker; each is an independent string
    ''' and any of them may stay empty.
    ''' </summary>
    Private _programBeforeWord2Html As String = ""
    <Category("Word2Help")> <Editor(GetType(FilesEditor), GetType(UITypeEditor))>
    Public Property ProgramBeforeWord2Html As String
        Get
            Return _programBeforeWord2Html
        End Get
        Set(ByVal value As String)
            _programBeforeWord2Html = value
            IsDirty = True
        End Set
    End Property

    Private _programAfterWord2Html As String = ""
    <Category("Word2Help")> <Editor(GetType(FilesEditor), GetType(UITypeEditor))>
    Public Property ProgramAfterWord2Html As String
        Get
            Return _programAfterWord2Html
        End Get
        Set(ByVal value As String)
            _programAfterWord2Html = value
            IsDirty = True
        End Set
    End Property

    Private _programAfterHtml2Htmls As String = ""
    <Category("Word2Help")> <Editor(GetType(FilesEditor), GetType(UITypeEditor))>
    Public Property ProgramAfterHtml2Htmls As String
        Get
            Return _programAfterHtml2Htmls
        End Get
        Set(ByVal value As String)
            _programAfterHtml2Htmls = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Like the other program paths, stored without checking that the file exists.
    ''' </summary>
    Private _programAfterBackHome As String = ""
    <Category("Word2Help")> <Editor(GetType(FilesEditor), GetType(UITypeEditor))>
    Public Property ProgramAfterBackHome As String
        Get
            Return _programAfterBackHome
        End Get
        Set(ByVal value As String)
            _programAfterBackHome = value
            IsDirty = True
        End Set
    End Property

    Private _programAfterBuildChmFiles As String = ""
    <Category("Word2Help")> <Editor(GetType(FilesEditor), GetType(UITypeEditor))>
    Public Property ProgramAfterBuildChmFiles As String
        Get
            Return _programAfterBuildChmFiles
        End Get
        Set(ByVal value As String)
            _programAfterBuildChmFiles = value
            IsDirty = True
        End Set
    End Property

    Private _programAfterChmCompilation As String = ""
    <Category("Word2Help")> <Editor(GetType(FilesEditor), GetType(UITypeEditor))>
    Public Property ProgramAfterChmCompilation As String
        Get
            Return _programAfterChmCompilation
        End Get
        Set(ByVal value As String)
            _programAfterChmCompilation = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Free text, empty by default; HeaderOn and FooterOn in BackHomeNext are separate flags and do
    ''' not depend on it.
    ''' </summary>
    Private _headerNavigation As String = ""
    <Category("WordHtmlToHtmls")>
    Public Property HeaderNavigation As String
        Get
            Return _headerNavigation
        End Get
        Set(ByVal value As String)
            _headerNavigation = value
            IsDirty = True
        End Set
    End Property

    Private _footerNavigation As String = ""
    <Category("WordHtmlToHtmls")>
    Public Property FooterNavigation As String
        Get
            Return _footerNavigation
        End Get
        Set(ByVal value As String)
            _footerNavigation = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' An Integer starting at 0; the setter stores any value, zero or negative included, without a
    ''' range check.
    ''' </summary>
    Private _lengthFileName As Integer
    <Category("WordHtmlToHtmls")>
    Public Property LengthFileName As Integer
        Get
            Return _lengthFileName
        End Get
        Set(ByVal value As Integer)
            _lengthFileName = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Starts False.
    ''' </summary>
    Private _pageCoding As Boolean
    <Category("WordHtmlToHtmls")>
    Public Property PageCoding As Boolean
        Get
            Return _pageCoding
        End Get
        Set(ByVal value As Boolean)
            _pageCoding = value
            IsDirty = True
        End Set
    End Property

    Private _aliasHhp As Boolean
    <Category("WordHtmlToHtmls")>
    Public Property AliasHhp As Boolean
        Get
            Return _aliasHhp
        End Get
        Set(ByVal value As Boolean)
            _aliasHhp = value
            IsDirty = True
        End Set
    End Property

    Private _spanTag As Boolean
    <Category("WordHtmlToHtmls")>
    Public Property SpanTag As Boolean
        Get
            Return _spanTag
        End Get
        Set(ByVal value As Boolean)
            _spanTag = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Like LengthFileName, it starts at 0 and accepts any Integer.
    ''' </summary>
    Private _lengthNodeName As Integer
    <Category("WordHtmlToHtmls")>
    Public Property LengthNodeName As Integer
        Get
            Return _lengthNodeName
        End Get
        Set(ByVal value As Integer)
            _lengthNodeName = value
            IsDirty = True
        End Set
    End Property

    Private _spaceReplace As String = ""
    <Category("WordHtmlToHtmls")>
    Public Property SpaceReplace As String
        Get
            Return _spaceReplace
        End Get
        Set(ByVal value As String)
            _spaceReplace = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Kept as a string, so "120" and "120px" are both accepted; nothing here parses it as a
    ''' number.
    ''' </summary>
    Private _thumbHeight As String = ""
    <Category("WordHtmlToHtmls")>
    Public Property ThumbHeight As String
        Get
            Return _thumbHeight
        End Get
        Set(ByVal value As String)
            _thumbHeight = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Edited with TextEdit rather than a file or folder picker.
    ''' </summary>
    Private _htmlTemplate As String = ""
    <Category("WordHtmlToHtmls")> <Editor(GetType(TextEdit), GetType(UITypeEditor))>
    Public Property HtmlTemplate As String
        Get
            Return _htmlTemplate
        End Get
        Set(ByVal value As String)
            ' The field is written first and the same value is then copied to
            ' TextEdit.HtmlTemplate on every set, so that member holds the last template assigned
            ' through any PropertyGrid; this is the only setter here with an effect outside its
            ' own object.
            _htmlTemplate = value
            TextEdit.HtmlTemplate = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Stored as typed; its format is not checked.
    ''' </summary>
    Private _styleReplacement As String = ""
    <Category("WordHtmlToHtmls")>
    Public Property StyleReplacement As String
        Get
            Return _styleReplacement
        End Get
        Set(ByVal value As String)
            _styleReplacement = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' The brackets are needed because Next is a Visual Basic keyword; callers write obj.Next after
    ''' a dot, or obj.[Next] elsewhere.
    ''' </summary>
    Private _next As String = ""
    <Category("BackHomeNext")>
    Public Property [Next] As String
        Get
            Return _next
        End Get
        Set(ByVal value As String)
            _next = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Back, Home and their tips are plain strings with "" as their default.
    ''' </summary>
    Private _back As String = ""
    <Category("BackHomeNext")>
    Public Property Back As String
        Get
            Return _back
        End Get
        Set(ByVal value As String)
            _back = value
            IsDirty = True
        End Set
    End Property

    Private _home As String = ""
    <Category("BackHomeNext")>
    Public Property Home As String
        Get
            Return _home
        End Get
        Set(ByVal value As String)
            _home = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Tip texts are kept apart from the button texts, so a tip can be set while its label stays
    ''' empty.
    ''' </summary>
    Private _nextTip As String = ""
    <Category("BackHomeNext")>
    Public Property NextTip As String
        Get
            Return _nextTip
        End Get
        Set(ByVal value As String)
            _nextTip = value
            IsDirty = True
        End Set
    End Property

    Private _backTip As String = ""
    <Category("BackHomeNext")>
    Public Property BackTip As String
        Get
            Return _backTip
        End Get
        Set(ByVal value As String)
            _backTip = value
            IsDirty = True
        End Set
    End Property

    Private _homeTip As String = ""
    <Category("BackHomeNext")>
    Public Property HomeTip As String
        Get
            Return _homeTip
        End Get
        Set(ByVal value As String)
            _homeTip = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Navigation, HeaderOn and FooterOn are independent flags, each False by default.
    ''' </summary>
    Private _navigation As Boolean
    <Category("BackHomeNext")>
    Public Property Navigation As Boolean
        Get
            Return _navigation
        End Get
        Set(ByVal value As Boolean)
            _navigation = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' The class does not tie HeaderOn to HeaderFile being set; either can change without the
    ''' other.
    ''' </summary>
    Private _headerOn As Boolean
    <Category("BackHomeNext")>
    Public Property HeaderOn As Boolean
        Get
            Return _headerOn
        End Get
        Set(ByVal value As Boolean)
            _headerOn = value
            IsDirty = True
        End Set
    End Property

    Private _footerOn As Boolean
    <Category("BackHomeNext")>
    Public Property FooterOn As Boolean
        Get
            Return _footerOn
        End Get
        Set(ByVal value As Boolean)
            _footerOn = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Edited with the file picker; it stays empty by default even when HeaderOn is True.
    ''' </summary>
    Private _headerFile As String = ""
    <Category("BackHomeNext")> <Editor(GetType(FilesEditor), GetType(UITypeEditor))>
    Public Property HeaderFile As String
        Get
            Return _headerFile
        End Get
        Set(ByVal value As String)
            _headerFile = value
            IsDirty = True
        End Set
    End Property

    Private _footerFile As String = ""
    <Category("BackHomeNext")> <Editor(GetType(FilesEditor), GetType(UITypeEditor))>
    Public Property FooterFile As String
        Get
            Return _footerFile
        End Get
        Set(ByVal value As String)
            _footerFile = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Kept as given; nothing here checks that the path is really relative.
    ''' </summary>
    Private _relativePathToCss As String = ""
    <Category("BackHomeNext")>
    Public Property RelativePathToCss As String
        Get
            Return _relativePathToCss
        End Get
        Set(ByVal value As String)
            _relativePathToCss = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Starts False.
    ''' </summary>
    Private _branding As Boolean
    <Category("Help3")>
    Public Property Branding As Boolean
        Get
            Return _branding
        End Get
        Set(ByVal value As Boolean)
            _branding = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' A string, so no version format is enforced.
    ''' </summary>
    Private _version As String = ""
    <Category("Help3")>
    Public Property Version As String
        Get
            Return _version
        End Get
        Set(ByVal value As String)
            _version = value
            IsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Vendor and Product default to "" and are set independently of each other.
    ''' </summary>
    Private _vendor As String = ""
    <Category("Help3")>
    Public Property Vendor As String
        Get
            Return _vendor
        End Get
        Set(ByVal value As String)
            _vendor = value
            IsDirty = True
        End Set
    End Property

    Private _product As String = ""
    <Category("Help3")>
    Public Property Product As String
        Get
            Return _product
        End Get
        Set(ByVal value As String)
            _product = value
            IsDirty = True
        End Set
    End Property

End Class
