Option Compare Text

Imports System.ComponentModel
Imports JalbeTraSolutions
Imports EvlevikRetail.Common
Imports EvlevikRetail.Common.Text 'in EvlevikRetail.common.dll
Imports EvlevikRetail.Common.Logger 'in EvlevikRetail.common.dll
Imports EvlevikRetail.Common.Text.HtmlHelper 'in EvlevikRetail.common.dll
Imports EvlevikRetail.Common.RegexExp 'in EvlevikRetail.common.dll
Imports EvlevikRetail.Common.IO 'in EvlevikRetail.common.dll
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class HelpWare

#Region "Types"

    ''' <summary>
    ''' One entry of the page list held in arrBooksPages. The page file on disk is path joined with
    ''' the file-name part of url, as BuildChmFiles does for the last entry, and the sitemap appends
    ''' url to the site address.
    ''' </summary>
    Friend Structure booksPages
        Public level As Integer
        Public type As String
        Public name As String
        Public url As String
        Public path As String
    End Structure
#End Region

#Region "Methods"

    ''' <summary>
    ''' <code>Chm2Word</code> Convert Chm file to one html file
    ''' </summary>
    ''' <returns>string - Path to the one html file</returns>
    ''' <param name="chmFile"> Path to the chm file</param>
    ''' <param name="projectPath"> Path to the output directory</param>
    Public Shared Function Chm2Word(chmFile As String, projectPath As String, Optional regexFile As String = "") As String
        ' One FindReplace object is reused for the contents file and then for every topic, by
        ' setting TextToParse again before each match or replace.
        Dim dataToConvert As FindReplace = Nothing
        Dim topicsPhysicalFiles As ArrayList
        ' Matches a contents parameter whose value is either empty or names an .htm file with
        ' anything after it up to the closing quote and bracket, such as local"
        ' value="sub/page.htm#top">.
        Dim RegExpr As String = "local""\svalue="""">|local""\svalue="".*?.htm.*?"">"
        ' Used for HxS input instead: matches Url="..." with optional spaces around the equals
        ' sign and one optional character after .htm, so .html links match too.
        Dim RegExpr_hhk As String = "Url\s?=\s?"".*?.htm.?"""
        Dim mergedHtml As StringBuilder = New StringBuilder
        Dim streams As New EvlevikRetail.Common.IO.Streams
        Dim getFiles As String()
        Dim extension As String

        Dim i As Integer
        Dim chmCharset As String = String.Empty
        Dim links As String() = {}
        Dim regexRules As String()
        Dim Text2Convert As String
        Dim encoding As String
        Dim encodingName As String
        Dim ParentDir As String

        ' Checked before the Try, so a missing input file is reported with this message and not
        ' wrapped by the Catch below.
        If (chmFile Is Nothing) OrElse (chmFile = "") OrElse (File.Exists(chmFile) = False) Then
            Throw New Exception("Chm2Word :" & ErrorsEn.DataErrors)
        End If

        Try
            extension = Path.GetExtension(chmFile).ToLower()

            If extension = ".chm" Then
                ' The help file must already be unpacked into projectPath. Only the first .hhc
                ' found there is read.
                getFiles = Directory.GetFiles(projectPath, "*.hhc")
                If getFiles.Count = 0 Then
                    MsgBox("Can't find any HHC file after decompilation!?")
                    Return ""
                End If
                Dim hhc As String = getFiles(0)

                encoding = ""
                encodingName = ""
                Dim hhcContent = FilesAndDir.FileToString(hhc, encoding, encodingName)
                dataToConvert = New FindReplace(hhcContent)
            ElseIf extension = ".hxs" Then
                getFiles = Directory.GetFiles(projectPath, "*.hxt")
                If getFiles.Count = 0 Then
                    MsgBox("Can't find any HxT file after decompilation!?")
                    Return ""
                End If
                Dim hxt As String = getFiles(0)

                encodingName = ""
                encoding = ""
                dataToConvert = New FindReplace(FilesAndDir.FileToString(hxt, encodingName, encoding))
                RegExpr = RegExpr_hhk
            End If

            ' The matched parameter strings, in contents order. The loop below turns each one into
            ' a topic file path.
            topicsPhysicalFiles = dataToConvert.GetMatchArrayList(RegExpr)

            ' Each rule line is pattern#replacement#options, applied to every topic before its
            ' body is taken.
            regexRules = FilesAndDir.FileToArray(regexFile, vbCrLf, FilesAndDir.Codes.UTF8)

            Text2Convert = ""
            encodingName = ""
            Dim fileExt = ""

            ' Makes the long-link warning appear at most once per call.
            Dim exportImportant As Boolean = True
            RaiseEvent RecursionProcessed1("Merging html files into one file...", 0, 0, Common.EventType.ThreadStart)
            For i = 0 To topicsPhysicalFiles.Count - 1
                ' Spaces around = are removed and the whole match is lowercased, so the lowercase
                ' prefixes replaced next always match. For example, Local"
                ' value="Sub/My%20Page.htm#top"> becomes local" value="sub/my%20page.htm#top">.
                topicsPhysicalFiles(i) = topicsPhysicalFiles(i).Replace(" = ", "=").Replace("= ", "=").Replace(" =", "=").ToString().ToLower()
                ' Continuing the example with projectPath C:\Out, this gives C:\Out\sub\my
                ' page.htm#top. The split at # below leaves C:\Out\sub\my page.htm.
                topicsPhysicalFiles(i) = topicsPhysicalFiles(i).Replace("local"" value=""", projectPath & "\").Replace(""">", "").Replace("/", "\").Replace("%20", " ")
                ' For HxT matches, the url=" prefix becomes the project folder and every remaining
                ' quote is removed.
                topicsPhysicalFiles(i) = topicsPhysicalFiles(i).Replace("url=""", projectPath & "\").Replace(""""c, "").Replace("/", "\").Replace("%20", " ")
                topicsPhysicalFiles(i) = topicsPhysicalFiles(i).Replace("&nbsp;", Chr(160))

                Dim arrTmp As String() = topicsPhysicalFiles(i).Split("#")
                topicsPhysicalFiles(i) = arrTmp(0)

                ' Topics whose file doesn't exist are not changed here but stay in the list.
                If File.Exists(topicsPhysicalFiles(i)) Then

                    ' Only the first readable topic has its encoding detected. encodingName then
                    ' selects Default or UTF8 for every later read and write, and for the merge.
                    If encodingName = "" Then
                        fileExt = ""

                        Text2Convert = FilesAndDir.FileToString(CStr(topicsPhysicalFiles(i)), fileExt, encodingName)
                    Else
                        fileExt = encodingName
                        If fileExt = "Default" Then
                            Text2Convert = FilesAndDir.FileToString(CStr(topicsPhysicalFiles(i)), System.Text.Encoding.Default)
                        ElseIf fileExt = "UTF8" Then
                            Text2Convert = FilesAndDir.FileToString(CStr(topicsPhysicalFiles(i)), System.Text.Encoding.UTF8)
                        End If
                    End If

                    dataToConvert.TextToParse = Text2Convert
                    If regexRules IsNot Nothing Then
                        For k As Integer = 0 To regexRules.Length - 1
                            ' An escaped \# in a rule is masked so that Split doesn't treat it as
                            ' a field separator, and it is restored only in the pattern. For
                            ' example, a\#b#X#opts gives pattern a\#b and replacement X.
                            If regexRules(k).IndexOf("\" & "#") >= 0 Then
                                regexRules(k) = regexRules(k).Replace("\" & "#", "<<<<<<%%%>>>>>>")
                            End If
                            Dim arr = regexRules(k).Split("#"c)
                            ' Lines without exactly three fields, or with an empty pattern, are
                            ' ignored.
                            If arr.Length = 3 AndAlso arr(0).Length >= 1 Then
                                arr(0) = arr(0).Replace("<<<<<<%%%>>>>>>", "\#")
                                Dim rgx = New Regex(arr(0), CType(FindReplace.GetRegexOptionsNumber(arr(2)), RegexOptions))
                                Text2Convert = rgx.Replace(CStr(Text2Convert), CStr(arr(1)))
                            End If
                        Next
                    End If
                    dataToConvert.TextToParse = Text2Convert

                    ' With no body element, the whole text is kept, prefixed by an anchor named
                    ' after the file unless that anchor already exists. Links from other topics
                    ' are later pointed at this anchor.
                    Text2Convert = dataToConvert.GetOneMatch("<body.*?</body>")
                    If Text2Convert = "" Then
                        If dataToConvert.TextToParse.ToUpper.IndexOf("<A NAME=""" & Path.GetFileName(CStr(topicsPhysicalFiles(i))).ToUpper & """></A>") = -1 Then
                            Text2Convert = "<a name=""" & Path.GetFileName(CStr(topicsPhysicalFiles(i))) & """></a>" & vbCrLf & dataToConvert.TextToParse
                        Else
                            Text2Convert = dataToConvert.TextToParse
                        End If
                    Else

                        ' The opening body tag is kept so that the file-name anchor can be
                        ' inserted right after it.
                        Dim matches1 As String = dataToConvert.GetOneMatch("<body.*?>")
                        ' For later topics, the text to parse becomes just the body fragment. The
                        ' first topic keeps its whole document, so its head survives the replace.
                        If i <> 0 Then
                            dataToConvert.TextToParse = Text2Convert
                        End If
                        If Text2Convert.ToUpper.IndexOf("<A NAME=""" & Path.GetFileName(CStr(topicsPhysicalFiles(i))).ToUpper & """></A>") = -1 Then
                            Text2Convert = dataToConvert.Replace("<body.*?>", matches1 & vbCrLf & "<a name=""" & Path.GetFileName(CStr(topicsPhysicalFiles(i))) & """></a>")
                        End If
                    End If

                    ' The opening body tag of the current text is removed from later topics, so
                    ' the merged file keeps only the first topic's body start.
                    Dim matches0 As String = dataToConvert.GetOneMatch("<body.*?>")
                    If i = 0 Then
                        ' The charset is read from the first topic only and decides the output
                        ' encoding of the merged file.
                        chmCharset = dataToConvert.GetOneMatch("charset=(.*?)""", False, FindReplace.regexExpOptions.Normal)
                        chmCharset = chmCharset.Replace("charset=", "").Replace("""", "")

                        Text2Convert = dataToConvert.GetOneMatch("<html.*?</body>")

                        If Text2Convert = "" Then
                            Text2Convert = dataToConvert.TextToParse
                        End If

                        ' CompareMethod.Text removes the closing body tag in any letter case.
                        Text2Convert = Replace(Text2Convert, "</body>", "", 1, -1, CompareMethod.Text)

                        If Text2Convert = "" Then
                            Text2Convert = dataToConvert.TextToParse
                        End If
                    Else
                        If matches0.Length <> 0 Then
                            Text2Convert = Text2Convert.Replace(matches0, "").Replace("</body>", "").Replace("</BODY>", "")
                        End If
                    End If

                    ' Links that are only a fragment are made unique per topic by appending the
                    ' file's base name to both the href and the target name. In intro.htm,
                    ' href="#top" becomes href="#topintro" and name="top" becomes name="topintro",
                    ' so equal ids from different topics don't collide after merging.
                    links = EvlevikRetail.Common.Text.HtmlHelper.GetRefFromHtml(Text2Convert, EvlevikRetail.Common.Text.HtmlHelper.HrefType.HrefHrefSrcBackGround)

                    Dim name As String = System.IO.Path.GetFileNameWithoutExtension(CStr(topicsPhysicalFiles(i)))
                    For j As Integer = 0 To links.Length - 1
                        If links(j).IndexOf("#") = 0 Then
                            'local link
                            dataToConvert.TextToParse = Text2Convert
                            Text2Convert = dataToConvert.Replace2("href(\s?|\s+)=(\s?|\s+)""" & Regex.Escape(links(j)) & """", "href=""" & links(j) & name & """")
                            dataToConvert.TextToParse = Text2Convert
                            Dim id = links(j).Replace("#", "")
                            Text2Convert = dataToConvert.Replace2("name(\s?|\s+)=(\s?|\s+)""" & Regex.Escape(id) & """", "name=""" & id & name & """")

                            dataToConvert.TextToParse = Text2Convert
                            ' Later copies of the same fragment are blanked, so each one is
                            ' rewritten once. A blank string has no # and is skipped.
                            For k As Integer = j + 1 To links.Length - 1
                                If links(k) = links(j) Then
                                    links(k) = ""
                                End If
                            Next
                        End If
                    Next
                    ' The links are read again from the rewritten text, this time with the default
                    ' link types.
                    links = EvlevikRetail.Common.Text.HtmlHelper.GetRefFromHtml(Text2Convert)
                    For j As Integer = 0 To links.Length - 1
                        ParentDir = Path.GetDirectoryName(CStr(topicsPhysicalFiles(i)))
                        'link to file in book!
                        If links(j).IndexOf(".htm#") > 0 OrElse links(j).IndexOf(".html#") > 0 Then
                            Dim id = "#" & links(j).Split("#"c)(1)
                            If id.Length > 39 Then
                                If exportImportant Then
                                    MsgBox(id & " - The link is too long, when imported to Word, it will not work and must be redefined.", MsgBoxStyle.Exclamation, "Warning")
                                    EvlevikRetail.Common.Logger.Wrapper.ShowError(id & " - The link is too long, when imported to Word, it will not work and must be redefined.")
                                    exportImportant = False
                                End If
                            End If
                            Text2Convert = Text2Convert.Replace(links(j), id)

                        End If
                        ' A matching .htm or .html target gets an anchor named after its file name
                        ' and is saved again. The link then becomes #name, which hits the anchor
                        ' inserted for that topic.
                        If FilesAndDir.IsBadFileName(links(j)) Then
                            If System.IO.Path.GetExtension(links(j)) = ".html" OrElse System.IO.Path.GetExtension(links(j)) = ".htm" Then
                                Dim FileContent As String = ""
                                fileExt = encodingName

                                If fileExt = "Default" Then
                                    FileContent = FilesAndDir.FileToString(ParentDir & "\" & links(j), System.Text.Encoding.Default)
                                ElseIf fileExt = "UTF8" Then
                                    FileContent = FilesAndDir.FileToString(ParentDir & "\" & links(j), System.Text.Encoding.UTF8)
                                End If

                                dataToConvert.TextToParse = FileContent

                                Dim mat = dataToConvert.GetOneMatch("<body.*?>")

                                Dim name2 = System.IO.Path.GetFileName(links(j))
                                ' Names of 40 or more characters are cut to their first 39. For
                                ' example, a 45-character name keeps 39. The warning is given only
                                ' when .htm is not found past the second character.
                                If name2.Length - 1 > 38 Then
                                    If name2.IndexOf(".htm") > 1 Then
                                        name2 = name2.Substring(0, 39)
                                    Else
                                        name2 = name2.Substring(0, 39)
                                        If exportImportant Then
                                            MsgBox(System.IO.Path.GetFileName(links(j)) & " - The link is too long, when imported to Word, it will not work and must be redefined.", MsgBoxStyle.Exclamation, "Warning")
                                            EvlevikRetail.Common.Logger.Wrapper.ShowError(System.IO.Path.GetFileName(links(j)) & " - The link is too long, when imported to Word, it will not work and must be redefined." & "!")
                                            exportImportant = False
                                        End If
                                    End If

                                End If

                                If mat <> "" Then
                                    If FileContent.ToUpper.IndexOf("<A NAME=""" & System.IO.Path.GetFileName(links(j).ToUpper) & """></A>") = -1 Then
                                        FileContent = dataToConvert.Replace("<body.*?>", mat & vbCrLf & "<a name=""" & name2 & """></a>")
                                    End If
                                Else
                                    If FileContent.ToUpper.IndexOf("<A NAME=""" & System.IO.Path.GetFileName(links(j).ToUpper) & """></A>") = -1 Then
                                        FileContent = "<a name=""" & name2 & """></a>" & vbCrLf & FileContent
                                    End If
                                End If
                                Dim notImportant1 As String = ""
                                FilesAndDir.WriteFile(ParentDir & "\" & links(j), FileContent, notImportant1)

                                ' The link is replaced, in any letter case, only if the text
                                ' doesn't already contain #link.
                                If Text2Convert.IndexOf("#" & links(j)) = -1 Then
                                    Text2Convert = Replace(Text2Convert, links(j), "#" & name2, 1, -1, CompareMethod.Text)
                                End If

                            End If
                        End If
                    Next

                    ' countSl is the number of ../ steps in the path
                    ' GetRelativePathFromCurrentFile gives against the first topic's folder. The
                    ' merged file is written to that folder, so relative links are shortened by
                    ' that many levels.
                    Dim firstFileDir As String = Path.GetDirectoryName(CStr(topicsPhysicalFiles(0)))
                    Dim countSl = EvlevikRetail.Common.Helper.Strings.CountSubstringInString(FilesAndDir.GetRelativePathFromCurrentFile(CStr(topicsPhysicalFiles(i)), CStr(topicsPhysicalFiles(i)), firstFileDir), "../")
                    ' Each pass takes one "../" off the front of every relative link.
                    For k As Integer = 1 To countSl
                        ' With countSl 2, ../../img/a.png becomes ../img/a.png and then img/a.png.
                        Text2Convert = Regex.Replace(Text2Convert, "\.\./((?:\.\./)*)", "$1")
                    Next

                    Dim writeError = ""
                    ' Each processed topic is written back in place, so the merge loop below reads
                    ' the rewritten versions.
                    fileExt = encodingName
                    If fileExt = "Default" Then
                        FilesAndDir.WriteFile(CStr(topicsPhysicalFiles(i)), Text2Convert, System.Text.Encoding.Default, False, writeError)
                    ElseIf fileExt = "UTF8" Then
                        FilesAndDir.WriteFile(CStr(topicsPhysicalFiles(i)), Text2Convert, System.Text.Encoding.UTF8, False, writeError)
                    End If


                End If


            Next
            ' The second pass joins every topic, in contents order, inside one html and body
            ' wrapper.
            mergedHtml = mergedHtml.Append("<html><body>" & vbCrLf)
            For i = 0 To topicsPhysicalFiles.Count - 1
                Dim fileConent As String = ""

                fileExt = encodingName

                If fileExt = "Default" Then
                    fileConent = FilesAndDir.FileToString(CStr(topicsPhysicalFiles(i)), System.Text.Encoding.Default)
                    mergedHtml = mergedHtml.Append(fileConent)
                ElseIf fileExt = "UTF8" Then
                    fileConent = FilesAndDir.FileToString(CStr(topicsPhysicalFiles(i)), System.Text.Encoding.UTF8)
                    mergedHtml = mergedHtml.Append(fileConent)
                End If
            Next
            mergedHtml = mergedHtml.Append(vbCrLf & "</body>" & vbCrLf & "</html>")

            ' Non-breaking spaces are normalised. Empty &nbsp; paragraphs become empty paragraphs,
            ' and character 160, &nbsp; and &#160; become plain spaces.
            mergedHtml = mergedHtml.Replace("<p>&nbsp;</p>", "<p></p>")
            mergedHtml = mergedHtml.Replace(Chr(160), " ")
            mergedHtml = mergedHtml.Replace("&nbsp;", " ").Replace("&#160;", " ")

            ' The output goes to the first topic's folder, not to the folder the caller passed.
            ' For example, first topic C:\Out\sub\intro.htm and Guide.chm give
            ' C:\Out\sub\Guide.html, which is also the returned path.
            projectPath = Path.GetDirectoryName(CStr(topicsPhysicalFiles(0)))

            ' Option Compare Text makes this test case-insensitive, so utf-8 also selects UTF-8
            ' without a byte order mark.
            If chmCharset = "UTF-8" Then
                streams.StringBuilderToFile(mergedHtml, projectPath & "\" & Path.GetFileNameWithoutExtension(chmFile) & ".html", EvlevikRetail.Common.Coding.Encode.UTF8noBOM, EvlevikRetail.Common.Coding.CodePage.UseEncode)
            Else
                streams.StringBuilderToFile(mergedHtml, projectPath & "\" & Path.GetFileNameWithoutExtension(chmFile) & ".html", EvlevikRetail.Common.Coding.Encode.Default, EvlevikRetail.Common.Coding.CodePage.UseEncode)
            End If

            mergedHtml = Nothing

            Return projectPath & "\" & Path.GetFileNameWithoutExtension(chmFile) & ".html"
        Catch ex As Exception
            ' The method name is taken by reflection, and the inputs are added to the rethrown
            ' message.
            Dim meName = System.Reflection.MethodBase.GetCurrentMethod().Name
            Throw New Exception(StringsEn.ErrorIn & meName & " " & StringsEn.TTChm2Word & vbCrLf & StringsEn.ErrorDetails & vbCrLf & "chmFile = " & chmFile.ToString() & vbCrLf & "projectPath = " & projectPath.ToString() & vbCrLf & "RegexFile = " & regexFile.ToString() & vbCrLf & FixIt.ErrorDetails(ex))
        Finally
            If (Not dataToConvert Is Nothing) Then
                dataToConvert = Nothing
            End If
        End Try
    End Function


#End Region
#Region "Events"

    ''' <summary>
    ''' Signature of the progress event raised at the start of the merge and while folders are
    ''' walked. countFiles is typed as a string, while countFolders is an integer.
    ''' </summary>
    Public Delegate Sub RecursionProcessed1EventHandler(ByVal sourceName As String, ByVal countFiles As String, ByVal countFolders As Integer, ByVal type As Common.EventType)

    Public Delegate Sub RecursionProcessed2EventHandler(ByVal sourceName As String, ByVal type As Common.EventType)

#End Region

End Class

#Region "WorkerOptions"

''' <summary>
''' Plain holder of a folder path and a zip name, with no logic of its own.
''' </summary>
Public Class WorkerOptions
    Public Folder As String
    Public ZipName As String
End Class

#End Region

#Region "License"

''' <summary>
''' The attribute tells LicenseManager which provider checks this class when IsLicenseValid calls
''' LicenseManager.IsValid.
''' </summary>
<LicenseProvider(GetType(BaseRegLicense.RegistryLicenseProvider))> _
Public Class License
    Implements BaseRegLicense.ILicensedObject
    ''' <summary>
    ''' Holds the license returned by the last successful validation. IsLicenseValid reads its
    ''' holder, serial and expiry from it.
    ''' </summary>
    Private lc As BaseRegLicense.BaseLicense

    Public licenseInfo As String
    Public ReadOnly Property RegKeyPath() As String Implements BaseRegLicense.ILicensedObject.RegKeyPath
        Get
            ' Together with RegHive, this places the license key under the current user's registry
            ' hive, not the machine's.
            Return "Software\LanvaVel\Licenses\"
        End Get
    End Property
    Public ReadOnly Property RegHive() As BaseRegLicense.enmRegHive Implements BaseRegLicense.ILicensedObject.RegHive
        Get
            Return BaseRegLicense.enmRegHive.CURRENT_USER
        End Get
    End Property
    Public ReadOnly Property ID() As Guid Implements BaseRegLicense.ILicensedObject.ID

        Get
            Try
                Dim attributeToken As String

                ' The Guid comes from the GuidAttribute of the entry assembly, not of this
                ' assembly. If it is absent, the error is shown and a new empty Guid is returned.
                attributeToken = CType(Reflection.Assembly.GetEntryAssembly().GetCustomAttributes(GetType(Runtime.InteropServices.GuidAttribute), False)(0), Runtime.InteropServices.GuidAttribute).Value
                Return New Guid(attributeToken)

            Catch ex As Exception
                EvlevikRetail.Common.Logger.Wrapper.ShowError("Error to get Property ID " & vbNewLine & FixIt.ErrorDetails(ex), Constants.MessageType.Exclamation, True)

                Return New Guid
            End Try
        End Get
    End Property
    Public ReadOnly Property Password() As String Implements BaseRegLicense.ILicensedObject.Password
        Get
            ' Built from a fixed prefix and ID, so it changes with the entry assembly's Guid.
            Return "LICENSE_PASSWORD_PLACEHOLDER#" + ID.ToString()
        End Get
    End Property
    ''' <summary>
    ''' Backs IsShowRegForm and is False until a caller sets it.
    ''' </summary>
    Public IsShowReqLicense As Boolean = False
    Public ReadOnly Property IsShowRegForm() As Boolean Implements BaseRegLicense.ILicensedObject.IsShowRegForm
        Get
            Return IsShowReqLicense
        End Get
    End Property
    Public ReadOnly Property Product() As String Implements BaseRegLicense.ILicensedObject.Product
        Get
            Try
                ' Read from this class's own assembly, unlike ID, which uses the entry assembly.
                Return CType(Me.GetType().Assembly.GetCustomAttributes(GetType(System.Reflection.AssemblyProductAttribute), False)(0), System.Reflection.AssemblyProductAttribute).Product
            Catch ex As Exception
                EvlevikRetail.Common.Logger.Wrapper.ShowError("Error to get Product " & vbNewLine & FixIt.ErrorDetails(ex), Constants.MessageType.Exclamation, True)

                Return ""
            End Try
        End Get
    End Property
    Public Function ShowValidatingForm(ByVal GUID As System.Guid) As BaseRegLicense.frmValidate Implements BaseRegLicense.ILicensedObject.ShowValidatingForm
        ' The form is built from this object, not from the GUID argument. It is returned after the
        ' modal dialog closes.
        Dim fv As New RegLicense.ReqLicense(True, Me)
        fv.ShowDialog()
        Return fv
    End Function
    Public ReadOnly Property LicenseFilePath() As String Implements BaseRegLicense.ILicensedObject.LicenseFilePath
        Get
            ' The license file sits in the common Documents folder shared by all users, while the
            ' registry key is per user.
            Return Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments) + "\OneClickHelp\OneClickHelp.lic"
        End Get
    End Property
    Public ReadOnly Property KeyFilePath() As String Implements BaseRegLicense.ILicensedObject.KeyFilePath
        Get
            ' The key file is expected beside the assembly that declares this class.
            Return System.IO.Path.GetDirectoryName(Me.GetType().Assembly.Location) + "\" + "Public.snk"
        End Get
    End Property

    Public ReadOnly Property LicenseGeneratorType() As Type Implements BaseRegLicense.ILicensedObject.LicenseGeneratorType
        Get
            Return GetType(RegLicense.LicenseGenerator)
        End Get
    End Property

    ''' <summary>
    ''' The key store name is a fixed prefix plus Product and ID, so both must resolve. A failure is
    ''' shown and kept in errors, not thrown.
    ''' </summary>
    Public Sub SetupKey(ByVal Generator As BaseRegLicense.LicenseGenerator) Implements BaseRegLicense.ILicensedObject.SetupKey
        Try
            Dim g As RegLicense.LicenseGenerator

            g = Generator
            g.SetKeyFromStore("LanvaVel Solutions." + Product + "." + ID.ToString())
            g.LicenseID = ID
        Catch ex As Exception
            errors = "Error to set SetupKey " & vbNewLine & FixIt.ErrorDetails(ex)
            EvlevikRetail.Common.Logger.Wrapper.ShowError(errors, Constants.MessageType.Exclamation, True)
        End Try
    End Sub
    Public errors As String = ""


    ''' <summary>
    ''' Returns True for any license the provider accepts, with holder, serial and expiry text in
    ''' licenseInfo. Otherwise it returns False with demo text, and on an exception False with the
    ''' error details.
    ''' </summary>
    Public Function IsLicenseValid() As Boolean Implements BaseRegLicense.ILicensedObject.IsLicenseValid
        Try


            Dim lic As System.ComponentModel.License = Nothing
            If System.ComponentModel.LicenseManager.IsValid(Me.GetType(), Me, lic) Then
                Try
                    lc = CType(lic, BaseRegLicense.BaseLicense)
                Catch ex As Exception
                    EvlevikRetail.Common.Logger.Wrapper.ShowError("Exception under license verifying" & vbNewLine & FixIt.ErrorDetails(ex), Constants.MessageType.Exclamation, True)

                End Try

                licenseInfo = "This product is licensed to:" & vbNewLine & lc.LicensedTo
                licenseInfo &= Environment.NewLine & lc.SerialNumber & lc.Expire

                ' An Expire of DateTime.MaxValue means no end date, so no expiry line is added.
                ' Both branches return True.
                If lc.Expire <> DateTime.MaxValue Then
                    licenseInfo &= Environment.NewLine + "Will expire after " & lc.Expire.ToLongDateString()
                    Return True
                Else
                    licenseInfo &= Environment.NewLine
                    Return True
                End If

            Else

                ' An invalid license only changes the message text and the False result. Nothing
                ' is thrown.
                licenseInfo = Strings.DemoLicense

                Return False
            End If
        Catch ex As Exception
            licenseInfo = "Exception under license verifying, see documentation!" & vbNewLine & "details :" & vbNewLine & FixIt.ErrorDetails(ex)
            Return False
        End Try
    End Function

End Class

#End Region
