' Supplies fixed user-interface text and a fixed list of language choices for a property editor.
' LangId is a string type converter whose standard values come from one private array, so a
' property grid shows them as a closed drop-down list. Errors and Strings hold only shared,
' writable Russian captions, tooltips and error prefixes, read by other code with no setup call
' needed.
Option Strict On
Option Explicit On

Public Class LangId
    Inherits System.ComponentModel.StringConverter
    ''' <summary>
    ''' Each entry is one whole string, a number followed by a label, and the whole text is the
    ''' value stored in the property.
    ''' </summary>
    Private _LangId() As String = New String() {"1033 English (USA)", "4105 English (Canada)", "1030 Danish", "2057 English (Great Breatn)", "1035 Finnish", _
                                                "1036 French (France)", "1031 German (Germany)", "1037 Hebrew)", "1038 Hungarian)", "1040 Italian (Italy)", "1062 Latvian", _
                                                "1063 Lithuanian", "1044 Norwegian (Bokmal)", "2068 Norwegian (Nynorsk)", "1045 Polish", "1049 Russian (Russian Federation)", _
                                                "1046 Portuguese (Brazil))", "3082 Spanish (International sorting)", "1053 Swedish", "2077 Swedish (Finland)", _
                                                "1054 Thai", "1055 Turkish", "1058 Ukrainian", "1066 Vietnamese"}
    Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
        ' The context is ignored, so every caller gets the same list in array order.
        Return New System.ComponentModel.TypeConverter.StandardValuesCollection(_LangId)
    End Function
    Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Returning True makes the list exclusive, so an editor offers only these entries and free
    ''' text is not accepted.
    ''' </summary>
    Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Return True
    End Function
End Class
Public Class Errors
    Public Shared ErrorPrefix As String = "Ошибка! "
    Public Shared DataErrors As String = "Ошибка в данных! "
End Class
''' <summary>
''' Fields with a TT prefix hold tooltip text that pairs with a caption field of the same base name,
''' such as btnLoad and TTbtnLoad.
''' </summary>
Public Class Strings
    Public Shared ErrorIn As String = "Ошибка в "
    Public Shared Errors As String = "Ошибка! "
    Public Shared ErrorDetails As String = "данные в момент ошибки "
    
    Public Shared btnLoad As String = "..."
    Public Shared TTbtnLoad As String = "Загрузить конфигурационный файл"
    Public Shared btnClose As String = "&Выход"
    Public Shared TTbtnClose As String = "Закрыть приложение с проверкой что были изменения"
    Public Shared btnSave As String = "&Сохранить"
    Public Shared TTbtnSave As String = "Сохранить конфигурационный файл"
    Public Shared txtConfigFile As String = ""
    Public Shared TTtxtConfigFile As String = "При двойном клике в этом поле откроется этот файл в notepad"
    Public Shared TTLoadConfiguration As String = "Загрузить Xml конфигурационный файл и заполнить параметрами"
    Public Shared TTSaveConfiguration As String = "Сохранить конфигурационный файл"

    Public Shared TTfrmPropertyGrid_Load As String = "Загрузка формы"
    Public Shared TTPropertyGrid As String = "Работа с файлом проекта"

End Class
