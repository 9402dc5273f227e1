' Stand-in for the outside library EvlevikRetail.Common (also named BorlasRetail.Common in older
' files): its logger. Written from the callers in this repository; called members only.

Namespace Global.EvlevikRetail.Common.Logger

    Public Class Constants
        Public Enum MessageType
            Warning
            [Error]
            Error_
            UserError
            ErrorsOnly
            Exclamation
        End Enum

        Public Enum WindowStyle
            Normal
            Hide
        End Enum
    End Class

    Public Class FixIt
        ''' <summary>Message, type and stack of the exception and of each inner one.</summary>
        Public Shared Function ErrorDetails(ByVal ex As Exception) As String
            Dim text As New System.Text.StringBuilder
            Do While ex IsNot Nothing
                text.AppendLine(ex.GetType().FullName & ": " & ex.Message)
                If ex.StackTrace IsNot Nothing Then text.AppendLine(ex.StackTrace)
                ex = ex.InnerException
            Loop
            Return text.ToString
        End Function
    End Class

    Public Class Wrapper
        ''' <summary>The settings file the program was started with.</summary>
        Public Shared appConfigFile As String = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
        ''' <summary>When set, the settings are read from and written to this file instead.</summary>
        Public Shared ProjectFile As String = ""

        ''' <summary>
        ''' Writes the message to the error stream and, when writeLog is set, to the log file in the
        ''' temp folder; shows it in a message box when showDialog is set or the program runs its
        ''' message loop (Application.Run: a window is open), so that console runs and tests only log.
        ''' </summary>
        Public Shared Sub ShowError(ByVal message As String, Optional ByVal type As Constants.MessageType = Constants.MessageType.Error,
                                    Optional ByVal writeLog As Boolean = True, Optional ByVal showDialog As Boolean = False,
                                    Optional ByVal writeConsole As Boolean = True)
            Dim line As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & " [" & type.ToString & "] " & message
            If writeConsole Then Console.Error.WriteLine(line)
            If writeLog Then
                Try
                    System.IO.File.AppendAllText(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "EvlevikRetail.log"), line & Environment.NewLine)
                Catch
                End Try
            End If
            If showDialog OrElse InMessageLoop() Then MessageBox.Show(message, type.ToString)
        End Sub

        ''' <summary>
        ''' True inside Application.Run. Mono's Application.MessageLoop turns False once a modal
        ''' dialog closes, so the call stack tells.
        ''' </summary>
        Private Shared Function InMessageLoop() As Boolean
            Return New StackTrace().GetFrames().Any(Function(frame) frame.GetMethod()?.DeclaringType Is GetType(Application) AndAlso frame.GetMethod().Name = "Run")
        End Function

        Private Shared Function SettingsFile() As String
            If ProjectFile IsNot Nothing AndAlso ProjectFile <> "" Then Return ProjectFile
            Return appConfigFile
        End Function

        Private Shared Function FindAdd(ByVal section As XmlNode, ByVal key As String) As XmlElement
            If section Is Nothing Then Return Nothing
            For Each node As XmlNode In section.SelectNodes("add")
                If node.Attributes("key") IsNot Nothing AndAlso node.Attributes("key").Value = key Then Return CType(node, XmlElement)
            Next
            Return Nothing
        End Function

        ''' <summary>The value of key in the section of the settings file, or Nothing.</summary>
        Public Shared Function GetValueFromAppConfig(ByVal key As String, ByVal section As String) As String
            Dim file As String = SettingsFile()
            If file Is Nothing OrElse Not System.IO.File.Exists(file) Then Return Nothing
            Dim doc As New XmlDocument
            doc.Load(file)
            Dim add As XmlElement = FindAdd(doc.SelectSingleNode("configuration/" & section), key)
            If add Is Nothing Then Return Nothing
            Return add.GetAttribute("value")
        End Function

        ''' <summary>Writes key = value into the section, adding the section, the key or the file when missing.</summary>
        Public Shared Sub SaveValueToAppConfig(ByVal key As String, ByVal value As String, ByVal section As String,
                                               ByVal type As String, ByVal description As String)
            Dim file As String = SettingsFile()
            If file Is Nothing OrElse file = "" Then Exit Sub
            Dim doc As New XmlDocument
            If System.IO.File.Exists(file) Then doc.Load(file) Else doc.LoadXml("<configuration/>")
            Dim sectionNode As XmlNode = doc.SelectSingleNode("configuration/" & section)
            If sectionNode Is Nothing Then sectionNode = doc.DocumentElement.AppendChild(doc.CreateElement(section))
            Dim add As XmlElement = FindAdd(sectionNode, key)
            If add Is Nothing Then
                add = doc.CreateElement("add")
                add.SetAttribute("key", key)
                sectionNode.AppendChild(add)
            End If
            add.SetAttribute("value", value)
            doc.Save(file)
        End Sub
    End Class

End Namespace
