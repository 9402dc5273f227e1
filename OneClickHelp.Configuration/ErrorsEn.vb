''' <summary>
''' The English counterpart of Errors.
''' </summary>
Public Class ErrorsEn
    Public Shared ErrorPrefix As String = "Error! "
    Public Shared DataErrors As String = "Data error! "
End Class
