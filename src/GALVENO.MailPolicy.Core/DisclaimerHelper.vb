' Inserts a disclaimer into an email body given as HTML, plain text or RTF: at the top, at the
' bottom, in place of a configured text, or above the line where a forwarded message begins.
' Forward lines are found with localized header labels from fwdline.xml, which is cached by its
' last write time, and with literal lines from fwdline.txt, both read from the application folder.
' HTML is split into logical lines by walking the HtmlAgilityPack node tree. RTF is loaded into
' rich text box controls so that selections can be cut out and joined again. Several methods
' repeat one scan: a From or Sent label followed, within three lines, by To, Sent or Subject
' labels. They differ only in what they return.
Imports System.IO
Imports GALVENO.MailPolicy.Core.EncodingUtils
Imports GALVENO.MailPolicy.Core.RtfHelper
Imports GALVENO.MailPolicy.Core.Logging
Imports System.Text.RegularExpressions
Imports System.Windows.Forms


Public Class DisclaimerHelper

    ''' <summary>
    ''' Every member is Shared, and the private constructor stops instances from being created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Holds the LastWriteTime of fwdline.xml from the last successful load, and is compared on
    ''' each call to decide whether _fwdSettingsFile can be reused.
    ''' </summary>
    Private Shared _fwdSettingsFileTime As Date
    ''' <summary>
    ''' Holds the deserialized forward-line settings shared by every caller. It stays Nothing until
    ''' the first successful read and keeps its old value when a later read fails.
    ''' </summary>
    Private Shared _fwdSettingsFile As ForwardLineSettings = Nothing

    ' Marker for link substitution
    Private Shared _linkMarkup As String = "\v CILINKINSERT{0}\v0"

    ''' <summary>
    ''' Reads fwdline.txt through cifilecache and returns its lines as a list. On any exception it
    ''' logs a warning and returns Nothing, which the Append methods treat as having no text forward
    ''' lines.
    ''' </summary>
    Public Shared Function GetTxtForwardLines(context As IRuleContext) As List(Of String)
        Dim fwdLineFile As String = String.Format("{0}\{1}", context.AppPath, "fwdline.txt")
        Try
            Return cifilecache.ReadAllLinesFromCache(fwdLineFile).ContentStringArray.ToList
        Catch ex As Exception
            context.MessageReport.Warn("Can't find file {0}. Ex: {1}", fwdLineFile, ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the cached settings only when a cache exists and the file's current LastWriteTime
    ''' equals the recorded one. Otherwise it deserializes the file again. On failure it logs a
    ''' warning and returns Nothing, and the shared cache fields keep their previous values.
    ''' </summary>
    Public Shared Function GetForwardLineSettings(context As IRuleContext) As ForwardLineSettings
        Dim fwdLineFile As String = String.Format("{0}\{1}", context.AppPath, "fwdline.xml")

        ' FileInfo does not throw for a missing file; it reports a placeholder time that differs
        ' from any recorded load time, so the read below is attempted and fails into the warning.
        If (_fwdSettingsFile IsNot Nothing) AndAlso (New System.IO.FileInfo(fwdLineFile).LastWriteTime = _fwdSettingsFileTime) Then
            Return _fwdSettingsFile
        End If

        Try
            context.MessageReport.Info("Trying to read forward line settings file {0}", fwdLineFile)
            Using fs As System.IO.FileStream = System.IO.File.OpenRead(fwdLineFile)
                ' The settings are assigned before the time is recorded, so a deserialization that
                ' throws leaves both fields unchanged, and the next call retries.
                _fwdSettingsFile = CType(ForwardLineSettings.Serializer.Deserialize(fs), ForwardLineSettings)
                _fwdSettingsFileTime = (New System.IO.FileInfo(fwdLineFile)).LastWriteTime
            End Using
            Return _fwdSettingsFile
        Catch ex As Exception
            context.MessageReport.Warn("Failed to read forward line settings file {0}. {1}", fwdLineFile, ex.Message)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Reduces the disclaimer document to its body content, turns that content into a span inside a
    ''' div, and inserts it into the source HTML. For Bottom placement with AddAboveLine set, it
    ''' first tries to split the message at a forward line. Otherwise it uses the position rules. A
    ''' disclaimer without a body element leaves the source untouched.
    ''' </summary>
    Public Shared Function AppendHtmlDisclaimer(source As String, disclaimerBody As String, disclaimer As Disclaimer, context As IRuleContext) As String
        ' Извлекаем тело дисклеймера
        Dim disclaimerBodyMatch As Match = Regex.Match(disclaimerBody, "<body.*?</body>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If disclaimerBodyMatch.Success = False Then
            Return source
        End If
        ' The match runs from the first "<body" to the first "</body>" that follows, so any markup
        ' outside the disclaimer's body, such as head and style, is discarded.
        disclaimerBody = disclaimerBodyMatch.ToString
        ' Renaming body to span keeps the disclaimer body's attributes on an inline element, so
        ' the message does not receive a second body tag.
        disclaimerBody = System.Text.RegularExpressions.Regex.Replace(disclaimerBody, "<body", "<span", RegexOptions.IgnoreCase)
        disclaimerBody = System.Text.RegularExpressions.Regex.Replace(disclaimerBody, "</body>", "</span>", RegexOptions.IgnoreCase)
        ' For example, "<body style=x>Note</body>" becomes "<div><span style=x>Note</span></div>".
        disclaimerBody = String.Format("<div>{0}</div>", disclaimerBody)

        ' Проверяем Наличие строки пересылки сообщения
        If (disclaimer.AddAboveLine) AndAlso (disclaimer.Position = DisclaimerPosition.Bottom) Then
            ' Проверяем конфиги на предмет наличия ключевых слов
            Dim fwdSettings As ForwardLineSettings = GetForwardLineSettings(context)
            ' In HTML the forward-line split is only attempted for Bottom placement; Top and
            ' TextReplace go straight to the position switch.
            Dim txtFwdLines As List(Of String) = GetTxtForwardLines(context)
            ' The split runs when either source of forward lines is available. The missing one is
            ' replaced by an empty list or empty settings, so the splitter never receives Nothing.
            If (txtFwdLines IsNot Nothing) OrElse (fwdSettings IsNot Nothing) Then
                ' Если что-то есть, пускаемся в обработку
                If (txtFwdLines Is Nothing) Then
                    txtFwdLines = New List(Of String)
                End If
                If (fwdSettings Is Nothing) Then
                    fwdSettings = New ForwardLineSettings
                End If

                ' Ищем строку пересылки в тексте
                Dim localAboveMessage As String = Nothing
                Dim localAfterMessage As String = Nothing

                ' Применяем Дисклеймер
                If MessageHelper.SplitHtmlMessageByForwardLine(source, localAboveMessage, localAfterMessage, fwdSettings, txtFwdLines, context.MessageReport) = True Then
                    ' On a successful split the disclaimer goes between the two halves, and the
                    ' position switch is skipped.
                    Return localAboveMessage & disclaimerBody & localAfterMessage
                End If
            End If
        End If

        'Вставляем текст дисклеймера в место по умолчанию или нужное
        Select Case disclaimer.Position

            ' LastIndexOf picks the final closing body tag. For "<html><body>Hi</body></html>" the
            ' position is 14, giving "<html><body>Hi<div>…</div></body></html>". With no closing
            ' tag, the disclaimer is appended at the end.
            Case DisclaimerPosition.Bottom
                Dim pos = source.LastIndexOf("</body>", StringComparison.OrdinalIgnoreCase)
                If pos < 0 Then pos = source.Length
                Return source.Insert(pos, disclaimerBody)

            Case DisclaimerPosition.Top
                ' The lazy pattern stops at the first ">" after "<body", so the opening tag and
                ' its attributes stay whole and the disclaimer lands right after it.
                Dim match As Match = Regex.Match(source, "<body.*?>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If Not match.Success Then
                    ' В HTML не важно есть ли тег body
                    ' если body не нашелся, ищем meta
                    match = Regex.Match(source, "<meta.*?>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                End If
                ' When neither a body nor a meta tag exists, the position falls back to 0, the
                ' very start of the source.
                Dim pos As Integer = -1
                If match.Success Then
                    pos = match.Index + match.Length
                Else
                    Logging.LoggingExtensions.Info(context.MessageReport, "Message has no <body> tag. Insert disclaimer at pos. 0")
                    pos = 0
                End If
                Return source.Insert(pos, disclaimerBody)

            ' Only the first case-insensitive occurrence of HtmlToReplace is replaced. If it is
            ' absent, execution falls through and the source is returned unchanged.
            Case DisclaimerPosition.TextReplace
                Dim replacePos As Integer = source.IndexOf(disclaimer.HtmlToReplace, StringComparison.OrdinalIgnoreCase)
                If replacePos >= 0 Then
                    ' For example, with source "A[X]B" and HtmlToReplace "[x]", replacePos is 1,
                    ' and the result is "A" plus the disclaimer plus "B".
                    Return source.Substring(0, replacePos) & disclaimerBody & source.Substring(replacePos + disclaimer.HtmlToReplace.Length)
                End If
        End Select
        ' Дисклеймер не применен
        Return source

    End Function

    ''' <summary>
    ''' Follows the same flow as the HTML version, but AddAboveLine is honoured for every Position,
    ''' and the disclaimer text is inserted as it is. If no forward line splits the text, Top and
    ''' Bottom join the parts with Environment.NewLine, and TextReplace swaps the first match.
    ''' </summary>
    Public Shared Function AppendTextDisclaimer(source As String, disclaimerBody As String, disclaimer As Disclaimer, context As IRuleContext) As String
        ' Проверяем Наличие строки пересылки сообщения
        If (disclaimer.AddAboveLine) Then
            ' Проверяем конфиги на предмет наличия ключевых слов
            Dim fwdSettings As ForwardLineSettings = GetForwardLineSettings(context)
            Dim txtFwdLines As List(Of String) = GetTxtForwardLines(context)
            If (txtFwdLines IsNot Nothing) OrElse (fwdSettings IsNot Nothing) Then
                ' Если что-то есть, пускаемся в обработку
                If (txtFwdLines Is Nothing) Then
                    txtFwdLines = New List(Of String)
                End If
                If (fwdSettings Is Nothing) Then
                    fwdSettings = New ForwardLineSettings
                End If

                ' Ищем строку пересылки в тексте
                Dim localAboveMessage As String = Nothing
                Dim localAfterMessage As String = Nothing

                ' Применяем Дисклеймер
                If MessageHelper.SplitTxtMessageByForwardLine(source, localAboveMessage, localAfterMessage, fwdSettings, txtFwdLines, context.MessageReport) = True Then
                    ' The halves are joined without an added line break, so any separation between
                    ' the disclaimer and the forward line must come from the disclaimer text or
                    ' the splitter's output.
                    Return localAboveMessage & disclaimerBody & localAfterMessage
                End If
            End If
        End If


        'Вставляем текст дисклеймера в место по умолчанию или нужное
        Select Case disclaimer.Position

            Case DisclaimerPosition.Bottom
                ' For example, "Hello" with the disclaimer "D" becomes "Hello", a newline, then
                ' "D"; Top gives "D", a newline, then "Hello".
                Return source & Environment.NewLine & disclaimerBody

            Case DisclaimerPosition.Top
                Return disclaimerBody & Environment.NewLine & source

            Case DisclaimerPosition.TextReplace
                ' The search is ordinal and ignores case, so "[SIGN]" in TextToReplace matches
                ' "[sign]" in the body. Only that first occurrence is replaced.
                Dim replacePos As Integer = source.IndexOf(disclaimer.TextToReplace, StringComparison.OrdinalIgnoreCase)
                If replacePos >= 0 Then
                    Return source.Substring(0, replacePos) & disclaimerBody & source.Substring(replacePos + disclaimer.TextToReplace.Length)
                End If
        End Select
        Return source

    End Function
    ''' <summary>
    ''' Replaces the Links in an RTF document with text markers of a specified syntax.
    ''' </summary>
    ''' <param name="source">The source RTF code to be processed.</param>
    ''' <returns>A list of the links that were substituted</returns>
    Public Shared Function substituteLinksFromRtf(ByRef source As String) As List(Of String)
        Dim oldRtf As String = source
        Dim rgx As System.Text.RegularExpressions.Regex
        Dim linkList As New List(Of String)
        Try
            ' The pattern takes the literal "{\field{\*\fldinst{HYPERLINK", then the fewest
            ' characters up to three closing braces in a row. Without Singleline, "." does not
            ' cross line breaks, so a field split across lines is not matched; Multiline only
            ' affects ^ and $.
            rgx = New System.Text.RegularExpressions.Regex("\{\\field\{\\\*\\fldinst\{HYPERLINK.+?\}{3}", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            Dim theMatch As Match = rgx.Match(source)
            Dim cnt As Integer = 0
            While theMatch.Success
                linkList.Add(theMatch.Groups(0).Value)
                ' The marker's {0} slot gets the running count, so the first link becomes marker
                ' 0, the next marker 1, and so on.
                source = source.Replace(theMatch.Groups(0).Value, String.Format(_linkMarkup, cnt.ToString()))
                cnt += 1
                theMatch = theMatch.NextMatch
            End While
        Catch ex As Exception
            ' On any exception the caller's ByRef string is restored to its original content, and
            ' Nothing is returned instead of a partial list.
            source = oldRtf
            Return Nothing
        End Try
        Return linkList
    End Function

    ''' <summary>
    ''' Inserts a set of Fields (links) into a Rtf document in place of text markers of a specified syntax.
    ''' </summary>
    ''' <param name="source">The source RTF code to be processed.</param>
    ''' <param name="links">The links to be inserted</param>
    ''' <returns>The RTF code with links inserted.</returns>
    Public Shared Function insertLinksIntoRtf(ByVal source As String, ByVal links As List(Of String)) As String
        Try
            For pos As Integer = 0 To links.Count - 1
                ' The trailing "\v0" in each marker keeps index 1 from matching inside the marker
                ' for index 10, because the 1 there is followed by a 0, not by the backslash.
                source = source.Replace(String.Format(_linkMarkup, pos.ToString()), links(pos))
            Next
        Catch ex As Exception
        End Try
        Return source
    End Function

    ''' <summary>
    ''' Loads the body and the disclaimer into two rich text controls. With AddAboveLine set, it
    ''' first tries automatic forward-line detection, then the literal lines from fwdline.txt, and
    ''' otherwise places the disclaimer by Position. When no case applies, the original RTF string
    ''' is returned unchanged, not a version regenerated by a control.
    ''' </summary>
    Public Shared Function AppendRtfDisclaimer(source As String, disclaimerBody As String, disclaimer As Disclaimer, context As IRuleContext) As String
        ' Источник
        Using RichBody As myRichTextBox = New myRichTextBox()
            Using RichDisclaimer As myRichTextBox = New myRichTextBox()
                ' Грузим документы
                Using sourceStream As MemoryStream = New MemoryStream(GetEncoding("iso-8859-1").GetBytes(source))
                    RichBody.LoadFile(sourceStream, RichTextBoxStreamType.RichText)
                End Using
                Using disclaimerStream As MemoryStream = New MemoryStream(GetEncoding("iso-8859-1").GetBytes(disclaimerBody))
                    RichDisclaimer.LoadFile(disclaimerStream, RichTextBoxStreamType.RichText)
                End Using

                ' Забираем RTF для вставки
                RichDisclaimer.SelectAll()
                ' This selected RTF of the whole disclaimer is used only for TextReplace; the
                ' other placements use the control's full Rtf.
                Dim disclaimerRtf As String = RichDisclaimer.SelectedRtf

                'Add the disclaimer above the forward line
                If (disclaimer.AddAboveLine) Then
                    ' Errors in the automatic search are only logged, so a failure there still
                    ' falls through to the fwdline.txt search.
                    Try
                        ' Проверяем конфиги на предмет наличия ключевых слов
                        Dim fwdSettings As ForwardLineSettings = GetForwardLineSettings(context)
                        If (fwdSettings IsNot Nothing) Then
                            Dim result As String = String.Empty
                            If InsertRtfDisclaimerAboveForwardLine(RichBody, RichDisclaimer, result, context, fwdSettings) = True Then
                                Return result
                            End If
                        End If
                    Catch ex As Exception
                        context.MessageReport.Warn("Failed to add disclaimer in automatic mode. Error: {0}", ex.Message)
                    End Try
                    ' This point is reached when no settings exist, no forward line was detected,
                    ' or the automatic search threw.
                    context.MessageReport.Info("Forward line is not found by automatic mode.")
                    Dim fwdLineFile As String = String.Format("{0}\{1}", context.AppPath, "fwdline.txt")
                    context.MessageReport.Info("Trying to insert disclaimer above forward line from {0}", fwdLineFile)
                    ' Грузим файл со строками
                    If IO.File.Exists(fwdLineFile) Then
                        Using reader As New StreamReader(fwdLineFile)
                            Dim fwdLine As String
                            fwdLine = reader.ReadLine()
                            Do While Not fwdLine Is Nothing
                                fwdLine = fwdLine.Trim()
                                If Not String.IsNullOrEmpty(fwdLine) Then
                                    ' The index comes from the plain text of the control, and the
                                    ' selection properties also work on that text, so the same
                                    ' number marks the cut point in both.
                                    Dim posFwdLine As Integer = RichBody.Text.IndexOf(fwdLine, StringComparison.OrdinalIgnoreCase)
                                    ' Если нашли запись, применяем Дисклеймер
                                    If posFwdLine >= 0 Then
                                        Logging.LoggingExtensions.Info(context.MessageReport, "Forward line '{0}' found.", fwdLine)
                                        RichBody.SelectionStart = 0
                                        RichBody.SelectionLength = posFwdLine
                                        ' For example, with the text "Hi\nFrom: a" and the file
                                        ' line "From:", posFwdLine is 3. Characters 0 to 2 are
                                        ' joined with the disclaimer, then the rest from position
                                        ' 3 is joined on.
                                        Dim rtfBefore As String = RtfConcat(RichBody.SelectedRtf, RichDisclaimer.Rtf)
                                        RichBody.SelectionStart = posFwdLine
                                        RichBody.SelectionLength = RichBody.Text.Length - posFwdLine
                                        Return RtfConcat(rtfBefore, RichBody.SelectedRtf)
                                    Else
                                        Logging.LoggingExtensions.Info(context.MessageReport, "Forward line '{0}' not found.", fwdLine)
                                    End If
                                End If
                                fwdLine = reader.ReadLine()
                            Loop
                        End Using
                    Else
                        Logging.LoggingExtensions.Warn(context.MessageReport, "Can't find file {0}.", fwdLineFile)
                    End If
                End If

                'Add the Disclaimer into the normal location


                Select Case disclaimer.Position

                    Case DisclaimerPosition.Bottom
                        ' The disclaimer is pasted at the end of the body: Mono's RichTextBox puts
                        ' the first of several pasted paragraphs into the line at the caret, so
                        ' only a paste at the end keeps the lines apart.
                        RichBody.SelectionStart = RichBody.TextLength
                        RichBody.SelectionLength = 0
                        RichBody.SelectedRtf = RichDisclaimer.Rtf
                        Return RichBody.Rtf

                    ' Top mirrors Bottom: the whole body is pasted at the end of the disclaimer
                    ' control, so the disclaimer's document is the one returned, with the message
                    ' after it.
                    Case DisclaimerPosition.Top
                        RichDisclaimer.SelectionStart = RichDisclaimer.TextLength
                        RichDisclaimer.SelectionLength = 0
                        RichDisclaimer.SelectedRtf = RichBody.Rtf
                        Return RichDisclaimer.Rtf

                    Case DisclaimerPosition.TextReplace
                        ' RtfToReplace is searched in the plain text, not in RTF code. The
                        ' matching span is then selected and overwritten, so the formatting around
                        ' the span is kept.
                        Dim replacePos As Integer = RichBody.Text.IndexOf(disclaimer.RtfToReplace, StringComparison.OrdinalIgnoreCase)
                        If replacePos >= 0 Then
                            RichBody.SelectionStart = replacePos
                            RichBody.SelectionLength = disclaimer.RtfToReplace.Length
                            RichBody.SelectedRtf = disclaimerRtf
                            Return RichBody.Rtf
                        End If

                End Select
            End Using
        End Using

        ' Дисклеймер не применен
        Return source
    End Function

#Region "Parsing and Reformating email messages"


#Region "Auto forward Detection and email parsing"

    ''' <summary>
    ''' Marks a line as a candidate start of a forwarded header when it begins with the localized
    ''' From or Sent label plus a colon, ignoring case.
    ''' </summary>
    Private Shared Function IsFromLine(line As String, loc As ForwardLineLocalization)
        Return line.StartsWith(loc.From & ":", StringComparison.InvariantCultureIgnoreCase) OrElse line.StartsWith(loc.Sent & ":", StringComparison.InvariantCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' Accepts To, Sent or Subject labels. Because Sent also starts a header in IsFromLine, a
    ''' "Sent:" line followed by "Subject:" qualifies too.
    ''' </summary>
    Private Shared Function IsNextLine(line As String, loc As ForwardLineLocalization)
        If line.StartsWith(loc.TO & ":", StringComparison.InvariantCultureIgnoreCase) Then Return True
        If line.StartsWith(loc.Sent & ":", StringComparison.InvariantCultureIgnoreCase) Then Return True
        If line.StartsWith(loc.Subject & ":", StringComparison.InvariantCultureIgnoreCase) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns True only when the line starts with one or more letters directly followed by a
    ''' colon. "Cc: x" gives True, while "Reply To:" gives False because of the space, and ":" gives
    ''' False because no letter comes first.
    ''' </summary>
    Private Shared Function IsNextUnknownLine(line As String)
        Dim letterCount As Integer = 0

        For Each c As Char In line
            If Char.IsLetter(c) Then
                letterCount += 1
            ElseIf c = ":" Then
                Return (letterCount > 0)
            Else
                Return False
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' Header and Header2 may appear anywhere in the line, compared after lowercasing. HeaderStart
    ''' and HeaderStart2 must begin the line, ignoring case.
    ''' </summary>
    Private Shared Function IsHeaderLine(line As String, loc As ForwardLineLocalization)
        If line.ToLower().Contains(loc.Header.Trim.ToLower()) Then Return True
        If line.ToLower().Contains(loc.Header2.Trim.ToLower()) Then Return True

        If line.StartsWith(loc.HeaderStart.Trim, StringComparison.InvariantCultureIgnoreCase) Then Return True
        If line.StartsWith(loc.HeaderStart2.Trim, StringComparison.InvariantCultureIgnoreCase) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Flattens the HTML into its logical line texts via SplitHtmlToLines, then applies the same
    ''' check as for plain text.
    ''' </summary>
    Public Shared Function IsMailAutoForwardedHtml(source As String, context As IRuleContext)
        Dim doc As New HtmlAgilityPack.HtmlDocument
        doc.LoadHtml(source)
        Dim list As List(Of String) = New List(Of String)
        For Each line As HtmlLine In SplitHtmlToLines(doc)
            list.Add(line.Text)
        Next
        Return IsMailAutoForwarded(list, context)
    End Function

    ''' <summary>
    ''' StringReader.ReadLine splits on CR, LF or CRLF, so every line-break style gives the same
    ''' list.
    ''' </summary>
    Public Shared Function IsMailAutoForwardedText(source As String, context As IRuleContext)
        Dim list As List(Of String) = New List(Of String)
        Using reader As New StringReader(source)
            Dim lineText As String
            lineText = reader.ReadLine()
            Do While Not lineText Is Nothing
                list.Add(lineText)
                lineText = reader.ReadLine()
            Loop
        End Using
        Return IsMailAutoForwarded(list, context)
    End Function

    ''' <summary>
    ''' Skips leading blank lines and requires at least five remaining lines. For each localization
    ''' it then scans up to seven lines for a header marker plus the From, Sent, To, Subject and
    ''' AutoForward labels. The ElseIf chain lets each line set only one flag, so six separate lines
    ''' are needed, and the first localization with all six wins.
    ''' </summary>
    Private Shared Function IsMailAutoForwarded(lines As List(Of String), context As IRuleContext) As Boolean
        Dim startLine As Integer = 0
        While (lines.Count > startLine AndAlso String.IsNullOrEmpty(lines(startLine).Trim()))
            startLine += 1
        End While

        If lines.Count - startLine < 5 Then Return False
        Dim fwdSettings As ForwardLineSettings = GetForwardLineSettings(context)
        If fwdSettings Is Nothing Then Return False
        For Each LocLine As ForwardLineLocalization In fwdSettings.Localization
            Dim foundHeader As Boolean = False
            Dim foundFrom As Boolean = False
            Dim foundTo As Boolean = False
            Dim foundSent As Boolean = False
            Dim foundSubject As Boolean = False
            Dim foundAutoForward As Boolean = False
            For i As Integer = startLine To startLine + 6
                If lines.Count <= i Then
                    Exit For
                End If
                Dim line As String = lines(i).Trim()
                ' The header markers are tested with a case-sensitive Contains, while the label
                ' tests are prefix matches that ignore case and need no colon.
                If foundHeader = False AndAlso line.Contains(LocLine.HeaderStart) Then
                    foundHeader = True
                ElseIf foundHeader = False AndAlso line.Contains(LocLine.HeaderStart2) Then
                    foundHeader = True
                ElseIf foundFrom = False AndAlso line.StartsWith(LocLine.From, StringComparison.OrdinalIgnoreCase) Then
                    foundFrom = True
                ElseIf foundSent = False AndAlso line.StartsWith(LocLine.Sent, StringComparison.OrdinalIgnoreCase) Then
                    foundSent = True
                ElseIf foundTo = False AndAlso line.StartsWith(LocLine.TO, StringComparison.OrdinalIgnoreCase) Then
                    foundTo = True
                ElseIf foundSubject = False AndAlso line.StartsWith(LocLine.Subject, StringComparison.OrdinalIgnoreCase) Then
                    foundSubject = True
                ElseIf foundAutoForward = False AndAlso line.StartsWith(LocLine.AutoForward, StringComparison.OrdinalIgnoreCase) Then
                    foundAutoForward = True
                End If
            Next
            If foundHeader AndAlso foundFrom AndAlso foundTo AndAlso foundSent AndAlso foundSubject AndAlso foundAutoForward Then
                context.MessageReport.Info("Found autoforward message. Localisation:{0}", LocLine.Language)
                Return True
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' Finds the first forward line, picks two nodes that bracket the split point, and inserts a
    ''' unique marker element where they become siblings. It then serializes the document and cuts
    ''' the HTML text before and after the marker. The marker itself belongs to neither output, and
    ''' the method returns False when no forward line yields a split.
    ''' </summary>
    Friend Shared Function SplitHtmlByForwardLine(ByVal source As String, ByRef beforeFwdLine As String, ByRef fromFwdLine As String, fwdSettings As ForwardLineSettings, context As IRuleContext) As Boolean
        Dim doc As New HtmlAgilityPack.HtmlDocument()
        ' Syntax checking is off so that malformed mail HTML still loads as a node tree.
        doc.OptionCheckSyntax = False
        doc.LoadHtml(source)

        Dim lineList As List(Of HtmlLine) = SplitHtmlToLines(doc)
        Dim lastLine As String = String.Empty
        Dim curLine As String = String.Empty
        Dim foundLines As New List(Of String)

        ' The loop stops one line before the end, so a From line always has at least one following
        ' line to inspect.
        For i As Integer = 0 To lineList.Count - 2

            curLine = lineList(i).Text.Trim
            Dim foundFrom As Boolean = False
            Dim foundHeader As Boolean = False
            Dim foundAnyLanguage As ForwardLineLocalization = Nothing


            For Each loc As ForwardLineLocalization In fwdSettings.Localization
                If IsFromLine(curLine, loc) Then
                    foundLines.Clear()
                    ' Up to three following lines are inspected. A labeled line counts as a match,
                    ' an unlabeled line with a colon is kept but added to letterCount, and the
                    ' first line without a colon ends the look-ahead. For "From: A", "Date: x",
                    ' "To: B", the count is 2 and letterCount is 1, so the difference of 1
                    ' confirms the header.
                    Dim max As Integer = Math.Min(3, lineList.Count - i - 1)
                    Dim letterCount As Integer = 0
                    For j As Integer = 1 To max
                        If IsNextLine(lineList(i + j).Text.Trim, loc) Then
                            foundLines.Add(lineList(i + j).Text)
                        Else
                            If Not lineList(i + j).Text.Contains(":") Then
                                Exit For
                            Else
                                foundLines.Add(lineList(i + j).Text)
                                letterCount += 1
                            End If
                        End If
                    Next
                    If foundLines.Count - letterCount > 0 Then
                        foundFrom = True
                        ' The first matching localization is kept for logging unless a later one
                        ' also finds a header line just above, which replaces it and ends the
                        ' search.
                        If foundAnyLanguage Is Nothing Then foundAnyLanguage = loc
                        If IsHeaderLine(lastLine, loc) Then
                            foundHeader = True
                            foundAnyLanguage = loc
                            Exit For
                        End If
                    End If
                End If
            Next

            If foundFrom Then
                context.MessageReport.Info("Found forward line. Language: {0}", foundAnyLanguage.Language)
                If foundHeader Then
                    context.MessageReport.Info(lastLine)
                End If
                context.MessageReport.Info(curLine)
                For Each line As String In foundLines
                    context.MessageReport.Info(line)
                Next

                Dim rangeStart As HtmlAgilityPack.HtmlNode = Nothing
                Dim rangeEnd As HtmlAgilityPack.HtmlNode = Nothing

                ' A header line before the From line moves the split up by one line, so the
                ' disclaimer lands above the header. Without one, the split falls between the From
                ' line and the line before it. When no line comes before, the split falls right
                ' before the node that started the first line.
                If (foundHeader AndAlso i < 2) OrElse i < 1 Then
                    rangeStart = lineList(0).Node
                    rangeEnd = lineList(0).Node
                ElseIf foundHeader Then
                    rangeStart = IIf(lineList(i - 2).LastTextNode IsNot Nothing, lineList(i - 2).LastTextNode, lineList(i - 2).Node)
                    rangeEnd = IIf(lineList(i - 1).LastTextNode IsNot Nothing, lineList(i - 1).LastTextNode, lineList(i - 1).Node)
                Else
                    rangeStart = IIf(lineList(i - 1).LastTextNode IsNot Nothing, lineList(i - 1).LastTextNode, lineList(i - 1).Node)
                    rangeEnd = lineList(i).Node
                End If


                ' The GUID text makes the marker's OuterHtml occur only once in the serialized
                ' document, so IndexOf finds exactly the inserted spot.
                Dim wrapSpan As HtmlAgilityPack.HtmlNode = doc.CreateElement("disclaimer")
                wrapSpan.AppendChild(doc.CreateTextNode(Guid.NewGuid().ToString()))

                ' For each ancestor level of rangeEnd, the loop climbs from rangeStart looking for
                ' a node with the same parent. It inserts the marker before rangeEnd's ancestor at
                ' the first shared level. When rangeEnd reaches the root without a match, scanning
                ' continues with the next line. When both nodes are the same, the marker lands
                ' right before that node.
                While rangeEnd.ParentNode IsNot Nothing
                    Dim node As HtmlAgilityPack.HtmlNode = rangeStart
                    While node.ParentNode IsNot Nothing
                        If node.ParentNode Is rangeEnd.ParentNode Then
                            'intercept
                            rangeEnd.ParentNode.InsertBefore(wrapSpan, rangeEnd)
                            ' The marker stays in the parsed document, which exists only inside
                            ' this call. Both outputs are cut from one serialization on either
                            ' side of it.
                            beforeFwdLine = doc.DocumentNode.OuterHtml
                            fromFwdLine = beforeFwdLine
                            beforeFwdLine = beforeFwdLine.Substring(0, beforeFwdLine.IndexOf(wrapSpan.OuterHtml))
                            fromFwdLine = fromFwdLine.Substring(fromFwdLine.IndexOf(wrapSpan.OuterHtml) + wrapSpan.OuterHtml.Length)

                            Return True
                        End If
                        node = node.ParentNode
                    End While
                    rangeEnd = rangeEnd.ParentNode
                End While
            End If

            lastLine = curLine
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns the character offset in source where the detected From line begins, or -1. A header
    ''' line above is detected but does not move the offset. The text is split on CR only, and each
    ''' piece adds its length plus one for the CR that Split removed.
    ''' </summary>
    Public Shared Function IndexOfTextForwardLine(ByVal source As String, ByVal fwdSettings As ForwardLineSettings) As Integer
        Dim pos As Integer = 0

        ' Text that uses bare LF line breaks forms a single piece, so the loop body never runs and
        ' -1 is returned.
        Dim lineList As New List(Of String)(source.Split(New Char() {CType(vbCr, Char)}))

        Dim lastLine As String = String.Empty
        Dim curLine As String = String.Empty
        Dim foundLines As New List(Of String)


        For i As Integer = 0 To lineList.Count - 2

            curLine = lineList(i).Trim
            Dim foundFrom As Boolean = False
            Dim foundAnyLanguage As ForwardLineLocalization = Nothing

            For Each loc As ForwardLineLocalization In fwdSettings.Localization
                If IsFromLine(curLine, loc) Then
                    foundLines.Clear()
                    Dim max As Integer = Math.Min(3, lineList.Count - i - 1)
                    Dim letterCount As Integer = 0
                    For j As Integer = 1 To max
                        If IsNextLine(lineList(i + j).Trim, loc) Then
                            foundLines.Add(lineList(i + j))
                        Else
                            If Not lineList(i + j).Contains(":") Then
                                Exit For
                            Else
                                foundLines.Add(lineList(i + j))
                                letterCount += 1
                            End If
                        End If
                    Next
                    If foundLines.Count - letterCount > 0 Then
                        foundFrom = True
                        If foundAnyLanguage Is Nothing Then foundAnyLanguage = loc
                        If IsHeaderLine(lastLine, loc) Then
                            foundAnyLanguage = loc
                            Exit For
                        End If
                    End If
                End If
            Next

            If foundFrom Then
                ' With CRLF text, each piece after the first starts with LF, which the offset
                ' skips. For "Hi\r\nFrom: a\r\nTo: b", i = 1, pos = 3, and the result is 4, the
                ' index of "F".
                Return If(lineList(i).StartsWith(vbLf), pos + 1, pos)
            End If

            lastLine = curLine
            pos += lineList(i).Length + 1
        Next

        Return -1
    End Function


    Private Shared Function FindForwardLine(ByVal textLines As List(Of String), ByVal fwdSettings As ForwardLineSettings) As Integer

        Dim lastLine As String = String.Empty
        Dim curLine As String = String.Empty
        Dim foundLines As New List(Of String)


        For i As Integer = 0 To textLines.Count - 2

            curLine = textLines(i).Trim
            Dim foundAnyLanguage As ForwardLineLocalization = Nothing

            For Each loc As ForwardLineLocalization In fwdSettings.Localization
                If IsFromLine(curLine, loc) Then
                    foundLines.Clear()
                    Dim max As Integer = Math.Min(3, textLines.Count - i - 1)
                    Dim letterCount As Integer = 0
                    For j As Integer = 1 To max
                        If IsNextLine(textLines(i + j).Trim, loc) Then
                            foundLines.Add(textLines(i + j))
                        Else
                            If Not textLines(i + j).Contains(":") Then
                                Exit For
                            Else
                                foundLines.Add(textLines(i + j))
                                letterCount += 1
                            End If
                        End If
                    Next
                    If foundLines.Count - letterCount > 0 Then
                        If foundAnyLanguage Is Nothing Then foundAnyLanguage = loc
                        If IsHeaderLine(lastLine, loc) Then
                            foundAnyLanguage = loc
                            Exit For
                        End If
                    End If
                End If
            Next


        Next
    End Function

    ''' <summary>
    ''' Loads the RTF into a plain RichTextBox and splits its text into lines on CR, or on LF when
    ''' CR yields fewer than two pieces. It finds the forward line and splits the RTF at the start
    ''' of the header line, or at the start of the From line when there is no header. It returns
    ''' that character offset, or -1, and sets aboveRtf and afterRtf only on success.
    ''' </summary>
    Public Shared Function IndexOfRtfForwardLine(ByVal sourceRtf As String, ByVal fwdSettings As ForwardLineSettings, ByRef aboveRtf As String, ByRef afterRtf As String) As Integer
        Using richText As New RichTextBox()
            Using inputStream As MemoryStream = New MemoryStream(GetEncoding("iso-8859-1").GetBytes(sourceRtf))
                richText.LoadFile(inputStream, RichTextBoxStreamType.RichText)
            End Using
            Dim textLines As New List(Of String)(richText.Text.Split(New Char() {CType(vbCr, Char)}))
            If textLines.Count < 2 Then
                textLines = New List(Of String)(richText.Text.Split(New Char() {CType(vbLf, Char)}))
            End If

            Dim lastLine As String = String.Empty
            Dim curLine As String = String.Empty
            Dim foundLines As New List(Of String)


            For i As Integer = 0 To textLines.Count - 2

                curLine = textLines(i).Trim

                Dim foundFrom As Boolean = False
                Dim foundHeader As Boolean = False
                Dim foundAnyLanguage As ForwardLineLocalization = Nothing

                For Each loc As ForwardLineLocalization In fwdSettings.Localization
                    If IsFromLine(curLine, loc) Then
                        foundLines.Clear()
                        Dim max As Integer = Math.Min(3, textLines.Count - i - 1)
                        Dim letterCount As Integer = 0
                        For j As Integer = 1 To max
                            If IsNextLine(textLines(i + j).Trim, loc) Then
                                foundLines.Add(textLines(i + j))
                            Else
                                If Not textLines(i + j).Contains(":") Then
                                    Exit For
                                Else
                                    foundLines.Add(textLines(i + j))
                                    letterCount += 1
                                End If
                            End If
                        Next
                        If foundLines.Count - letterCount > 0 Then
                            foundFrom = True
                            If foundAnyLanguage Is Nothing Then foundAnyLanguage = loc
                            If IsHeaderLine(lastLine, loc) Then
                                foundHeader = True
                                foundAnyLanguage = loc
                                Exit For
                            End If
                        End If
                    End If
                Next

                If foundFrom Then

                    Dim pos As Integer
                    Dim lastChars As Integer
                    ' pos is the last line kept above the split. With i = 0, or i = 1 plus a
                    ' header, pos is -1, the sum stays 0, and everything goes to afterRtf. With
                    ' lines "Hi" and "Abc" before a From line at i = 2 and no header, lastChars is
                    ' 3 + 4 = 7.
                    pos = IIf(foundHeader, i - 2, i - 1)
                    lastChars = 0
                    For j As Integer = 0 To pos
                        lastChars += textLines(j).Length + 1
                    Next

                    richText.SelectionStart = 0
                    richText.SelectionLength = lastChars
                    aboveRtf = richText.SelectedRtf

                    richText.SelectionStart = lastChars
                    richText.SelectionLength = richText.TextLength - lastChars
                    afterRtf = richText.SelectedRtf

                    Return lastChars
                End If

                lastLine = curLine
            Next
            Return -1
        End Using
    End Function

    ''' <summary>
    ''' Uses the same detection and offset rule as IndexOfRtfForwardLine on an already loaded
    ''' control. It then builds the result as the text above the split, a line feed, the disclaimer,
    ''' and the text from the split onward. It returns False and leaves result untouched when no
    ''' forward line is found.
    ''' </summary>
    Private Shared Function InsertRtfDisclaimerAboveForwardLine(ByVal source As RichTextBox, ByVal disclaimer As RichTextBox, ByRef result As String, context As IRuleContext, fwdSettings As ForwardLineSettings) As Boolean

        Dim textLines As New List(Of String)(source.Text.Split(New Char() {CType(vbCr, Char)}))
        If textLines.Count < 2 Then
            textLines = New List(Of String)(source.Text.Split(New Char() {CType(vbLf, Char)}))
        End If
        Dim lastLine As String = String.Empty
        Dim curLine As String = String.Empty
        Dim foundLines As New List(Of String)


        For i As Integer = 0 To textLines.Count - 2

            curLine = textLines(i).Trim
            Dim foundFrom As Boolean = False
            Dim foundHeader As Boolean = False
            Dim foundAnyLanguage As ForwardLineLocalization = Nothing


            For Each loc As ForwardLineLocalization In fwdSettings.Localization
                If IsFromLine(curLine, loc) Then
                    foundLines.Clear()
                    Dim max As Integer = Math.Min(3, textLines.Count - i - 1)
                    Dim letterCount As Integer = 0
                    For j As Integer = 1 To max
                        If IsNextLine(textLines(i + j).Trim, loc) Then
                            foundLines.Add(textLines(i + j))
                        Else
                            If Not textLines(i + j).Contains(":") Then
                                Exit For
                            Else
                                foundLines.Add(textLines(i + j))
                                letterCount += 1
                            End If
                        End If
                    Next
                    If foundLines.Count - letterCount > 0 Then
                        foundFrom = True
                        If foundAnyLanguage Is Nothing Then foundAnyLanguage = loc
                        If IsHeaderLine(lastLine, loc) Then
                            foundHeader = True
                            foundAnyLanguage = loc
                            Exit For
                        End If
                    End If
                End If
            Next

            If foundFrom Then


                context.MessageReport.Info("Found forward line. Language: {0}", foundAnyLanguage.Language)
                If foundHeader Then
                    context.MessageReport.Info(lastLine)
                End If
                context.MessageReport.Info(curLine)
                For Each line As String In foundLines
                    context.MessageReport.Info(line)
                Next

                Dim pos As Integer
                Dim lastChars As Integer
                pos = IIf(foundHeader, i - 2, i - 1)
                lastChars = 0
                For j As Integer = 0 To pos
                    lastChars += textLines(j).Length + 1
                Next

                disclaimer.DeselectAll()
                disclaimer.SelectionStart = 0
                disclaimer.SelectionLength = 0

                ' A line feed is typed at the start of the disclaimer control, so the disclaimer
                ' begins on its own line after the cut. This edits the caller's control, and the
                ' change happens only on the path that returns True.
                disclaimer.SelectedText = ControlChars.Lf


                source.SelectionStart = 0
                source.SelectionLength = lastChars
                ' The first RtfConcat joins the part above the split with the whole disclaimer
                ' document. The second appends the part from lastChars to the end of the text.
                result = RtfConcat(source.SelectedRtf, disclaimer.Rtf)
                source.DeselectAll()
                source.SelectionStart = lastChars

                source.SelectionLength = source.TextLength - lastChars
                result = RtfConcat(result, source.SelectedRtf)

                Return True
            End If

            lastLine = curLine
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns the index in htmlLines of the From line itself, even when a header line sits above
    ''' it, or -1 when none qualifies.
    ''' </summary>
    Public Shared Function IndexOfHtmlForwardLine(ByVal htmlLines As List(Of HtmlLine), ByVal fwdSettings As ForwardLineSettings) As Integer
        Dim lastLine As String = String.Empty
        Dim curLine As String = String.Empty
        Dim foundLines As New List(Of String)


        For i As Integer = 0 To htmlLines.Count - 2

            curLine = htmlLines(i).Text.Trim
            Dim foundFrom As Boolean = False
            Dim foundAnyLanguage As ForwardLineLocalization = Nothing

            For Each loc As ForwardLineLocalization In fwdSettings.Localization
                If IsFromLine(curLine, loc) Then
                    foundLines.Clear()
                    Dim max As Integer = Math.Min(3, htmlLines.Count - i - 1)
                    Dim letterCount As Integer = 0
                    For j As Integer = 1 To max
                        If IsNextLine(htmlLines(i + j).Text.Trim, loc) Then
                            foundLines.Add(htmlLines(i + j).Text)
                        Else
                            If Not htmlLines(i + j).Text.Contains(":") Then
                                Exit For
                            Else
                                foundLines.Add(htmlLines(i + j).Text)
                                letterCount += 1
                            End If
                        End If
                    Next
                    If foundLines.Count - letterCount > 0 Then
                        foundFrom = True
                        If foundAnyLanguage Is Nothing Then foundAnyLanguage = loc
                        If IsHeaderLine(lastLine, loc) Then
                            foundAnyLanguage = loc
                            Exit For
                        End If
                    End If
                End If
            Next

            If foundFrom Then
                Return i
            End If

            lastLine = curLine
        Next

        Return -1
    End Function

#End Region

    ''' <summary>
    ''' Builds the line list from the document root, then drops div lines whose text is empty or
    ''' whitespace. Empty p, br and body lines stay, so blank paragraphs still occupy positions that
    ''' the line-offset logic counts.
    ''' </summary>
    Public Shared Function SplitHtmlToLines(doc As HtmlAgilityPack.HtmlDocument) As List(Of HtmlLine)
        Dim resultList As New List(Of HtmlLine)

        ParseHtmlLines(doc.DocumentNode, resultList)

        Dim removeList As New List(Of HtmlLine)
        For Each Line As HtmlLine In resultList

            If Line.Node.Name.ToLower() = "div" AndAlso (String.IsNullOrEmpty(Line.Text) OrElse String.IsNullOrEmpty(Line.Text.Trim)) Then
                removeList.Add(Line)
            End If
        Next
        ' Removal happens in a second loop because changing resultList while enumerating it in the
        ' first loop would throw.
        For Each line As HtmlLine In removeList
            resultList.Remove(line)
        Next

        Return resultList
    End Function

    Public Shared Sub ParseHtmlLines(node As HtmlAgilityPack.HtmlNode, lineList As List(Of HtmlLine))
        ' Tables are skipped together with everything inside them, because the method returns
        ' before recursing. Header blocks laid out as tables never become lines.
        If (String.Compare(node.Name, "table", True) = 0) Then

            Return
        End If

        ' Each p, br, body or div opens a new empty line owned by that element. A text node
        ' extends the newest line while it is open, or starts a line of its own after a closed
        ' one. Text seen before any line exists is dropped.
        Select Case node.Name.Trim.ToLower
            Case "p", "br", "body"
                lineList.Add(New HtmlLine(node, String.Empty))
                Exit Select
            Case "div"

                lineList.Add(New HtmlLine(node, String.Empty))

                Exit Select

            Case "#text"
                If (lineList.Count > 0) Then
                    If (lineList(lineList.Count - 1).Closed) Then
                        ' When a text node starts the line, it becomes the line's Node, and
                        ' LastTextNode stays Nothing, which the splitter handles by falling back
                        ' to Node.
                        lineList.Add(New HtmlLine(node, node.InnerText))
                    Else
                        lineList(lineList.Count - 1).Text &= node.InnerText
                        lineList(lineList.Count - 1).LastTextNode = node
                    End If
                End If
        End Select

        For Each childNode In node.ChildNodes
            ParseHtmlLines(childNode, lineList)
        Next


        Select Case node.Name.Trim.ToLower
            Case "p", "div"
                ' Closing marks the newest line, which may belong to a descendant, not to this p
                ' or div itself. The list is never empty here because this element added a line
                ' before recursing. For "<p>A</p>B", line "A" closes and "B" starts a new line.
                lineList(lineList.Count - 1).Closed = True
                Exit Select
        End Select
    End Sub

    ''' <summary>
    ''' Represents one logical HTML line. Node is the element or text node that opened it, Text is
    ''' the concatenated text, and LastTextNode is the last text node appended after opening. Closed
    ''' is set once an enclosing p or div finishes.
    ''' </summary>
    Public Class HtmlLine
        Public Sub New(ByVal node As HtmlAgilityPack.HtmlNode, text As String)
            Me.Node = node
            Me.Text = text
        End Sub
        Public Node As HtmlAgilityPack.HtmlNode
        Public Text As String
        Public LastTextNode As HtmlAgilityPack.HtmlNode
        Public Closed As Boolean = False
    End Class

#End Region
End Class
