Option Compare Text

Imports System.Collections
Imports System.IO
Imports System.Text
Imports System.Threading
Imports EvlevikRetail.Common
Imports EvlevikRetail.Common.Logger
Imports EvlevikRetail.Common.Shell
Imports EvlevikRetail.Common.Api
Imports EvlevikRetail.Common.IO
Imports EvlevikRetail.Common.Text
Imports EvlevikRetail.Common.Xml
Imports BaseRegLicense

Partial Public Class HelpWare

    ''' <summary>
    ''' Reads htmlFile into html, which the caller also gets back through ByRef, and returns an
    ''' array with one row per href. Column 0 holds the href and column 1 its rewritten form, but
    ''' only for an href that starts with some replacementsList(0, i). Rows with no matching prefix
    ''' stay Nothing, and if several prefixes match, the last column wins. Replace swaps every
    ''' occurrence, not only the prefix: with "old/" mapped to "new/", "old/x/old/y.htm" becomes
    ''' "new/x/new/y.htm".
    ''' </summary>
    Protected Overridable Function GetAllHref(ByVal htmlFile As String, ByVal hrefReg As String, ByVal replacementsList(,) As String, Optional ByRef html As String = "") As String(,)
        html = FilesAndDir.FileToString(htmlFile, System.Text.Encoding.Default)
        Try
            Dim hrefList = HtmlHelper.GetRefFromHtml(html, HtmlHelper.HrefType.href, HtmlReference)

            ' With no hrefs the bounds are (-1, 1), which gives an empty array rather than an
            ' error.
            Dim replacementsPattern(hrefList.Length - 1, 1) As String
            For k = 0 To hrefList.Length - 1
                For i = 0 To replacementsList.GetUpperBound(1)
                    If hrefList(k) IsNot Nothing AndAlso hrefList(k) <> "" AndAlso replacementsList(0, i) IsNot Nothing AndAlso replacementsList(0, i) <> "" Then
                        ' An index of 0 means the href begins with the prefix. The comparison is
                        ' case-sensitive despite Option Compare Text.
                        If hrefList(k).IndexOf(replacementsList(0, i)) = 0 Then
                            replacementsPattern(k, 0) = hrefList(k)
                            replacementsPattern(k, 1) = hrefList(k).Replace(replacementsList(0, i), replacementsList(1, i))
                        End If
                    End If
                Next

            Next
            ' The marker must be found at index 2 or later. The directory is passed relative to
            ' the project, so "C:\proj\topics\a.htm" with m_projectPath "C:\proj" gives "topics".
            If html.IndexOf(" onclick=""expandcontent") > 1 Then
                Common.AddImagesToHhp(Path.GetDirectoryName(htmlFile).Replace(Common.m_projectPath & "\", ""))
            End If
            Return replacementsPattern
        Catch ex As Exception

            ' Wraps any failure, including one from AddImagesToHhp, with the input file and
            ' pattern for diagnosis.
            Throw New Exception("Error in HelpWare.GetAllHref" & vbNewLine & _
              "details : " & vbNewLine & _
              "htmlFile = " & htmlFile.ToString() & vbNewLine & _
              "hrefReg = " & hrefReg.ToString() & vbNewLine & _
              "replacementsList(,)" & vbNewLine & _
                     FixIt.ErrorDetails(ex))
        End Try

    End Function

    ''' <summary>
    ''' DeCompile chm file to chm project.
    ''' </summary>
    ''' <param name="chmFile">Full name of chm file. Example C:\project.chm</param>
    ''' <param name="projectPath">Full name for compiled project. Example C:\project </param>
    ''' <returns>Boolean</returns>
    Public Shared Function DeCompile(ByVal chmFile As String, ByVal projectPath As String) As Boolean
        ' Returns False without throwing when the source file is missing or projectPath is
        ' Nothing. Other failures are rethrown wrapped, and the logger's project file is restored
        ' on every path.
        Dim help As New Helper

        If File.Exists(chmFile) = False OrElse projectPath Is Nothing Then
            DeCompile = False
            Exit Function
        End If

        ' The target folder must exist or be creatable before any tool runs.
        If FilesAndDir.CreateDir(projectPath, "") = False Then
            Throw New Exception(ErrorsEn.DeCompileChm_1 & projectPath)
        End If

        ' The rule is on the combined length: a 200-character source path with a 56-character
        ' target gives 256 and is rejected.
        If chmFile.Length + projectPath.Length >= 256 Then
            Throw New Exception(ErrorsEn.DeCompileChm_2)
        End If

        Dim logGlobalName = Logger.Wrapper.ProjectFile
        ' SaveValueToAppConfig and GetValueFromAppConfig act on Logger.Wrapper.ProjectFile, so
        ' it is pointed at the configuration file here. The Finally block restores it.
        Logger.Wrapper.ProjectFile = Common.ConfigFile

        Try

            RaiseEvent RecursionProcessed1("Running DeCompilation...", 0, 0, Common.EventType.ThreadStart)

            Dim appConfigFile = Logger.Wrapper.appConfigFile
            Logger.Wrapper.appConfigFile = Common.ConfigFile

            Dim nameApp As String
            ' Files with the .hxs extension are unpacked with hxcomp -u, which writes a log into
            ' the target folder. This branch returns True without inspecting that log or the
            ' output.
            If System.IO.Path.GetExtension(chmFile).ToLower = ".hxs" Then
                nameApp = "c:\Program Files (x86)\Common Files\microsoft shared\Help 2.0 Compiler\hxcomp.exe"
                If File.Exists(nameApp) Then
                    Logger.Wrapper.SaveValueToAppConfig("hxcomp.exe", "c:\Program Files (x86)\Common Files\microsoft shared\Help 2.0 Compiler\hxcomp.exe", "appSettings", "String", "")
                Else
                    nameApp = "c:\Program Files\Common Files\microsoft shared\Help 2.0 Compiler\hxcomp.exe"
                    If File.Exists(nameApp) Then
                        Logger.Wrapper.SaveValueToAppConfig("hxcomp.exe", "c:\Program Files\Common Files\microsoft shared\Help 2.0 Compiler\hxcomp.exe", "appSettings", "String", "")
                    Else
                        nameApp = Logger.Wrapper.GetValueFromAppConfig("hxcomp.exe", "appSettings")
                    End If
                End If

                ' The executable lookup may yield Nothing from the configuration, or a saved path
                ' that no longer exists; both cases stop here.
                If nameApp Is Nothing OrElse File.Exists(nameApp) = False Then
                    Throw New Exception(ErrorsEn.ConversionChmFile_3)
                End If
                Utils.RunAppWait(nameApp, " -u """ & chmFile & """ -d """ & projectPath & """ -l """ & projectPath & "\_decompileLog.txt""", Constants.WindowStyle.Hide, True)
                Return True
            Else
                ' hh.exe is given without a directory, so it is found on the search path.
                nameApp = """hh.exe"""
            End If
            Utils.RunAppWait(nameApp, "-decompile " & help.GetDosPath(projectPath) & " " & help.GetDosPath(chmFile), Constants.WindowStyle.Hide, True)

            Dim resultList As New ArrayList
            Dim resultListFolder As New ArrayList

            ' Success is judged by what the folder holds afterward: any .htm* file or any
            ' subfolder counts, including content that was there before the call.
            FilesAndDir.GetFilesListByFilter(projectPath, resultList, FilesAndDir.IsRecursion.yes, "*.htm*", "", "", True)
            FilesAndDir.GetFoldersListRecursion(projectPath, resultListFolder, FilesAndDir.IsRecursion.yes, "*", "")

            If resultList.Count > 0 OrElse resultListFolder.Count > 0 Then
                Return True
            Else
                Throw New Exception("Error in HelpWare.DeCompilationChm " & vbNewLine & ErrorsEn.DeCompileChm_3)
            End If

        Catch ex As Exception

            ' Wraps everything raised in the Try, so the "no output" error thrown above arrives
            ' here nested inside this message.
            Throw New Exception("Error in ChmWare.DeCompilationChm " & vbNewLine & _
                  "details : " & vbNewLine & _
                  "chmFile = " & chmFile.ToString() & vbNewLine & _
                  "projectPath = " & projectPath.ToString() & vbNewLine & vbNewLine & _
                    FixIt.ErrorDetails(ex))

        Finally
            help = Nothing

            Logger.Wrapper.ProjectFile = logGlobalName

        End Try

    End Function

    ''' <summary>
    ''' Compiles an .hhp project with hhc.exe, capturing the tool's output instead of showing a
    ''' window.
    ''' </summary>
    Public Sub CompileChm(ByVal hhpFile As String)
        Dim nameApp As String
        RaiseEvent RecursionProcessed1("Running Chm compilation...", 0, 0, Common.EventType.ThreadStart)

        Dim logGlobalName = Logger.Wrapper.ProjectFile
        Dim appConfigFile = Logger.Wrapper.appConfigFile
        Logger.Wrapper.ProjectFile = Common.ConfigFile
        Logger.Wrapper.appConfigFile = Common.ConfigFile
        nameApp = "c:\Program Files (x86)\Html Help Workshop\hhc.exe"
        If File.Exists(nameApp) Then
            Logger.Wrapper.SaveValueToAppConfig("hhc.exe", "c:\Program Files (x86)\Html Help Workshop\hhc.exe", "appSettings", "String", "")
        Else
            nameApp = "c:\Program Files\Html Help Workshop\hhc.exe"
            If File.Exists(nameApp) Then
                Logger.Wrapper.SaveValueToAppConfig("hhc.exe", "c:\Program Files\Html Help Workshop\hhc.exe", "appSettings", "String", "")
            Else
                nameApp = Logger.Wrapper.GetValueFromAppConfig("hhc.exe", "appSettings")
            End If
        End If
        ' A missing tool is reported to the user and then thrown. Because this check runs before
        ' the Try, the exception is not wrapped.
        If nameApp Is Nothing Then
            Logger.Wrapper.ShowError(ErrorsEn.CompileChm_2, Constants.MessageType.UserError, False, False, True)
            Throw New Exception(ErrorsEn.CompileChm_2)
        End If
        If File.Exists(nameApp) = False Then
            Logger.Wrapper.ShowError(ErrorsEn.CompileChm_2, Constants.MessageType.UserError, False, False, True)
            Throw New Exception(ErrorsEn.CompileChm_2)
        End If

        Try

            ' Stdout is read to the end before stderr, and WaitForExit runs only after both
            ' streams are drained.
            Using myProcess As Process = Process.Start(New ProcessStartInfo(nameApp) With {.Arguments = """" & hhpFile & """", .RedirectStandardError = True, .RedirectStandardOutput = True, .UseShellExecute = False, .CreateNoWindow = True})
                Dim stdOut As String = myProcess.StandardOutput.ReadToEnd()
                Dim errMessage As String = myProcess.StandardError.ReadToEnd()
                myProcess.WaitForExit()
                ' Any text on stderr counts as failure: it is shown to the user and thrown, and
                ' the Catch below then wraps it.
                If errMessage <> "" Then
                    Logger.Wrapper.ShowError(errMessage, Constants.MessageType.UserError, False, False, True)
                    Throw New Exception(errMessage)
                End If
                ' A "Compilation failed" line in stdout is only shown to the user and does not
                ' throw.
                If stdOut.IndexOf("Compilation failed") > -1 Then
                    Logger.Wrapper.ShowError("Errors found " & vbNewLine & stdOut, Constants.MessageType.UserError, False, False, True)
                End If
            End Using

        Catch ex As Exception
            Throw New Exception("Error in ChmWare.CompileChm" & vbNewLine & _
                    "details : " & vbNewLine & _
                    "hhpFile = " & hhpFile.ToString() & _
                    vbNewLine & FixIt.ErrorDetails(ex))
        Finally
            Logger.Wrapper.ProjectFile = logGlobalName
            Logger.Wrapper.appConfigFile = appConfigFile
        End Try

    End Sub

    Public Shared Function ConversionChmFile(ByVal chmFile As String, ByVal projectPath As String) As Boolean

        If File.Exists(chmFile) = False Then
            Return False
        End If

        ' Captured before the Try, so the Finally block always puts the logger's project file back.
        Dim logGlobalName = Logger.Wrapper.ProjectFile

        Dim nameApp As String
        Try

            RaiseEvent RecursionProcessed1("Running DeCompilation...", 0, 0, Common.EventType.ThreadStart)
            ' Reads the value again after the event handlers have run, so handlers that change
            ' ProjectFile set what gets restored.
            logGlobalName = Logger.Wrapper.ProjectFile

            Logger.Wrapper.ProjectFile = Common.ConfigFile
            nameApp = "c:\Program Files (x86)\Common Files\microsoft shared\Help 2.0 Compiler\hxconv.exe"
            If File.Exists(nameApp) Then
                Logger.Wrapper.SaveValueToAppConfig("hxconv.exe", "c:\Program Files (x86)\Common Files\microsoft shared\Help 2.0 Compiler\hxconv.exe", "appSettings", "String", "")
            Else
                nameApp = "c:\Program Files\Common Files\microsoft shared\Help 2.0 Compiler\hxconv.exe"
                If File.Exists(nameApp) Then
                    Logger.Wrapper.SaveValueToAppConfig("hxconv.exe", "c:\Program Files\Common Files\microsoft shared\Help 2.0 Compiler\hxconv.exe", "appSettings", "String", "")
                Else
                    nameApp = Logger.Wrapper.GetValueFromAppConfig("hxconv.exe", "appSettings")
                End If
            End If
            ' The tool is required here; its absence ends the call with a descriptive message.
            If nameApp Is Nothing OrElse File.Exists(nameApp) = False Then
                Throw New Exception("The file hxconv.exe for project compilation - is not found! The place of this file, is described by a key  hxconv.exe in configuration file OneClickHelp." & vbNewLine & _
                                " Look requirements to additional the program to work with OneClickHelp")
            End If
            ' The -v and -y switches are passed on every run along with the log path.
            Utils.RunAppWait(nameApp, """" & chmFile & """ -o """ & projectPath & """ -l """ & projectPath & "\_decompileLog.txt"" -v -y", Constants.WindowStyle.Hide, True)
            Return True

        Catch ex As Exception

            Throw New Exception("Error in ChmWare.ConversionChmFile )" & vbNewLine & _
                  "details : " & vbNewLine & _
                  "chmFile = " & chmFile.ToString() & vbNewLine & _
                  "projectPath  = " & projectPath.ToString() & vbNewLine & vbNewLine & _
                    FixIt.ErrorDetails(ex))

        Finally

            Logger.Wrapper.ProjectFile = logGlobalName

        End Try

    End Function

    ''' <summary>
    ''' Returns False for a Nothing argument or a missing project folder. An empty or Nothing
    ''' projectPath defaults to chmProject, because VB compares Nothing equal to "".
    ''' </summary>
    Protected Overridable Function ConvertChmProjectToHxs(ByVal chmProject As String, ByVal projectName As String, ByVal projectPath As String) As Boolean
        If chmProject Is Nothing OrElse projectName Is Nothing Then
            Return False
        End If
        If Directory.Exists(chmProject) = False Then
            Return False
        End If
        If projectPath = "" Then
            projectPath = chmProject
        End If
        Try
            ' ConversionChmFile returns False when a file is absent, and that result is ignored
            ' here.
            ConversionChmFile(chmProject & "\" & projectName & ".hhc", projectPath)
            ConversionChmFile(chmProject & "\" & projectName & ".hhk", projectPath)

            ' The HxK is edited in chmProject rather than projectPath, so this step finds the
            ' converter's output only when the two folders match, as with the default.
            FilesAndDir.ReplaceInFile(chmProject & "\" & projectName & ".HxK", "<HelpIndex Name = """ & projectName & """", "<HelpIndex Name = ""K""", False)

            ' Existing HxC and HxF files are deleted so that each run writes them fresh.
            If File.Exists(chmProject & "\" & projectName & ".HxC") Then
                Kill(chmProject & "\" & projectName & ".HxC")
            End If
            ' Local copies of the templates, so the fields keep their placeholders for the next
            ' call on this instance.
            Dim hxcHeader As String = Me.hxcHeader, hxfHeader As String = Me.hxfHeader
            hxcHeader = hxcHeader.Replace("|Title|", projectName)

            hxcHeader = hxcHeader.Replace("|hxs|", projectName & ".HxS")
            hxcHeader = hxcHeader.Replace("|HxF|", projectName & ".HxF")
            hxcHeader = hxcHeader.Replace("|hxt|", projectName & ".HxT")
            ' m_langId comes from the instance, so it must be set before this call.
            hxcHeader = hxcHeader.Replace("|LangId|", m_langId)
            hxcHeader = hxcHeader.Replace("|hxk|", projectName & ".HxK")
            hxcHeader = hxcHeader.Replace("|NamedURLIndex.HxK|", "NamedURLIndex.HxK")
            hxcHeader = hxcHeader.Replace("|DefaultTOC|", projectName)

            ' The HxC is written as UTF-8. Its file names all derive from projectName: "Guide"
            ' yields Guide.HxS, Guide.HxF, Guide.HxT and Guide.HxK.
            FilesAndDir.WriteFile(chmProject & "\" & projectName & ".HxC", hxcHeader, System.Text.Encoding.UTF8, False, "")

            If File.Exists(chmProject & "\" & projectName & ".HxF") Then
                Kill(chmProject & "\" & projectName & ".HxF")
            End If

            ' Every entry in Common.hhpFilesSection goes into the file list, so that list must
            ' already hold the project's files.
            For i = 0 To Common.hhpFilesSection.Count - 1
                ' Ampersands are escaped because each name becomes an XML attribute value.
                hxfHeader &= "<File Url = """ & Common.hhpFilesSection(i).ToString.Replace("&", "&amp;") & """/>" & vbNewLine
            Next

            ' The template must open the HelpFileList element, because only the closing tag is
            ' added here. For "Guide" with files a.htm and b&c.htm, the list ends a.htm,
            ' b&amp;c.htm, Guide.HxT, Guide.HxK, then </HelpFileList>.
            FilesAndDir.WriteFile(chmProject & "\" & projectName & ".HxF", hxfHeader & "<File Url = """ & projectName & ".HxT""/>" & vbNewLine & "<File Url = """ & projectName & ".HxK""/>" & vbNewLine & "</HelpFileList>", "")
            Return True

        Catch ex As System.Exception

            Throw New Exception("Error in HelpWare.ConvertChmProjectToHxs " & vbNewLine & _
                "details : " & vbNewLine & _
                "chmProject = " & chmProject.ToString() & vbNewLine & _
                "projectName  = " & projectName.ToString() & vbNewLine & _
                "projectPath = " & projectPath.ToString() & vbNewLine & _
                FixIt.ErrorDetails(ex))

        End Try


    End Function

    ''' <summary>
    ''' Compiles the HxC with hxcomp -p into projectPath. Returns False when the HxC is missing and
    ''' True when the log shows no "Fatal Error".
    ''' </summary>
    Public Function CompileHxs(ByVal hxcFile As String, ByVal projectPath As String) As Boolean

        If File.Exists(hxcFile) = False Then
            Return False
        End If

        Dim logGlobalName = Logger.Wrapper.ProjectFile
        Dim nameApp As String

        Try

            RaiseEvent RecursionProcessed1("Running Compilation HxS...", 0, 0, Common.EventType.ThreadStart)

            Logger.Wrapper.ProjectFile = Common.ConfigFile
            nameApp = "c:\Program Files (x86)\Common Files\microsoft shared\Help 2.0 Compiler\hxcomp.exe"
            If File.Exists(nameApp) Then
                Logger.Wrapper.SaveValueToAppConfig("hxcomp.exe", "c:\Program Files (x86)\Common Files\microsoft shared\Help 2.0 Compiler\hxcomp.exe", "appSettings", "String", "")
            Else
                nameApp = "c:\Program Files\Common Files\microsoft shared\Help 2.0 Compiler\hxcomp.exe"
                If File.Exists(nameApp) Then
                    Logger.Wrapper.SaveValueToAppConfig("hxcomp.exe", "c:\Program Files\Common Files\microsoft shared\Help 2.0 Compiler\hxcomp.exe", "appSettings", "String", "")
                Else
                    nameApp = Logger.Wrapper.GetValueFromAppConfig("hxcomp.exe", "appSettings")
                End If
            End If
            If nameApp Is Nothing OrElse File.Exists(nameApp) = False Then
                Throw New Exception(ErrorsEn.ConversionChmFile_3)
            End If
            Utils.RunAppWait(nameApp, " -p """ & hxcFile & """ -r """ & projectPath & """ -l """ & projectPath & "\_compileLog.txt""", Constants.WindowStyle.Hide, True)

            ' The log is read from the path passed to hxcomp with -l, so the tool must have
            ' written it by the time RunAppWait returns.
            Dim txt As String = FilesAndDir.FileToString(projectPath & "\_compileLog.txt", System.Text.Encoding.Default)
            If txt.IndexOf("Fatal Error") >= 0 Then
                Throw New Exception("Error in CompileHxs " & vbNewLine & _
                    "details : " & vbNewLine & "see log file  = " & projectPath & "\_compileLog.txt")
            End If
            Return True

        Catch ex As Exception

            Throw New Exception("Error in ChmWare.CompileHxs " & vbNewLine & _
                "details : " & vbNewLine & _
                "hxcFile  = " & hxcFile.ToString() & vbNewLine & _
                "projectPath = " & projectPath.ToString() & vbNewLine & vbNewLine & FixIt.ErrorDetails(ex))

        Finally
            ' Restores the logger's project file whether compilation succeeds or throws.
            Logger.Wrapper.ProjectFile = logGlobalName
        End Try

    End Function

End Class
