' Expands {##name} placeholders in plain-text, HTML and RTF message bodies using definitions
' written as {##name}{param}...value{end ##name} in a separate variables string. Each Process
' method first finds the placeholders in the source. LoadTxtVariables or LoadRtfVariables then
' parses the definitions and drops those outside their dats/date window. Each name is resolved
' through GetVariableValue, and the body is rebuilt from the untouched gaps plus the resolved
' values. Placeholders with no valid value are removed together with the whitespace or the
' neighbouring HTML tag around them.
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports GALVENO.MailPolicy.Core.Logging

Public Class SpecialVariablesBuilder

    ''' <summary>
    ''' One parsed definition: Source is the whole matched definition, Parameters are the brace
    ''' blocks after the name with the braces stripped, and Value is the body before the end tag, as
    ''' plain text or RTF depending on the loader.
    ''' </summary>
    Public Class Variable
        Public Name As String = String.Empty
        Public Parameters As List(Of String)
        Public Value As String
        Public Source As String
    End Class
    Private ReadOnly _messageReport As MessageReport
    Private _dateTime As Date = Date.Now
    Private _useDateTime As Boolean = False
    Public Sub New(ByVal report As MessageReport)
        _messageReport = report
    End Sub
    ''' <summary>
    ''' Until a value is assigned, every read returns the current time, so date checks follow the
    ''' clock; after any assignment the assigned value is always used.
    ''' </summary>
    Public Property UsedDateTime As Date
        Get
            If _useDateTime Then
                Return _dateTime
            Else
                Return Date.Now
            End If
        End Get
        Set(value As Date)
            _useDateTime = True
            _dateTime = value
        End Set
    End Property
    ' Far from perfect but close enough.
    Private Shared ReadOnly _htmlVarFinder As New Regex("(<\s*body.*?>)|(<\s*/\s*body.*?>)|(<br[/\s]*>)|(<hr[^>]*?>)|(<tr[^>]*?>)|(</tr>)|(<td[^>]*?>)|(</td>)|({##([^{}]+)})", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    ''' <summary>
    ''' Same alternation without the table row and cell tags; in both patterns the last group holds
    ''' the placeholder name, which ProcessHtml reads as Groups(Groups.Count - 1).
    ''' </summary>
    Private Shared ReadOnly _htmlVarFinderWithoutTable As New Regex("(<\s*body.*?>)|(<\s*/\s*body.*?>)|(<br[/\s]*>)|(<hr[^>]*?>)|({##([^{}]+)})", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    ''' <summary>
    ''' Singleline is not set, so the dot stops at a newline and each match spans the whole line
    ''' holding a placeholder, including a trailing carriage return; the greedy prefix makes group 1
    ''' the last placeholder on that line.
    ''' </summary>
    Private Shared ReadOnly _txtVarFinder As New Regex(".*{##([^{}]+)}.*", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
    ''' <summary>
    ''' Group 2 collects each brace block right after the name and group 3 is the body. The
    ''' back-reference pairs the end tag with the same name. Singleline lets bodies span lines, and
    ''' the greedy body runs to the last matching end tag.
    ''' </summary>
    Private Shared ReadOnly _variablesParser As New Regex("{##([^}]+)}({[^}]+})*(.*){end ##\1}", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    ''' <summary>
    ''' Only parameters starting with "dats " or "date " are checked; other parameters are ignored.
    ''' The rest of the text is parsed as dd.MM.yyyy with the current culture, so a malformed date
    ''' throws. A variable is valid while its start day is on or before the used day and its end day
    ''' is on or after it, with both bounds inclusive.
    ''' </summary>
    Private Function IsVariableDateValid(ByVal var As Variable) As Boolean
        For Each param In var.Parameters
            If param.StartsWith("dats ") Then
                If Date.Compare(Date.ParseExact(param.Substring(5), "dd.MM.yyyy", Nothing), UsedDateTime.Date) <= 0 Then
                    Continue For
                Else
                    Log("""{0}"" is not valid - date start is {1}", var.Name, param.Substring(5))
                    Return False
                End If
            ElseIf param.StartsWith("date ") Then
                If Date.Compare(Date.ParseExact(param.Substring(5), "dd.MM.yyyy", Nothing), UsedDateTime.Date) >= 0 Then
                    Continue For
                Else
                    Log("""{0}"" is not valid - date end is {1}", var.Name, param.Substring(5))
                    Return False
                End If
            End If
        Next
        Log("""{0}"" is valid.", var.Name)
        Return True
    End Function
    Public Function LoadTxtVariables(ByVal variables As String, Optional ByVal loadOnlyList As List(Of String) = Nothing) As List(Of Variable)
        Log("Parsing txt,html variables")
        Dim result As New List(Of Variable)
        Dim list = (From Match In _variablesParser.Matches(variables).Cast(Of Match)
                    Select String.Format("{{##{0}}}", Match.Groups(1).Value)).ToList
        For Each match As Match In _variablesParser.Matches(variables)
            ' With a filter list, a definition is kept if its {##name} form equals an entry
            ' ignoring case, or matches an entry as a Like pattern. In the pattern, # and brackets
            ' become ? so they act as single-character wildcards. For example, the entry
            ' {##quote*} (from {##quote_random}) becomes {??quote*} and matches {##quote_2}.
            If Not loadOnlyList Is Nothing Then
                Dim curentName As String = String.Format("{{##{0}}}", match.Groups(1).Value)
                If Not loadOnlyList.Contains(curentName, StringComparer.InvariantCultureIgnoreCase) _
                    AndAlso Not loadOnlyList.Any(Function(f) curentName Like f.Replace("#", "?").Replace("[", "?").Replace("]", "?")) Then
                    Continue For
                End If
            End If
            Dim var As New Variable
            var.Source = match.Groups(0).Value
            var.Name = match.Groups(1).Value
            var.Parameters = New List(Of String)
            If (match.Groups(2).Success) Then
                For Each capture As Capture In match.Groups(2).Captures
                    ' Strips the surrounding braces from each captured block.
                    var.Parameters.Add(capture.Value.Substring(1, capture.Value.Length - 2))
                Next
            End If
            var.Value = match.Groups(3).Value
            ' Definitions failing the date check are dropped here, so an expired variable later
            ' resolves as missing.
            If IsVariableDateValid(var) Then
                result.Add(var)
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' This loader has no name filter. Definitions are matched in the control's plain text, and
    ''' each body is then selected by the same character range and read back as RTF, which keeps its
    ''' formatting.
    ''' </summary>
    Public Function LoadRtfVariables(ByVal variablesInRtf As String) As List(Of Variable)
        Log("Parsing rtf variables")
        Dim result As New List(Of Variable)
        Using rtf As New RichTextBox
            rtf.Rtf = variablesInRtf
            For Each match As Match In _variablesParser.Matches(rtf.Text)
                Dim var As New Variable
                var.Source = match.Groups(0).Value
                var.Name = match.Groups(1).Value
                var.Parameters = New List(Of String)
                If (match.Groups(2).Success) Then
                    For Each capture As Capture In match.Groups(2).Captures
                        var.Parameters.Add(capture.Value.Substring(1, capture.Value.Length - 2))
                    Next
                End If
                rtf.SelectionStart = match.Groups(3).Index
                rtf.SelectionLength = match.Groups(3).Length
                var.Value = rtf.SelectedRtf
                If IsVariableDateValid(var) Then
                    result.Add(var)
                End If
            Next
        End Using
        Return result
    End Function
    ''' <summary>
    ''' Returns Nothing when nothing matches; with duplicate names, the first definition in list
    ''' order wins.
    ''' </summary>
    Private Function GetVariableValue(ByVal varName As String, ByVal variables As List(Of Variable)) As String
        Log("Getting value for ""{0}"" variable", varName)
        If (varName.EndsWith("_random", StringComparison.InvariantCultureIgnoreCase)) Then
            Randomize()
            varName = varName.Substring(0, varName.Length - "_random".Length)
            Log("Getting random value for ""{0}"" variable", varName)
            Dim tempCount As Object = 0
            For Each var In variables
                If var.Name.StartsWith(varName & "_", StringComparison.InvariantCultureIgnoreCase) Then
                    tempCount += 1
                End If
            Next
            If (tempCount = 0) Then
                Log("No ""{0}_*"" variables found.", varName)
                Return Nothing
            End If
            ' Int(Rnd() * count) + 1 gives 1..count, and the loop counts down on each base_*
            ' candidate, returning the one that reaches zero. For example, with quote_1, other,
            ' quote_2, quote_3 and Rnd() = 0.5, ind is 2; quote_1 brings it to 1 and quote_2 to 0,
            ' so quote_2 is returned.
            Dim ind As Integer = CInt(Int(Rnd() * tempCount)) + 1
            For Each var In variables
                If (var.Name.StartsWith(varName & "_", StringComparison.InvariantCultureIgnoreCase)) Then
                    ind -= 1
                End If
                If (ind = 0) Then
                    Log("""{0}"" is selected as random. Value found.", var.Name)
                    Return var.Value
                End If
            Next
        Else
            For Each var In variables
                ' Plain names are compared case-insensitively.
                If (String.Compare(var.Name, varName, True) = 0) Then
                    Log("Value found.")
                    Return var.Value
                End If
            Next
        End If
        Log("Value for {0} not exist. Possible variable is not specified or out of date.", varName)
        Return Nothing
    End Function
    ''' <summary>
    ''' Works line by line: each line with a placeholder is either kept with its last placeholder
    ''' replaced or dropped. For "Hi\r\n{##sig}\r\nBye" with sig = Regards, the match is
    ''' "{##sig}\r", the value is written with AppendLine and the next \n is skipped, giving
    ''' "Hi\r\nRegards\r\nBye". If sig is missing, the result is "Hi\r\nBye".
    ''' </summary>
    Public Function ProcessTxt(ByVal source As String, ByVal variables As String) As String
        Dim varMatches As MatchCollection = _txtVarFinder.Matches(source)
        Dim match As Match = _txtVarFinder.Match(source)
        If Not match.Success Then
            Return source
        End If
        Log("Processing special variables for Text.")
        Dim result As New System.Text.StringBuilder
        Dim prevEnd As Integer = 0
        ' Loads only the names used in the source; _random becomes * so the numbered alternatives
        ' pass the wildcard filter.
        Dim vars = LoadTxtVariables(variables, ((From m As Match In varMatches Select String.Format("{{##{0}}}", Regex.Replace(m.Groups(1).Value, "_random", "*", RegexOptions.IgnoreCase))).ToList))
        Do
            If (match.Groups(1).Index <> prevEnd) Then
                ' Copies the untouched text between the previous matched line and this one.
                result.Append(source, prevEnd, match.Index - prevEnd)
            End If
            prevEnd = match.Index + match.Length
            Dim value = GetVariableValue(match.Groups(1).Value, vars)
            If Not String.IsNullOrEmpty(value) Then
                ' The carriage return is trimmed because AppendLine adds its own line break; only
                ' occurrences of this line's last placeholder are replaced.
                result.AppendLine(match.Value.TrimEnd(ControlChars.Cr).Replace("{##" & match.Groups(1).Value & "}", value))
                ' Skips one whitespace character, normally the newline, so the line break is not
                ' doubled.
                If (prevEnd < source.Length) AndAlso Char.IsWhiteSpace(source(prevEnd)) Then
                    prevEnd += 1
                End If
            Else
                ' A missing value removes the whole line plus every whitespace character after it,
                ' including blank lines and the next line's indentation.
                Do While ((prevEnd < source.Length) AndAlso Char.IsWhiteSpace(source(prevEnd)))
                    prevEnd += 1
                Loop
            End If
            match = match.NextMatch
        Loop Until Not match.Success
        If prevEnd < source.Length Then
            result.Append(source, prevEnd, source.Length - prevEnd)
        End If
        Return result.ToString()
    End Function

    Public Function ProcessHtml(ByVal source As String, ByVal variables As String) As String
        Dim varFinder As Regex = _htmlVarFinder
        ' The pattern without table tags is used when the lower-cased source contains a "<!-- <br"
        ' marker.
        If source.ToLower().IndexOf("<!-- <br") > -1 Then
            varFinder = _htmlVarFinderWithoutTable
        End If

        Dim varMatches As MatchCollection = varFinder.Matches(source)
        If (varMatches.Count = 0) Then
            Return source
        End If
        Log("Processing special variables for Html.")
        Dim vars = LoadTxtVariables(variables, (From m As Match In varMatches
                                                Where m.Value.StartsWith("{")
                                                    Select Regex.Replace(m.Value, "_random", "*", RegexOptions.IgnoreCase)).ToList)
        ' One output per match: tags keep their own text, and placeholders get their resolved
        ' value or Nothing.
        Dim processedValues(varMatches.Count - 1) As String
        For i As Integer = 0 To varMatches.Count - 1
            If varMatches(i).Value.StartsWith("<") Then
                processedValues(i) = varMatches(i).Value
            Else
                processedValues(i) = GetVariableValue(varMatches(i).Groups(varMatches(i).Groups.Count - 1).Value, vars)
            End If
        Next


        ' For each empty entry, one neighbouring tag is removed so a missing value leaves no stray
        ' break, row or cell. The following tag is preferred and then skipped through k += 1;
        ' otherwise the preceding tag is removed. The nulled follower is skipped and the
        ' predecessor was already visited, so removals do not cascade.
        If processedValues.Length > 1 Then

            For k As Integer = 0 To processedValues.Length - 1
                If String.IsNullOrEmpty(processedValues(k)) Then

                    If k = 0 Then
                        If Not String.IsNullOrEmpty(processedValues(k + 1)) AndAlso
                          processedValues(k + 1).StartsWith("<") Then
                            processedValues(k + 1) = Nothing
                            k += 1
                        End If
                    ElseIf k = processedValues.Length - 1 Then
                        If Not String.IsNullOrEmpty(processedValues(processedValues.Length - 2)) AndAlso
                        processedValues(processedValues.Length - 2).StartsWith("<") Then
                            processedValues(processedValues.Length - 2) = Nothing
                        End If
                    Else
                        If (String.IsNullOrEmpty(processedValues(k + 1)) = False AndAlso
                            processedValues(k + 1).StartsWith("<")) Then
                            processedValues(k + 1) = Nothing
                            k += 1
                        ElseIf Not String.IsNullOrEmpty(processedValues(k - 1)) AndAlso
                        processedValues(k - 1).StartsWith("<") Then
                            processedValues(k - 1) = Nothing
                        End If

                    End If

                End If
            Next
        End If

        Dim sb As New System.Text.StringBuilder
        Dim prevEnd As Integer = 0
        For i As Integer = 0 To varMatches.Count - 1
            sb.ToString()
            Dim varValue = processedValues(i)
            Dim match = varMatches(i)
            ' Source text since the previous match is copied only when this match produces output,
            ' so text before a removed entry also disappears. For example, "<br>Phone:
            ' {##phone}<br>" with phone missing gives the values <br>, Nothing, Nothing and the
            ' output "<br>".
            If (match.Index <> prevEnd) AndAlso Not String.IsNullOrEmpty(varValue) Then
                sb.Append(source, prevEnd, match.Index - prevEnd)
            End If
            prevEnd = match.Index + match.Length

            If Not String.IsNullOrEmpty(varValue) Then
                sb.Append(varValue)
            End If

        Next
        If prevEnd < source.Length Then
            sb.Append(source, prevEnd, source.Length - prevEnd)
        End If
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Each line of the plain text that holds a placeholder is replaced as a whole by the value's
    ''' RTF, so other text on that line is not kept. The formatted source between those lines is
    ''' passed range by range to RtfHelper.AppendRtf.
    ''' </summary>
    Public Function ProcessRtf(ByVal source As String, ByVal variables As String) As String
        Using temp As New RichTextBox
            temp.Rtf = source
            Dim text = temp.Text

            Dim match As Match = _txtVarFinder.Match(text)
            If Not match.Success Then
                Return source
            End If
            Log("Processing special variables for Rtf.")
            Dim prevEnd As Integer = 0
            Dim vars = LoadRtfVariables(variables)
            Using result As New RichTextBox
                Do
                    If (match.Index <> prevEnd) Then
                        RtfHelper.AppendRtf(temp, result, prevEnd, match.Index - prevEnd)
                    End If
                    prevEnd = match.Index + match.Length
                    Dim value = GetVariableValue(match.Groups(1).Value, vars)
                    If Not String.IsNullOrEmpty(value) Then
                        RtfHelper.AppendRtf(result, value)
                    Else
                        ' As in ProcessTxt, a missing value also drops the whitespace that follows
                        ' the line.
                        Do While ((prevEnd < text.Length) AndAlso Char.IsWhiteSpace(text(prevEnd)))
                            prevEnd += 1
                        Loop
                    End If
                    match = match.NextMatch
                Loop Until Not match.Success
                If prevEnd < temp.TextLength Then
                    RtfHelper.AppendRtf(temp, result, prevEnd, temp.TextLength - prevEnd)
                End If
                ' When the control reports no RTF, its text is reset to empty before Rtf is read
                ' again.
                If result.Rtf Is Nothing Then
                    result.Text = ""
                End If
                Return result.Rtf
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Logging is skipped when no report was passed to the constructor.
    ''' </summary>
    Private Sub Log(ByVal format As String, ByVal ParamArray args() As Object)
        If Not _messageReport Is Nothing Then
            _messageReport.Info(format, args)
        End If
    End Sub
End Class
