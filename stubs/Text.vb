' Stand-in for the outside library EvlevikRetail.Common: links in HTML, regular expressions,
' string helpers. Written from the callers in this repository; called members only.

Imports System.Text.RegularExpressions

Namespace Global.EvlevikRetail.Common.Text

    Public Class HtmlHelper
        Public Enum HrefType
            href = 0
            All = 2
            HrefHrefSrcBackGround = 3
        End Enum

        Private Shared ReadOnly ValueOf As New Regex("(?:=|\()\s*(?:""([^""]*)""?|'([^']*)'?|([^\s>""')]+))", RegexOptions.Singleline)

        ''' <summary>
        ''' The link values (without quotes) of the href, src and background attributes of the
        ''' html, or of each match of pattern when one is given.
        ''' </summary>
        Public Shared Function GetRefFromHtml(ByVal html As String, Optional ByVal type As HrefType = HrefType.All, Optional ByVal pattern As String = "") As String()
            If html Is Nothing Then Return New String() {}
            If pattern Is Nothing OrElse pattern = "" Then
                Select Case type
                    Case HrefType.href : pattern = "\shref\s*=\s*(""[^""]*""|'[^']*'|[^\s>]+)"
                    Case Else : pattern = "\s(href|src|background)\s*=\s*(""[^""]*""|'[^']*'|[^\s>]+)"
                End Select
            End If
            Dim links As New List(Of String)
            For Each m As Match In Regex.Matches(html, pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                Dim value As Match = ValueOf.Match(m.Value)
                If Not value.Success Then Continue For
                links.Add(value.Groups(1).Value & value.Groups(2).Value & value.Groups(3).Value)
            Next
            Return links.ToArray
        End Function
    End Class

End Namespace

Namespace Global.EvlevikRetail.Common.RegexExp

    Public Class FindReplace
        ''' <summary>Flags of the library; 67 = IgnoreCase + Multiline + Singleline.</summary>
        <Flags>
        Public Enum regexExpOptions
            [Default] = 0
            IgnoreCase = 1
            IGNORE_CASE = 1
            Multiline = 2
            ExplicitCapture = 4
            IgnorePatternWhitespace = 32
            Singleline = 64
            SINGLE_LINE = 64
            ''' <summary>Accepted for compatibility: matches are always taken in reading order.</summary>
            RIGHT_TO_LEFT = 128
            Normal = 65
            All = 67
        End Enum

        Public Enum numberMatch
            FIRST_MATCH = 0
        End Enum

        Public Property TextToParse As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal text As String)
            TextToParse = text
        End Sub

        Private Shared Function ToRegexOptions(ByVal options As regexExpOptions) As RegexOptions
            Dim result As RegexOptions = RegexOptions.None
            If (options And regexExpOptions.IgnoreCase) <> 0 Then result = result Or RegexOptions.IgnoreCase
            If (options And regexExpOptions.Multiline) <> 0 Then result = result Or RegexOptions.Multiline
            If (options And regexExpOptions.ExplicitCapture) <> 0 Then result = result Or RegexOptions.ExplicitCapture
            If (options And regexExpOptions.IgnorePatternWhitespace) <> 0 Then result = result Or RegexOptions.IgnorePatternWhitespace
            If (options And regexExpOptions.Singleline) <> 0 Then result = result Or RegexOptions.Singleline
            Return result
        End Function

        Private Function Matches(ByVal pattern As String, ByVal options As regexExpOptions) As MatchCollection
            Return Regex.Matches(If(TextToParse, ""), pattern, ToRegexOptions(options))
        End Function

        ''' <summary>Every match of the pattern in TextToParse; with distinct, each text once; with firstGroup, group 1.</summary>
        Public Function GetMatchArrayList(ByVal pattern As String, Optional ByVal distinct As Boolean = False,
                                          Optional ByVal options As regexExpOptions = regexExpOptions.Normal,
                                          Optional ByVal firstGroup As Boolean = False) As ArrayList
            Dim list As New ArrayList
            For Each m As Match In Matches(pattern, options)
                Dim value As String = If(firstGroup, m.Groups(1).Value, m.Value)
                If Not distinct OrElse Not list.Contains(value) Then list.Add(value)
            Next
            Return list
        End Function

        ''' <summary>The first match in TextToParse, or ""; with firstGroup, its group 1.</summary>
        Public Function GetOneMatch(ByVal pattern As String, Optional ByVal firstGroup As Boolean = False,
                                    Optional ByVal options As regexExpOptions = regexExpOptions.Normal) As String
            Dim m As Match = Regex.Match(If(TextToParse, ""), pattern, ToRegexOptions(options))
            If Not m.Success Then Return ""
            Return If(firstGroup, m.Groups(1).Value, m.Value)
        End Function

        ''' <summary>The match with the given number (FIRST_MATCH is the first), or "".</summary>
        Public Function GetOneMatchByNumber(ByVal pattern As String, ByVal number As numberMatch, ByVal options As regexExpOptions) As String
            Dim all As MatchCollection = Matches(pattern, options)
            If all.Count <= number Then Return ""
            Return all(number).Value
        End Function

        Public Function GetMatchObject(ByVal pattern As String, ByVal fromEnd As Boolean, ByVal options As regexExpOptions) As Match
            Dim all As MatchCollection = Matches(pattern, options)
            If all.Count = 0 Then Return Nothing
            Return If(fromEnd, all(all.Count - 1), all(0))
        End Function

        ''' <summary>The captured groups of the match from group start + 1 on; Nothing without a match.</summary>
        Public Function GetMatchGroups(ByVal m As Match, ByVal start As Integer) As String()
            If m Is Nothing OrElse Not m.Success Then Return Nothing
            Dim groups As New List(Of String)
            For i As Integer = start + 1 To m.Groups.Count - 1
                groups.Add(m.Groups(i).Value)
            Next
            Return groups.ToArray
        End Function

        ''' <summary>TextToParse with each match replaced ($1 refers to groups); TextToParse itself stays.</summary>
        Public Function Replace(ByVal pattern As String, ByVal replacement As String, Optional ByVal literalPattern As Boolean = False,
                                Optional ByVal options As regexExpOptions = regexExpOptions.Normal) As String
            If literalPattern Then pattern = Regex.Escape(pattern)
            Return Regex.Replace(If(TextToParse, ""), pattern, replacement, ToRegexOptions(options))
        End Function

        ''' <summary>TextToParse with each match replaced by the replacement text as it is.</summary>
        Public Function Replace2(ByVal pattern As String, ByVal replacement As String, Optional ByVal options As regexExpOptions = regexExpOptions.Normal) As String
            Return Regex.Replace(If(TextToParse, ""), pattern, Function(m As Match) replacement, ToRegexOptions(options))
        End Function

        ''' <summary>RegexOptions from a number or from names joined by ",", "|", "+" or spaces.</summary>
        Public Shared Function GetRegexOptionsNumber(ByVal options As String) As Integer
            If options Is Nothing Then Return 0
            Dim result As Integer = 0
            For Each name As String In options.Split(New Char() {","c, "|"c, "+"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim number As Integer
                If Integer.TryParse(name, number) Then
                    result = result Or number
                Else
                    result = result Or CInt([Enum].Parse(GetType(RegexOptions), name.Trim, True))
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Applies each line "pattern#replacement#options" to the text ("\#" stands for a "#" in
        ''' the pattern); other lines are passed over.
        ''' </summary>
        Public Shared Function RegexReplacement(ByVal text As String, ByVal lines As String(), ByVal separator As String) As String
            If lines Is Nothing Then Return text
            Const Hidden As String = ChrW(1)
            For Each line As String In lines
                Dim fields As String() = line.Replace("\" & separator, Hidden).Split(New String() {separator}, StringSplitOptions.None)
                If fields.Length <> 3 OrElse fields(0) = "" Then Continue For
                Dim pattern As String = fields(0).Replace(Hidden, "\" & separator)
                text = Regex.Replace(text, pattern, fields(1).Replace(Hidden, separator), CType(GetRegexOptionsNumber(fields(2)), RegexOptions))
            Next
            Return text
        End Function
    End Class

End Namespace

Namespace Global.EvlevikRetail.Common

    Public Class Helper
        ''' <summary>
        ''' The path as one command-line argument. There are no short DOS names here, so the path
        ''' is put in quotes, which also keeps its "\" from being read as escapes.
        ''' </summary>
        Public Function GetDosPath(ByVal path As String) As String
            Return """" & path & """"
        End Function

        Public Class Strings
            Public Shared Function CountSubstringInString(ByVal text As String, ByVal part As String) As Integer
                If text Is Nothing OrElse part Is Nothing OrElse part = "" Then Return 0
                Return (text.Length - text.Replace(part, "").Length) \ part.Length
            End Function

            ''' <summary>The text split at delimiter, each item trimmed of the characters in trimChars; Nothing for an empty text.</summary>
            Public Shared Function StringToArray(ByVal text As String, ByVal delimiter As String, ByVal trimChars As String) As String()
                If text Is Nothing OrElse text = "" Then Return Nothing
                Dim items As String() = text.Split(New String() {delimiter}, StringSplitOptions.None)
                If trimChars <> "" Then
                    For i As Integer = 0 To items.Length - 1
                        items(i) = items(i).Trim(trimChars.ToCharArray)
                    Next
                End If
                Return items
            End Function

            ''' <summary>Adds each item as a key ("key|value" items give a value); a repeated key is kept once.</summary>
            Public Shared Function ArrayToHashTable(ByVal items As ArrayList, ByVal table As Hashtable, ByVal separator As String) As Hashtable
                For Each item As Object In items
                    Dim text As String = item.ToString
                    Dim cut As Integer = text.IndexOf(separator)
                    Dim key As String = If(cut >= 0, text.Substring(0, cut), text)
                    If Not table.ContainsKey(key) Then table.Add(key, If(cut >= 0, text.Substring(cut + separator.Length), ""))
                Next
                Return table
            End Function

            ''' <summary>The keys (or, with values, the values) in sorted order.</summary>
            Public Shared Function HashTableToArrayList(ByVal table As Hashtable, ByVal values As Boolean) As ArrayList
                Dim list As New ArrayList(If(values, table.Values, table.Keys))
                list.Sort(StringComparer.OrdinalIgnoreCase)
                Return list
            End Function

            Public Shared Function RemoveEmptyLinesFromArray(ByVal items As String(), ByVal trimItems As Boolean) As String()
                If items Is Nothing Then Return Nothing
                Dim kept As New List(Of String)
                For Each item As String In items
                    If item IsNot Nothing AndAlso item.Trim <> "" Then kept.Add(If(trimItems, item.Trim, item))
                Next
                Return kept.ToArray
            End Function

            Public Shared Function ArrayListToArray(ByVal items As ArrayList) As String()
                Dim result(items.Count - 1) As String
                For i As Integer = 0 To items.Count - 1
                    result(i) = items(i).ToString
                Next
                Return result
            End Function

            ''' <summary>
            ''' Sorts items in place: those whose file name (with or without extension) is in order
            ''' come first, in that order; the rest follow as they were.
            ''' </summary>
            Public Shared Sub SortByList(ByVal items As String(), ByVal order As String(), ByVal prefix As String)
                If items Is Nothing OrElse order Is Nothing Then Exit Sub
                Dim rank = Function(item As String) As Integer
                               Dim name As String = System.IO.Path.GetFileName(item.Replace("\", "/"))
                               For i As Integer = 0 To order.Length - 1
                                   Dim wanted As String = prefix & order(i)
                                   If String.Equals(name, wanted, StringComparison.OrdinalIgnoreCase) OrElse
                                      String.Equals(System.IO.Path.GetFileNameWithoutExtension(name), wanted, StringComparison.OrdinalIgnoreCase) Then Return i
                               Next
                               Return order.Length
                           End Function
                Dim sorted As String() = items.Select(Function(item, index) New With {item, index}).
                    OrderBy(Function(x) rank(x.item)).ThenBy(Function(x) x.index).Select(Function(x) x.item).ToArray
                Array.Copy(sorted, items, items.Length)
            End Sub

            Private Shared ReadOnly Cyrillic As String = "абвгдеёжзийклмнопрстуфхцчшщъыьэюя"
            Private Shared ReadOnly Latin As String() = {"a", "b", "v", "g", "d", "e", "e", "zh", "z", "i", "y", "k", "l", "m", "n", "o", "p", "r", "s", "t", "u", "f", "kh", "ts", "ch", "sh", "shch", "", "y", "", "e", "yu", "ya"}

            ''' <summary>Russian letters written in Latin ones; with lower, the result in lower case.</summary>
            Public Shared Function RusToLat(ByVal text As String, ByVal lower As Boolean) As String
                If text Is Nothing Then Return ""
                Dim result As New System.Text.StringBuilder
                For Each c As Char In text
                    Dim index As Integer = Cyrillic.IndexOf(Char.ToLower(c))
                    If index < 0 Then
                        result.Append(c)
                    ElseIf Char.IsUpper(c) AndAlso Latin(index) <> "" Then
                        result.Append(Char.ToUpper(Latin(index)(0)) & Latin(index).Substring(1))
                    Else
                        result.Append(Latin(index))
                    End If
                Next
                Return If(lower, result.ToString.ToLower, result.ToString)
            End Function
        End Class
    End Class

End Namespace

Namespace Global.EvlevikRetail.Common.Shell

    Public Class Utils
        ''' <summary>Opens the file in the text viewer "notepad" found on PATH.</summary>
        Public Shared Sub ShowInNotepad(ByVal path As String)
            Process.Start(New ProcessStartInfo("notepad", """" & path & """") With {.UseShellExecute = False})
        End Sub

        ''' <summary>Runs the program (found on PATH when no folder is given), waiting for it when wait is set; its exit code, or 0.</summary>
        Public Shared Function RunAppWait(ByVal program As String, ByVal arguments As String, ByVal style As Logger.Constants.WindowStyle, ByVal wait As Boolean) As Integer
            Dim info As New ProcessStartInfo(program.Trim(""""c), arguments) With {.UseShellExecute = False,
                .CreateNoWindow = (style = Logger.Constants.WindowStyle.Hide)}
            Using p As Process = Process.Start(info)
                If Not wait Then Return 0
                p.WaitForExit()
                Return p.ExitCode
            End Using
        End Function
    End Class

End Namespace
