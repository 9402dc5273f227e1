' Stand-in for the outside library EvlevikRetail.Common: files, folders, streams and encodings.
' Written from the callers in this repository; called members only. Paths are joined with "\" as
' the callers build them (run under MONO_IOMAP=all).

Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Global.EvlevikRetail.Common.Coding
    Public Enum Encode
        [Default]
        UTF8
        UTF8noBOM
        ASCII
        Binary
        SmartDetect
    End Enum

    Public Enum CodePage
        UseEncode = 0
        _1251 = 1251
    End Enum
End Namespace

Namespace Global.EvlevikRetail.Common.IO

    Public Class FilesAndDir
        Public Enum IsRecursion
            yes = 0
            No = 1
        End Enum

        Public Enum Codes
            UTF8 = 1
            SmartDetect = 2
        End Enum

        ''' <summary>Text of the last failed folder operation.</summary>
        Public Shared ErrorString As String = ""

        ''' <summary>"UTF8" when the bytes carry a UTF-8 mark or decode as UTF-8, else "Default".</summary>
        Friend Shared Function DetectEncoding(ByVal bytes As Byte()) As String
            If bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF Then Return "UTF8"
            Try
                Dim strict As New UTF8Encoding(False, True)
                strict.GetString(bytes)
                Return "UTF8"
            Catch ex As DecoderFallbackException
                Return "Default"
            End Try
        End Function

        Friend Shared Function Decode(ByVal bytes As Byte(), ByVal name As String) As String
            Dim enc As Encoding = If(name = "UTF8", Encoding.UTF8, Encoding.Default)
            Dim text As String = enc.GetString(bytes)
            If text.Length > 0 AndAlso text(0) = ChrW(&HFEFF) Then text = text.Substring(1)
            Return text
        End Function

        Public Shared Function FileToString(ByVal path As String, ByVal encoding As Encoding) As String
            If path Is Nothing OrElse Not File.Exists(path) Then Return ""
            Return File.ReadAllText(path, encoding)
        End Function

        ''' <summary>
        ''' Reads the file; code 1 reads it as UTF-8, "" or 2 detects the encoding.
        ''' encodingName receives "UTF8" or "Default". A missing file gives "".
        ''' </summary>
        Public Shared Function FileToString(ByVal path As String, Optional ByVal code As String = "", Optional ByRef encodingName As String = "") As String
            If path Is Nothing OrElse Not File.Exists(path) Then Return ""
            Dim bytes As Byte() = File.ReadAllBytes(path)
            encodingName = If(code = "1", "UTF8", DetectEncoding(bytes))
            Return Decode(bytes, encodingName)
        End Function

        Public Shared Function FileToStringBuilder(ByVal path As String, ByVal encoding As Encoding) As StringBuilder
            Return New StringBuilder(FileToString(path, encoding))
        End Function

        ''' <summary>Lines of the file split at delimiter (a CRLF delimiter also splits at LF); Nothing when the file is missing.</summary>
        Public Shared Function FileToArray(ByVal path As String, ByVal delimiter As String, Optional ByVal code As Codes = Codes.SmartDetect) As String()
            If path Is Nothing OrElse Not File.Exists(path) Then Return Nothing
            Dim text As String = FileToString(path, CStr(CInt(code)), "")
            If delimiter = vbCrLf Then text = text.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
            Return text.Split(New String() {delimiter}, StringSplitOptions.None)
        End Function

        ''' <summary>Writes the text as UTF-8 without a byte order mark.</summary>
        Public Shared Function WriteFile(ByVal path As String, ByVal text As String, Optional ByRef err As String = "") As Boolean
            Return WriteEncodedFile(path, text, New UTF8Encoding(False), False, err)
        End Function

        Public Shared Function WriteFile(ByVal path As String, ByVal text As String, ByVal encoding As Encoding, Optional ByVal append As Boolean = False, Optional ByRef err As String = "") As Boolean
            Return WriteEncodedFile(path, text, encoding, append, err)
        End Function

        ''' <summary>Writes or appends the text in the encoding, making the folder when missing; a failure is returned in err.</summary>
        Public Shared Function WriteEncodedFile(ByVal path As String, ByVal text As String, ByVal encoding As Encoding, ByVal append As Boolean, ByRef err As String) As Boolean
            Try
                Directory.CreateDirectory(System.IO.Path.GetDirectoryName(path))
                Using writer As New StreamWriter(path, append, encoding)
                    writer.Write(text)
                End Using
                Return True
            Catch ex As Exception
                err = ex.Message
                Return False
            End Try
        End Function

        Public Shared Sub AppendToFile(ByVal path As String, ByVal text As String)
            File.AppendAllText(path, text, New UTF8Encoding(False))
        End Sub

        Public Shared Function FileDelete(ByVal path As String, Optional ByRef err As String = "") As Boolean
            Try
                If File.Exists(path) Then File.Delete(path)
                Return True
            Catch ex As Exception
                err = ex.Message
                Return False
            End Try
        End Function

        Public Shared Function CreateDir(ByVal path As String, ByRef err As String) As Boolean
            Try
                Directory.CreateDirectory(path)
                Return True
            Catch ex As Exception
                err = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>True when the folder is gone afterwards; otherwise ErrorString says why.</summary>
        Public Shared Function DeleteDir(ByVal path As String, ByVal recursive As Boolean) As Boolean
            Try
                If Directory.Exists(path) Then Directory.Delete(path, recursive)
                Return True
            Catch ex As Exception
                ErrorString = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Copies the files whose names match the regular expression, with their subfolders.</summary>
        Public Shared Sub CopyDirRecurse(ByVal source As String, ByVal target As String, ByVal pattern As String, ByVal overwrite As Boolean)
            If Not Directory.Exists(source) Then Exit Sub
            Directory.CreateDirectory(target)
            For Each file As String In Directory.GetFiles(source)
                Dim name As String = System.IO.Path.GetFileName(file)
                If Regex.IsMatch(name, pattern) Then System.IO.File.Copy(file, target & "\" & name, overwrite)
            Next
            For Each folder As String In Directory.GetDirectories(source)
                CopyDirRecurse(folder, target & "\" & System.IO.Path.GetFileName(folder), pattern, overwrite)
            Next
        End Sub

        Public Shared Sub CopyFile(ByVal source As String, ByVal target As String, ByVal overwrite As Boolean)
            If File.Exists(target) AndAlso Not overwrite Then Exit Sub
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(target))
            File.Copy(source, target, overwrite)
        End Sub

        ''' <summary>Replaces find with replacement in the file, as a regular expression when isRegex.</summary>
        Public Shared Sub ReplaceInFile(ByVal path As String, ByVal find As String, ByVal replacement As String, ByVal isRegex As Boolean)
            If Not File.Exists(path) Then Exit Sub
            Dim name As String = ""
            Dim text As String = FileToString(path, "", name)
            text = If(isRegex, Regex.Replace(text, find, replacement), text.Replace(find, replacement))
            File.WriteAllText(path, text, If(name = "UTF8", New UTF8Encoding(False), Encoding.Default))
        End Sub

        ''' <summary>
        ''' A resource embedded in the assembly at assemblyPath, found by the end of its name: text
        ''' as a String, a picture as an object with Save(path, format). Nothing when absent.
        ''' </summary>
        Public Shared Function GetEmbeddedResource(ByVal assemblyPath As String, ByVal name As String, ByVal resourceNamespace As String) As Object
            Dim asm As Reflection.Assembly = Reflection.Assembly.LoadFrom(assemblyPath)
            For Each resource As String In asm.GetManifestResourceNames()
                If resource = name OrElse resource.EndsWith("." & name, StringComparison.OrdinalIgnoreCase) Then
                    Using stream As Stream = asm.GetManifestResourceStream(resource)
                        Dim bytes(CInt(stream.Length) - 1) As Byte
                        stream.Read(bytes, 0, bytes.Length)
                        Select Case System.IO.Path.GetExtension(name).ToLower
                            Case ".gif", ".png", ".jpg", ".jpeg", ".bmp", ".ico"
                                Return New Draw.PictureResource(bytes)
                            Case Else
                                Return Decode(bytes, "UTF8")
                        End Select
                    End Using
                End If
            Next
            Return Nothing
        End Function

        Private Shared Function MatchesFilter(ByVal name As String, ByVal filter As String) As Boolean
            If filter Is Nothing OrElse filter.Trim = "" Then Return True
            For Each part As String In filter.Split(New Char() {" "c, ";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                If part.StartsWith(".") Then part = "*" & part
                Dim pattern As String = "^" & Regex.Escape(part).Replace("\*", ".*").Replace("\?", ".") & "$"
                If Regex.IsMatch(name, pattern, RegexOptions.IgnoreCase) Then Return True
            Next
            Return False
        End Function

        Private Shared Function Sorted(ByVal items As String()) As String()
            Array.Sort(items, StringComparer.OrdinalIgnoreCase)
            Return items
        End Function

        ''' <summary>
        ''' Adds to list the files of path (and, with IsRecursion.yes, of its subfolders) whose names
        ''' match the wildcard filter ("*.htm*", ".htm*", "*.png *.gif"), contain namePart and do
        ''' not match the regular expression exclude; full paths or, without fullPath, names.
        ''' </summary>
        Public Shared Sub GetFilesListByFilter(ByVal path As String, ByVal list As ArrayList, ByVal recursion As IsRecursion, ByVal filter As String,
                                               ByVal exclude As String, ByVal namePart As String, ByVal fullPath As Boolean)
            If path Is Nothing OrElse Not Directory.Exists(path) Then Exit Sub
            path = path.TrimEnd("\"c, "/"c)
            For Each file As String In Sorted(Directory.GetFiles(path))
                Dim name As String = System.IO.Path.GetFileName(file)
                If Not MatchesFilter(name, filter) Then Continue For
                If namePart <> "" AndAlso name.IndexOf(namePart, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                If exclude <> "" AndAlso Regex.IsMatch(name, exclude, RegexOptions.IgnoreCase) Then Continue For
                list.Add(If(fullPath, path & "\" & name, name))
            Next
            If recursion = IsRecursion.yes Then
                For Each folder As String In Sorted(Directory.GetDirectories(path))
                    GetFilesListByFilter(path & "\" & System.IO.Path.GetFileName(folder), list, recursion, filter, exclude, namePart, fullPath)
                Next
            End If
        End Sub

        Public Shared Sub GetFilesListRecursion(ByVal path As String, ByVal list As ArrayList, ByVal recursion As IsRecursion, ByVal filter As String, ByVal exclude As String)
            GetFilesListByFilter(path, list, recursion, filter, exclude, "", True)
        End Sub

        ''' <summary>Adds to list the full paths of the subfolders of path matching filter, nested ones too with IsRecursion.yes.</summary>
        Public Shared Sub GetFoldersListRecursion(ByVal path As String, ByVal list As ArrayList, ByVal recursion As IsRecursion, ByVal filter As String, ByVal exclude As String)
            If path Is Nothing OrElse Not Directory.Exists(path) Then Exit Sub
            path = path.TrimEnd("\"c, "/"c)
            For Each folder As String In Sorted(Directory.GetDirectories(path))
                Dim name As String = System.IO.Path.GetFileName(folder)
                If exclude <> "" AndAlso Regex.IsMatch(name, exclude, RegexOptions.IgnoreCase) Then Continue For
                If MatchesFilter(name, filter) Then list.Add(path & "\" & name)
                If recursion = IsRecursion.yes Then GetFoldersListRecursion(path & "\" & name, list, recursion, filter, exclude)
            Next
        End Sub

        Private Shared Function Parts(ByVal path As String) As List(Of String)
            Return New List(Of String)(path.Replace("/", "\").Split(New Char() {"\"c}, StringSplitOptions.RemoveEmptyEntries))
        End Function

        ''' <summary>
        ''' The link from the folder holding fromFile to target, with "/" separators: "../" for each
        ''' level up. A target ending in "\" is a folder and the link ends in "/". Relative paths are
        ''' taken under root.
        ''' </summary>
        Public Shared Function GetRelativePathFromCurrentFile(ByVal fromFile As String, ByVal target As String, ByVal root As String) As String
            If Not System.IO.Path.IsPathRooted(fromFile) Then fromFile = root & "\" & fromFile
            If Not System.IO.Path.IsPathRooted(target) Then target = root & "\" & target
            Dim isFolder As Boolean = target.EndsWith("\") OrElse target.EndsWith("/")
            Dim source As List(Of String) = Parts(fromFile)
            source.RemoveAt(source.Count - 1)
            Dim dest As List(Of String) = Parts(target)
            Dim same As Integer = 0
            Do While same < source.Count AndAlso same < dest.Count AndAlso String.Equals(source(same), dest(same), StringComparison.OrdinalIgnoreCase)
                same += 1
            Loop
            Dim link As New StringBuilder
            For i As Integer = same To source.Count - 1
                link.Append("../")
            Next
            For i As Integer = same To dest.Count - 1
                link.Append(dest(i))
                If i < dest.Count - 1 OrElse isFolder Then link.Append("/")
            Next
            Return link.ToString
        End Function

        ''' <summary>path with levels folders taken off its end, written with "\" separators.</summary>
        Public Shared Function BackToRoot(ByVal path As String, ByVal levels As Integer) As String
            path = path.Replace("/", "\")
            For i As Integer = 1 To levels
                Dim cut As Integer = path.TrimEnd("\"c).LastIndexOf("\"c)
                If cut < 0 Then Exit For
                path = path.Substring(0, cut)
            Next
            Return path
        End Function

        Public Shared Function AppendTerminalBackSlash(ByVal path As String) As String
            If path.EndsWith("\") Then Return path
            Return path & "\"
        End Function

        Private Shared ReadOnly BadNameChars As Char() = "\/:*?""<>|".ToCharArray

        ''' <summary>The name with each character that Windows forbids in file names turned into "_".</summary>
        Public Shared Function GetSafeFileName(ByVal name As String) As String
            Dim chars As Char() = name.ToCharArray
            For i As Integer = 0 To chars.Length - 1
                If Array.IndexOf(BadNameChars, chars(i)) >= 0 OrElse Char.IsControl(chars(i)) Then chars(i) = "_"c
            Next
            Return New String(chars)
        End Function

        ''' <summary>True when the text is no full local path: empty, relative, or holding a forbidden character.</summary>
        Public Shared Function IsBadFileName(ByVal name As String) As Boolean
            If name Is Nothing OrElse name.Trim = "" Then Return True
            If Not System.IO.Path.IsPathRooted(name) Then Return True
            Return System.IO.Path.GetFileName(name.Replace("\", "/")).IndexOfAny(BadNameChars) >= 0
        End Function
    End Class

    Public Class Streams
        Private Shared Function GetEncoding(ByVal encode As Coding.Encode, ByVal codePage As Coding.CodePage) As Encoding
            If codePage <> Coding.CodePage.UseEncode Then Return Encoding.GetEncoding(CInt(codePage))
            Select Case encode
                Case Coding.Encode.UTF8 : Return New UTF8Encoding(True)
                Case Coding.Encode.UTF8noBOM : Return New UTF8Encoding(False)
                Case Coding.Encode.ASCII : Return Encoding.ASCII
                Case Else : Return Encoding.Default
            End Select
        End Function

        ''' <summary>The file's text; SmartDetect chooses UTF-8 or Default from the bytes.</summary>
        Public Function FileToStrBuilder(ByVal path As String, ByVal encode As Coding.Encode, ByVal codePage As Coding.CodePage) As StringBuilder
            Dim bytes As Byte() = File.ReadAllBytes(path)
            Dim name As String = If(encode = Coding.Encode.UTF8 OrElse encode = Coding.Encode.UTF8noBOM, "UTF8", "Default")
            If encode = Coding.Encode.SmartDetect Then name = FilesAndDir.DetectEncoding(bytes)
            Return New StringBuilder(FilesAndDir.Decode(bytes, name))
        End Function

        ''' <summary>Writes the text in the encoding; a code page other than UseEncode chooses the encoding instead.</summary>
        Public Sub StringBuilderToFile(ByVal text As StringBuilder, ByVal path As String, ByVal encode As Coding.Encode, Optional ByVal codePage As Coding.CodePage = Coding.CodePage.UseEncode)
            File.WriteAllText(path, text.ToString, GetEncoding(encode, codePage))
        End Sub

        Public Sub ReplaceInFile(ByVal path As String, ByVal find As String, ByVal replacement As String, ByVal encoding As Encoding)
            If Not File.Exists(path) Then Exit Sub
            File.WriteAllText(path, File.ReadAllText(path, encoding).Replace(find, replacement), encoding)
        End Sub
    End Class

End Namespace
