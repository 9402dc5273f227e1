''' <summary>
''' Holds English interface text as public shared fields: error-message prefixes, plus captions and
''' matching TT-prefixed tooltips for the main form's controls and actions.
''' </summary>
Public Class StringsEn

    ''' <summary>
    ''' These fields are not ReadOnly, so any code can reassign them at run time.
    ''' </summary>
    Public Shared ErrorIn As String = "Error in "
    Public Shared Errors As String = "Error! "
    Public Shared ErrorDetails As String = "the data at the moment of a error "

    'Main
    Public Shared btnLoad As String = "..."
    Public Shared TTbtnLoad As String = "Load config file"
    Public Shared btnClose As String = "&Exit"
    Public Shared TTbtnClose As String = "To close the application with check that there were changes"
    Public Shared btnSave As String = "&Save"
    Public Shared TTbtnSave As String = "Save config file"
    Public Shared txtConfigFile As String = ""
    Public Shared TTtxtConfigFile As String = "This file will open in notepad at DoubleClique"
    Public Shared TTLoadConfiguration As String = "Load the Xml Configuration document and populate our project"
    Public Shared TTSaveConfiguration As String = "Save config file"
    Public Shared TTfrmPropertyGrid_Load As String = "Form load"
    Public Shared TTPropertyGrid As String = "Work with project file"

End Class
