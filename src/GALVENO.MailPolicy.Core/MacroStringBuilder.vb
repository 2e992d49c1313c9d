Imports GALVENO.MailPolicy.Core.Logging
Imports System.IO
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Public Class MacroStringBuilder

    Private Shared Log As ILogger = LogManager.GetLogger("MacroStringBuilder")

    ''' <summary>
    ''' SetMacro, GetMacro, Clear, Count, Macros and Clone all lock on this object.
    ''' </summary>
    Private ReadOnly _syncRoot As New Object()
    ''' <summary>
    ''' The Macro keys are case insensitive! e.g. "##Recipient" = "##recipient"
    ''' </summary>
    Private ReadOnly _macroDictionary As Dictionary(Of String, String)

    ''' <summary>
    ''' The MacroPrefix can be used to replace recipient specific macros, e.g. "##rec_1_firstname" instead of "##firstname"
    ''' </summary>
    Private _macroPrefix As String = String.Empty

#Region " Constructor "

    Public Sub New()
        ' Keys ignore case, so SetMacro("Name") and a template "##NAME" refer to the same
        ' entry.
        _macroDictionary = New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)
    End Sub

#End Region

#Region " Properties "

    Public Property MacroPrefix() As String
        Get
            Return _macroPrefix
        End Get
        Set(ByVal value As String)
            _macroPrefix = value
        End Set
    End Property

#End Region

#Region " Methods "

    Friend Shared Function ContainsRecipientRelatedMacro(ByVal value As String) As Boolean
        If (Not String.IsNullOrEmpty(value)) Then
            Return (value.IndexOf("@@recipient", StringComparison.InvariantCultureIgnoreCase) >= 0)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Empty values are never stored. Nothing or an empty string removes the entry, so a
    ''' missing name and an empty value both leave the placeholder unresolved. macroName must
    ''' not be Nothing.
    ''' </summary>
    Public Sub SetMacro(ByVal macroName As String, ByVal val As Object)
        Dim value As String = String.Empty
        If (val IsNot Nothing) Then
            value = val.ToString()
        End If
        SyncLock _syncRoot
            Dim isValueEmpty = String.IsNullOrEmpty(value)
            If (_macroDictionary.ContainsKey(macroName)) Then
                'Remove or Replace
                If (isValueEmpty) Then
                    _macroDictionary.Remove(macroName)
                Else
                    _macroDictionary(macroName) = value
                End If
            Else
                ' Add
                If (Not isValueEmpty) Then
                    _macroDictionary.Add(macroName, value)
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Trimming also strips the whitespace that the HTML pattern can include in an @@ name.
    ''' When a prefix is set, the prefixed key is read if it exists, else the plain key: prefix
    ''' "rec_1_" with "firstname" reads "rec_1_firstname". A missing key gives String.Empty, never Nothing.
    ''' </summary>
    Public Function GetMacro(ByVal macroName As String) As String
        SyncLock _syncRoot
            macroName = macroName.Trim()
            'Use prefixed Macro if it exists else default Macro
            If (Not String.IsNullOrEmpty(MacroPrefix)) AndAlso _macroDictionary.ContainsKey(MacroPrefix + macroName) Then
                Return _macroDictionary(MacroPrefix + macroName)
            Else
                Return If(_macroDictionary.ContainsKey(macroName), _macroDictionary(macroName), String.Empty)
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes all values
    ''' </summary>
    Public Sub Clear()
        SyncLock _syncRoot
            _macroDictionary.Clear()
        End SyncLock
    End Sub

    Public Function Count() As Integer
        SyncLock _syncRoot
            Return _macroDictionary.Count()
        End SyncLock
    End Function

    ''' <summary>
    ''' Gives the same result as BuildTextString(String); the initial value of result is always
    ''' overwritten.
    ''' </summary>
    Public Function GetResultString(ByVal source As String) As String
        Dim result As String = String.Empty
        BuildTextString(source, result)
        Return result
    End Function

    Public Function BuildTextString(ByVal source As String) As String
        Dim result As String = Nothing
        BuildTextString(source, result)
        Return result
    End Function

    ''' <summary>
    ''' When the text has no placeholder, returns False and sets result to source unchanged. A
    ''' placeholder may carry a function, as in "##name==func(args)". source must not be
    ''' Nothing.
    ''' </summary>
    Public Function BuildTextString(ByVal source As String, ByRef result As String) As Boolean

        '#1 Guid which gets inserted for ##macro which could not be replaced.
        '   This allows us to check if all lines containing unreplaced ##macros have to be removed
        Dim rowGuid = Guid.NewGuid().ToString()


        Dim match As Match = _txtRtfPatternWithFunction.Match(source)
        If Not match.Success Then
            result = source
            Return False
        End If

        Dim sb As New Text.StringBuilder()
        Dim currentIndex As Integer = 0

        Do
            If match.Index <> currentIndex Then
                sb.Append(source, currentIndex, match.Index - currentIndex)
            End If
            currentIndex = match.Index + match.Length

            ' Ignore variable if it is within curly brackets
            If match.Index > 0 AndAlso source.Substring(match.Index - 1, 3) = "{##" Then
                ' Only "{##" is excluded this way, so "{@@name" is still resolved. No closing
                ' bracket is required.
                sb.Append(source, match.Index, match.Length)
            Else

                ' Group 3 holds the ## name, group 5 the @@ name, group 7 the function name
                ' and group 8 its raw arguments.
                Dim macro As String = match.Groups(3).Value
                If String.IsNullOrEmpty(macro) Then
                    macro = match.Groups(5).Value
                End If
                Dim macroFunc = match.Groups(7).Value
                Dim macroFuncParams = match.Groups(8).Value

                Dim value As String = ""

                ' Line breaks in "info" become spaces so it stays on one line. A name ending
                ' in "_Enter" reads the macro without that suffix, so "info_Enter" reads
                ' "info".
                If macro = "info" Then
                    value = GetMacro(macro).Replace(Environment.NewLine, " ")
                ElseIf macro.EndsWith("info_Enter") Then
                    value = GetMacro(macro.Substring(0, macro.Length - "_Enter".Length)).Replace(Environment.NewLine, Environment.NewLine)
                Else
                    value = GetMacro(macro)
                End If


                ' A failing function empties the value, so a ## placeholder then removes its
                ' line instead of aborting the whole build.
                If Not String.IsNullOrEmpty(macroFunc) Then
                    Try
                        value = BuildMacroFunction(value, macroFunc, macroFuncParams)
                    Catch ex As Exception
                        value = ""
                    End Try
                End If

                If (Not String.IsNullOrEmpty(value)) Then
                    sb.Append(value)
                Else
                    If match.Value.StartsWith("##") Then
                        'Append GUID in case insert macro wouldn't be replaced
                        sb.Append(rowGuid)
                    ElseIf match.Value.StartsWith("@@") Then
                        'Remove the space for @@ tags which are not replaced
                        If (source.Length > currentIndex AndAlso source(currentIndex) = " ") Then
                            ' The pattern does not consume the space after an @@ name, so that
                            ' space is skipped here to avoid a double space.
                            currentIndex += 1
                        End If
                    End If
                End If
            End If
            match = match.NextMatch()
        Loop While match.Success

        If currentIndex < source.Length Then
            sb.Append(source, currentIndex, source.Length - currentIndex)
        End If


        'Remove all lines containing any ##macros which couldn't get replaced
        Dim result2 As New Text.StringBuilder()
        ' Updated only for kept lines; True when the last kept line has text.
        Dim lastLineWasTextRow As Boolean = False

        Using sr As New StringReader(sb.ToString())
            Do
                Dim line = sr.ReadLine()
                If (line Is Nothing) Then Exit Do
                If (Not line.Contains(rowGuid)) Then
                    ' AppendLine ends every kept line with a break, including the last one.
                    result2.AppendLine(line)
                    lastLineWasTextRow = Not String.IsNullOrEmpty(line)
                End If
            Loop
        End Using

        result = result2.ToString()

        'Fix an issue for the case when this macro was the last line before a defined footer length,
        ' a line break was added in the end:
        If (lastLineWasTextRow) Then
            ' Removes the break that AppendLine added after a non-empty last line, so "A", "B"
            ' gives "A\r\nB", not "A\r\nB\r\n". After an empty last line the break stays.
            result = result.Substring(0, result.Length - Environment.NewLine.Length)
        End If

        Return True
    End Function

    Public Function BuildHtmlString(ByVal sourceHtml As String) As String
        Dim result As String = Nothing
        BuildHtmlString(sourceHtml, result)
        Return result
    End Function

    Public Function BuildHtmlString(ByVal source As String, ByRef result As String) As Boolean

        ' Only the part returned by HtmlHelper.GetBody is scanned, and ReplaceBody puts the
        ' edited part back into source.
        Dim html As String = HtmlHelper.GetBody(source)
        Dim match As Match = _htmlVarFinderWithFunction.Match(html)

        If Not match.Success Then
            result = source
            Return False
        End If

        '#1 Guid which gets inserted for ##macro which could not be replaced.
        '   This allows us to check if all lines containing unreplaced ##macros have to be removed
        Dim rowGuid = Guid.NewGuid().ToString()
        ' The line splitting below runs only when at least one ## placeholder stayed
        ' unresolved.
        Dim hasAnyMacroReplaceFailed As Boolean = False

        Dim sb As New Text.StringBuilder()
        Dim currentIndex As Integer = 0
        Do
            If match.Index <> currentIndex Then
                sb.Append(html, currentIndex, match.Index - currentIndex)
            End If
            currentIndex = match.Index + match.Length

            ' Ignore variable if it is within curly brackets
            If match.Index > 0 AndAlso html.Substring(match.Index - 1, 3) = "{##" Then
                sb.Append(html, match.Index, match.Length)
            Else
                Dim macro As String = match.Groups(3).Value
                If String.IsNullOrEmpty(macro) Then
                    macro = match.Groups(5).Value.Trim()
                End If

                Dim macroFunc = match.Groups(7).Value
                ' Arguments are HTML-decoded because they are read from markup, so "&amp;"
                ' becomes "&".
                Dim macroFuncParams = HttpUtility.HtmlDecode(match.Groups(8).Value)

                Dim value As String = ""
                If macro = "info" Then
                    value = GetMacro(macro).Replace(Environment.NewLine, " ")
                ElseIf macro.EndsWith("info_Enter") Then
                    ' In HTML, the line breaks of a "_Enter" macro become "<br/>".
                    value = GetMacro(macro.Substring(0, macro.Length - "_Enter".Length)).Replace(Environment.NewLine, "<br/>")
                Else
                    value = GetMacro(macro)
                End If

                If Not String.IsNullOrEmpty(macroFunc) Then
                    Try
                        value = BuildMacroFunction(value, macroFunc, macroFuncParams)
                    Catch ex As Exception
                        value = ""
                    End Try
                End If

                'Fix new line
                value = value.Replace(Environment.NewLine, "<br/>")

                ' Breaks become "<br/>" only after the function has run, so function arguments
                ' match the raw line breaks.
                If (Not String.IsNullOrEmpty(value)) Then
                    sb.Append(value)
                    ' For an @@ name the HTML match can include one trailing whitespace. It is
                    ' written back only when a value was inserted, so an empty @@ placeholder
                    ' takes its space with it.
                    If (match.Value.EndsWith(" ")) Then
                        sb.Append(" ")
                    End If
                Else
                    If match.Value.StartsWith("##") Then
                        'Append GUID in case insert macro wouldn't be replaced
                        sb.Append(rowGuid)
                        hasAnyMacroReplaceFailed = True
                    End If
                End If
            End If
            match = match.NextMatch()
        Loop While match.Success

        If currentIndex < html.Length Then
            sb.Append(html, currentIndex, html.Length - currentIndex)
        End If

        html = sb.ToString()

        If (hasAnyMacroReplaceFailed) Then

            ' HTML "lines" are the parts between body, <br>, <hr> and table row and cell tags.
            ' If the markup contains "<!-- <br" in any case, row and cell tags are not used as
            ' boundaries.
            Dim htmlBRFinder = _htmlBRFinder
            If html.ToLower().IndexOf("<!-- <br") > -1 Then
                htmlBRFinder = _htmlBRFinderWithoutTable
            End If

            Dim matches As MatchCollection = htmlBRFinder.Matches(html)
            ' With no boundary the whole body counts as one line, so a single unresolved ##
            ' empties it.
            If matches.Count = 0 Then
                html = If(html.Contains(rowGuid), "", html)
            Else
                Dim currentPos As Integer = 0
                Dim lines As New List(Of Tuple(Of String, String))
                For Each m2 As Match In matches
                    ' Each part is kept together with the tag that ends it, and the two are
                    ' dropped together. For example, "Dear ##title X<br>Hi" with no title
                    ' gives "Hi".
                    lines.Add(New Tuple(Of String, String)(html.Substring(currentPos, m2.Index - currentPos), m2.Value))
                    currentPos = m2.Index + m2.Length
                Next
                ' The text after the last boundary has no closing tag.
                lines.Add(New Tuple(Of String, String)(html.Substring(currentPos, html.Length - currentPos), ""))

                Dim sb2 As New Text.StringBuilder()
                For Each line In lines
                    'Only append lines without any rowGuid (<-- GUID will only be inserted in case macro replacement failed )
                    If (Not line.Item1.Contains(rowGuid)) Then
                        sb2.Append(line.Item1)
                        sb2.Append(line.Item2)
                    End If
                Next

                html = sb2.ToString()
            End If
        End If

        result = HtmlHelper.ReplaceBody(source, html)
        Return True
    End Function

    ''' <summary>
    ''' Function names ignore case. Unknown names and empty values pass the value through
    ''' unchanged.
    ''' </summary>
    Private Function BuildMacroFunction(ByVal value As String, ByVal macroFunc As String, ByVal macroFuncParams As String) As String
        If Not String.IsNullOrEmpty(value) Then
            Select Case macroFunc.ToLower()
                Case "textbetween"
                    Return FuncTextBetween(value, macroFuncParams)
                Case "substring"
                    Return FuncSubstring(value, macroFuncParams)
            End Select
        End If
        Return value
    End Function

    ''' <summary>
    ''' Allows to extract a substring from the source value
    ''' Params for extraction definition are passed in parantheses as additional parameters, Notation: "leftText;rightText"
    ''' </summary>
    Private Function FuncTextBetween(ByVal value As String, ByVal macroFuncParams As String) As String
        ' Empty entries are dropped, so both markers must be non-empty: "[;]" works, but ";]"
        ' yields String.Empty.
        Dim params = macroFuncParams.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
        If (params.Length <> 2) Then
            Return String.Empty
        End If

        Dim startIndex As Integer = 0
        Dim endIndex As Integer = value.Length - 1

        If (Not String.IsNullOrEmpty(params(0))) Then
            ' The result runs from just after the first left marker to the last right marker,
            ' ignoring case. For "a[bc]d" with "[;]", start is 2 and end is 4, giving "bc".
            startIndex = value.IndexOf(params(0), StringComparison.InvariantCultureIgnoreCase) + params(0).Length
        End If
        If (Not String.IsNullOrEmpty(params(1))) Then
            endIndex = value.LastIndexOf(params(1), StringComparison.InvariantCultureIgnoreCase)
        End If


        Dim length = endIndex - startIndex
        ' An empty, inverted or out-of-range span gives String.Empty instead of throwing.
        If (length <= 0 OrElse startIndex >= value.Length OrElse startIndex + length > value.Length) Then
            Return String.Empty
        End If

        Return value.Substring(startIndex, length)
    End Function

    ''' <summary>
    ''' Allows to extract a substring from the source value via index
    ''' Params for extraction definition are passed in parantheses as additional parameters, Notation: "startIndex;endIndex"
    ''' </summary>
    Private Function FuncSubstring(ByVal value As String, ByVal macroFuncParams As String) As String
        ' Params are the start and end index, with the end excluded: "2;5" on "abcdefgh" gives
        ' length 3, "cde".
        Dim params = macroFuncParams.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
        If (params.Length <> 2) Then
            Return String.Empty
        End If

        Dim startIndex As Integer = 0
        Dim endIndex As Integer = value.Length - 1

        ' A part that is not an integer falls back to 0 or to value.Length - 1, so "x;3" reads
        ' as "0;3".
        If (Not Integer.TryParse(params(0), startIndex)) Then
            startIndex = 0
        End If
        If (Not Integer.TryParse(params(1), endIndex)) Then
            endIndex = value.Length - 1
        End If


        Dim length = endIndex - startIndex
        ' A negative start passes this check and makes Substring throw, which the callers turn
        ' into an empty value.
        If (length <= 0 OrElse startIndex >= value.Length OrElse startIndex + length > value.Length) Then
            Return String.Empty
        End If

        Return value.Substring(startIndex, length)
    End Function


    Public Function BuildRtfString(ByVal sourceRtf As String) As String
        Dim result As String = Nothing
        BuildRtfString(sourceRtf, result)
        Return result
    End Function


    ''' <summary>
    ''' Placeholders are found in the plain text of the RTF. Their positions index that text,
    ''' where they are replaced in place, so the text around keeps its formatting. Returns False
    ''' with source unchanged when there is no placeholder.
    ''' </summary>
    Public Function BuildRtfString(ByVal source As String, ByRef result As String) As Boolean

        '#1 Guid which gets inserted for ##macro which could not be replaced.
        '   This allows us to check if all lines containing unreplaced ##macros have to be removed
        Dim rowGuid = Guid.NewGuid().ToString()

        Using rtf1 As New RichTextBox()
            rtf1.Rtf = source
            Dim txt As String = rtf1.Text

            Dim match As Match = _txtRtfPatternWithFunction.Match(txt)
            If Not match.Success Then
                result = source
                Return False
            End If

            ' Documents with table cells ("\cell") are edited as raw RTF by
            ' BuildRtfStringSimpleReplace instead.
            If (source.Contains("\cell")) Then
                Return BuildRtfStringSimpleReplace(source, result)
            End If

            ' Placeholders are replaced in place, last first, so the positions found in txt stay valid
            ' and the text around them keeps its formatting: copying the pieces into a second box
            ' loses their line ends under Mono.
            Dim replacements As New List(Of Tuple(Of Integer, Integer, String))
            Do
                Dim index As Integer = match.Index + match.Length

                ' Ignore variable if it is within curly brackets
                If Not (match.Index > 0 AndAlso txt.Substring(match.Index - 1, 3) = "{##") Then
                    Dim macro As String = match.Groups(3).Value
                    If String.IsNullOrEmpty(macro) Then
                        macro = match.Groups(5).Value
                    End If
                    Dim macroFunc = match.Groups(7).Value
                    Dim macroFuncParams = match.Groups(8).Value

                    Dim value As String = ""

                    If macro = "info" Then
                        value = GetMacro(macro).Replace(Environment.NewLine, " ")
                    ElseIf macro.EndsWith("info_Enter") Then
                        value = GetMacro(macro.Substring(0, macro.Length - "_Enter".Length)).Replace(Environment.NewLine, Environment.NewLine)
                    Else
                        value = GetMacro(macro)
                    End If


                    If Not String.IsNullOrEmpty(macroFunc) Then
                        Try
                            value = BuildMacroFunction(value, macroFunc, macroFuncParams)
                        Catch ex As Exception
                            value = ""
                        End Try
                    End If

                    If (Not String.IsNullOrEmpty(value)) Then
                        replacements.Add(Tuple.Create(match.Index, match.Length, value))
                    ElseIf match.Value.StartsWith("##") Then
                        'Insert GUID in case insert macro wouldn't be replaced
                        replacements.Add(Tuple.Create(match.Index, match.Length, rowGuid))
                    ElseIf match.Value.StartsWith("@@") Then
                        'Remove the space for @@ tags which are not replaced, as BuildTextString does
                        replacements.Add(Tuple.Create(match.Index, If(txt.Length > index AndAlso txt(index) = " ", match.Length + 1, match.Length), ""))
                    End If
                End If
                match = match.NextMatch()
            Loop While match.Success

            For Each item In Enumerable.Reverse(replacements)
                ' The inserted value takes the font and color of the first character of the
                ' placeholder.
                rtf1.Select(item.Item1, 1)
                Dim font = rtf1.SelectionFont
                Dim color = rtf1.SelectionColor
                rtf1.Select(item.Item1, item.Item2)
                rtf1.SelectedText = item.Item3
                If item.Item3.Length > 0 Then
                    rtf1.Select(item.Item1, item.Item3.Length)
                    rtf1.SelectionFont = font
                    rtf1.SelectionColor = color
                End If
            Next

            'Remove all lines containing any ##macros which couldn't get replaced
            Dim guidAt = rtf1.Text.LastIndexOf(rowGuid)
            Do While guidAt >= 0
                Dim plain = rtf1.Text
                Dim lineStart = plain.LastIndexOf(ChrW(10), guidAt) + 1
                Dim lineEnd = plain.IndexOf(ChrW(10), guidAt)
                rtf1.Select(lineStart, If(lineEnd < 0, plain.Length, lineEnd + 1) - lineStart)
                rtf1.SelectedText = ""
                guidAt = rtf1.Text.LastIndexOf(rowGuid)
            Loop

            result = rtf1.Rtf
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Works on raw RTF. It splits at "\line" words not preceded by a backslash and resolves
    ''' only names made of letters and digits, with no functions, "_" or "-". An unresolved ##
    ''' drops its segment together with the "\line". Returns False with source unchanged when
    ''' there is no "\line".
    ''' </summary>
    Private Function BuildRtfStringSimpleReplace(ByVal source As String, ByRef result As String) As Boolean
        Dim match As Match = _rtfLinePattern.Match(source)
        If Not match.Success Then
            result = source
            Return False
        End If

        Dim sb As New Text.StringBuilder()
        Dim nextIndex As Integer

        Do
            Dim line = match.Value
            'From here on, it is the same as for text
            Dim match2 As Match = _txtRtfPatternSingleLine.Match(line)

            If match2.Success Then

                Dim sb2 As New Text.StringBuilder()
                Dim currentIndex As Integer = 0
                Dim skipLine As Boolean = False

                Do
                    If match2.Index <> currentIndex Then
                        sb2.Append(line, currentIndex, match2.Index - currentIndex)
                    End If
                    currentIndex = match2.Index + match2.Length

                    ' Ignore variable if it is within curly brackets
                    If match2.Index > 0 AndAlso line.Substring(match2.Index - 1, 3) = "{##" Then
                        sb2.Append(line, match2.Index, match2.Length)
                    Else
                        ' Substring(2) strips the "##" or "@@".
                        Dim value As String = GetMacro(match2.Value.Substring(2))
                        If (Not String.IsNullOrEmpty(value)) Then
                            sb2.Append(value)
                        Else
                            If match2.Value.StartsWith("##") Then
                                'Remove the whole line in case insert macro wouldn't be replaced
                                skipLine = True
                                Exit Do
                            ElseIf match2.Value.StartsWith("@@") AndAlso line.Length > currentIndex AndAlso line(currentIndex) = " " Then
                                currentIndex += 1
                            End If
                        End If
                    End If
                    match2 = match2.NextMatch()
                Loop While match2.Success

                If Not skipLine Then
                    If currentIndex < line.Length Then
                        sb2.Append(line, currentIndex, line.Length - currentIndex)
                    End If
                    sb.Append(sb2.ToString())
                End If
            Else
                sb.Append(line)
            End If

            nextIndex = match.Index + match.Length
            match = match.NextMatch()
        Loop While match.Success

        ' Text after the last "\line" is appended without placeholder replacement.
        sb.Append(source.Substring(nextIndex))
        result = sb.ToString()

        Return True
    End Function

    Public ReadOnly Property Macros() As List(Of String)
        Get
            ' Returns a new list, so changing it does not touch the macros.
            SyncLock _syncRoot
                Return _macroDictionary.Keys.ToList
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Creates a copy including all macros
    ''' </summary>
    Public Function Clone() As MacroStringBuilder
        ' MacroPrefix is not copied, so the clone starts with no prefix.
        SyncLock _syncRoot
            Dim mb = New MacroStringBuilder()
            For Each pair In _macroDictionary
                mb._macroDictionary.Add(pair.Key, pair.Value)
            Next
            Return mb
        End SyncLock
    End Function

#End Region

#Region " Fields "

    ''' <summary>
    ''' Group 1 is the text before "\line". Its last character must not be a backslash, so
    ''' "\\line" does not count as a break.
    ''' </summary>
    Private Shared ReadOnly _rtfLinePattern As Regex = New Regex("(.*?[^\\])(\\line)", RegexOptions.Compiled + RegexOptions.Singleline)
    Private Shared ReadOnly _txtRtfPatternSingleLine As Regex = New Regex("(##|@@)(\p{L}|\p{N})+", RegexOptions.Compiled + RegexOptions.Singleline)

    Private Shared _pattern As Regex = New Regex("(##\w+|@@\w+)\s?", RegexOptions.Compiled + RegexOptions.Singleline)

    Private Shared ReadOnly _htmlVarFinder As Regex = New Regex("(##(\p{L}|\p{N}|_\p{N}|_\p{L}|-\p{N}|-\p{L})+)|(@@(\p{L}|\p{N}|_\p{N}|_\p{L}|-\p{N}|-\p{L})+\s?)", RegexOptions.Singleline)
    ''' <summary>
    ''' Same as _txtRtfPatternWithFunction, except that the @@ name also takes one trailing
    ''' whitespace.
    ''' </summary>
    Private Shared ReadOnly _htmlVarFinderWithFunction As Regex = New Regex("((##((?:\p{L}|\p{N}|_\p{N}|_\p{L}|-\p{N}|-\p{L})+))|(@@((?:\p{L}|\p{N}|_\p{N}|_\p{L}|-\p{N}|-\p{L})+\s?)))(==((?:\p{L})+)\((.*?)\))?", RegexOptions.Singleline)
    Private Shared ReadOnly _htmlBRFinder As Regex = New Regex("(<\s*body.*?>)|(<\s*/\s*body.*?>)|(<br[/\s]*>)|(<hr[^>]*?>)|(<tr[^>]*?>)|(</tr>)|(<td[^>]*?>)|(</td>)", RegexOptions.IgnoreCase + RegexOptions.Singleline)
    Private Shared ReadOnly _htmlBRFinderWithoutTable As Regex = New Regex("(<\s*body.*?>)|(<\s*/\s*body.*?>)|(<br[/\s]*>)|(<hr[^>]*?>)", RegexOptions.IgnoreCase + RegexOptions.Singleline)
    Private Shared ReadOnly _txtRtfPattern As Regex = New Regex("(##|@@)(\p{L}|\p{N}|_\p{N}|_\p{L}|-\p{N}|-\p{L})+", RegexOptions.Multiline + RegexOptions.Compiled)
    ''' <summary>
    ''' Matches "##" or "@@" followed by a name of letters and digits, where "_" and "-" are
    ''' allowed only before a letter or digit. So "##first_name" matches whole, and "##name_"
    ''' stops before the "_". An optional "==func(args)" may follow, with args running up to the
    ''' first ")".
    ''' </summary>
    Private Shared ReadOnly _txtRtfPatternWithFunction As Regex = New Regex("((##((?:\p{L}|\p{N}|_\p{N}|_\p{L}|-\p{N}|-\p{L})+))|(@@((?:\p{L}|\p{N}|_\p{N}|_\p{L}|-\p{N}|-\p{L})+)))(==((?:\p{L})+)\((.*?)\))?", RegexOptions.Multiline)

#End Region

End Class
