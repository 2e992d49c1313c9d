' Static helpers for mail-policy processing: they tag and recognise message IDs, build MD5 keys,
' unique content IDs and attachment names, extract plain body text, and split a body where a
' quoted forward begins. Forward detection works in two ways: localized header blocks (a From/Sent
' row followed by To/Sent/Subject rows, optionally preceded by a header row) and literal or
' wildcard lines taken from a list. Text bodies are scanned line by line. HTML bodies are first
' flattened into HtmlLine rows by ParseHtmlLines; a marker element is then inserted at the split
' point, and the serialized document is cut around that marker. The Closest variants try one
' localization or pattern at a time and keep the split with the shortest before-part, which is the
' earliest forward. The two-source overloads then choose between the settings result and the list
' result in the same way.
Imports System.Text
Imports HtmlAgilityPack
Imports GALVENO.MailPolicy.Core.Logging
Imports System.Security.Cryptography
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.IO

Public Class MessageHelper

    ''' <summary>
    ''' The private constructor keeps code outside the class from creating instances, so callers use
    ''' the Shared members directly.
    ''' </summary>
    Private Sub New()

    End Sub

    Private Shared _htmlEntities As Dictionary(Of Integer, String)
    Private Shared Log As ILogger = LogManager.GetLogger("MessageHelper")
    ''' <summary>
    ''' The pattern comes from a resource. Environment.NewLine sequences are removed before
    ''' compiling, so the resource text may be wrapped over several lines. The regex is built once,
    ''' when the type is initialized.
    ''' </summary>
    Public Shared EmailRegex As New Regex(My.Resources.emailregex.Replace(Environment.NewLine, String.Empty), RegexOptions.Compiled)


    ''' <summary>
    ''' Recognises IDs that GenerateMessageID tagged. It strips the tag to recover the original ID,
    ''' rebuilds the tagged ID from that original with the parsed index and time, and accepts the ID
    ''' only if the rebuilt value equals it. A tag copied onto a different original ID therefore
    ''' fails the hash part.
    ''' </summary>
    Public Shared Function IsGeneratedMessage(ByVal messageID As String) As Boolean
        If String.IsNullOrEmpty(messageID) Then
            Return False
        End If

        Dim mpPart As String = "MP"

        ' The tag is inserted at the first letter or digit, so everything before it is
        ' non-alphanumeric and cannot contain "MP". The first "MP" found is therefore the inserted
        ' tag.
        Dim mpPartIndex As Integer = messageID.IndexOf(mpPart)

        If mpPartIndex < 0 Then
            Return False
        End If

        ' The tag is 16 characters long: "MP", 8 hash digits, 2 index digits and 4 time digits.
        ' Demanding 17 from the tag start means at least one character must follow it.
        If messageID.Length - mpPartIndex < 17 Then
            Return False
        End If

        ' The three hex fields are cut at fixed offsets after "MP". The hash digits are not
        ' parsed, because regenerating the whole ID below checks them.
        Dim hashCodeStr As String = messageID.Substring(mpPartIndex + mpPart.Length, 8)
        Dim indexStr As String = messageID.Substring(mpPartIndex + mpPart.Length + 8, 2)
        Dim timePartStr As String = messageID.Substring(mpPartIndex + mpPart.Length + 8 + 2, 4)

        Try
            ' Removing the 16 tag characters restores the ID exactly as it was before insertion.
            ' For example, "<MP…abc@x>" becomes "<abc@x>".
            Dim originalMessageID As String = messageID.Substring(0, mpPartIndex) & messageID.Substring(mpPartIndex + 16)
            ' Non-hex digits make Parse throw. The empty Catch turns that into a False result.
            Dim index As Integer = Integer.Parse(indexStr, Global.System.Globalization.NumberStyles.HexNumber)
            Dim timePart As UInt16 = UInt16.Parse(timePartStr, Global.System.Globalization.NumberStyles.HexNumber)

            ' The comparison ignores case, so hex digits written in lower case still match the
            ' upper-case output of GenerateMessageID.
            If String.Compare(messageID, GenerateMessageID(originalMessageID, index, timePart), True) = 0 Then
                Return True
            End If

        Catch ex As Exception

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Builds a tagged ID by inserting "MP" + hash + index + time into the original ID. The hash
    ''' depends only on the original's letters and digits, so IsGeneratedMessage can recompute it
    ''' from the stripped ID.
    ''' </summary>
    Private Shared Function GenerateMessageID(ByVal originalMessageID As String, ByVal messageIndex As Integer, ByVal timePart As UInt16) As String

        ' An empty original gives an empty result, so a string made only of a tag is never
        ' recognised.
        If String.IsNullOrEmpty(originalMessageID) Then
            Return String.Empty
        End If

        Dim key As String = String.Empty

        ' Only letters and digits go into the key, and it is lowercased. Punctuation and case
        ' therefore do not change the hash. For example, "<Abc.1@X>" yields the key "abc1x".
        For Each c In originalMessageID.ToCharArray()
            If Char.IsLetterOrDigit(c) Then
                key += c
            End If
        Next

        key = key.ToLower(Global.System.Globalization.CultureInfo.InvariantCulture)

        ' insertAt counts the leading non-alphanumeric characters. For "<abc@x>" it is 1, so the
        ' tag lands right after "<". With no alphanumeric character at all, it equals the length
        ' and the tag is appended.
        Dim insertAt As Integer = 0
        For Each c In originalMessageID.ToCharArray()

            If Char.IsLetterOrDigit(c) Then
                Exit For
            End If

            insertAt += 1

        Next

        ' Formats the absolute string hash as 8 upper-case hex digits, matching the fixed
        ' 8-character field read back by IsGeneratedMessage.
        Dim hashCodeHex As String = String.Format("{0:X8}", Math.Abs(key.GetHashCode()))
        ' "X2" gives exactly two digits only for indexes 0 to 255. Larger values produce more
        ' digits, which the fixed-width parse in IsGeneratedMessage cannot rebuild.
        Dim indexHex As String = messageIndex.ToString("X2")
        Dim timePartHex As String = timePart.ToString("X4")

        ' Example: for "<abc@x>" with index 1 and time 0x00FF, the result is "<MP" + hash + "01" +
        ' "00FF" + "abc@x>".
        Return originalMessageID.Insert(insertAt, String.Format("MP{0}{1}{2}", hashCodeHex, indexHex, timePartHex))

    End Function

    ''' <summary>
    ''' Adds a time-derived field so that tags made for the same original ID and index usually
    ''' differ between calls.
    ''' </summary>
    Public Shared Function GenerateMessageID(ByVal originalMessageID As String, ByVal messageIndex As Integer) As String
        ' ToBinary modulo 65535, made non-negative, lies in 0 to 65534. That always fits UInt16
        ' and the four-digit "X4" field.
        Dim timePart As UInt16 = Convert.ToUInt16(Math.Abs(DateTime.Now.ToBinary Mod UInt16.MaxValue))

        Return GenerateMessageID(originalMessageID, messageIndex, timePart)

    End Function

    ''' <summary>
    ''' Derives a key from the ID by appending a fixed suffix and taking the MD5 hex string, so
    ''' equal IDs always give equal keys.
    ''' </summary>
    Public Shared Function GenerateMailPolicyKey(ByVal originalMessageID As String) As String
        Return GetMd5Hash(originalMessageID & "GALVENO-MP")
    End Function

    ''' <summary>
    ''' Returns 32 lower-case hex characters, two for each of the 16 MD5 bytes. The bytes come from
    ''' Encoding.Default, so hashes of non-ASCII input depend on that encoding.
    ''' </summary>
    Public Shared Function GetMd5Hash(ByVal input As String) As String

        ' Create a new instance of the MD5 object.
        Dim md5Hasher As MD5 = MD5.Create()

        ' Convert the input string to a byte sequence and compute the hash.
        Dim data() As Byte = md5Hasher.ComputeHash(Encoding.Default.GetBytes(input))

        ' Create a new Stringbuilder to collect the bytes and create a string.
        Dim sBuilder As New StringBuilder()

        ' Loop through each byte of the hashed data and format each one as a 
        ' hexadecimal string.
        For i As Integer = 0 To data.Length - 1
            sBuilder.Append(data(i).ToString("x2"))
        Next i

        Return sBuilder.ToString()

    End Function

    ''' <summary>
    ''' Builds "name@hash" plus an optional ".index" suffix. For example, "logo.png" with index 10
    ''' gives "logo.png@" + 8 hex digits + ".000A". Within a process, the same name and index always
    ''' give the same ID. The default index -1 adds no suffix.
    ''' </summary>
    Public Shared Function GetUniqueContentID(ByVal attachmentName As String, Optional ByVal index As Integer = -1) As String
        Dim unique As String = String.Empty

        If index >= 0 Then
            unique = String.Format(".{0:X4}", index)
        End If

        If Not String.IsNullOrEmpty(attachmentName) Then
            Return String.Format("{0}@{1:X8}{2}", attachmentName, attachmentName.GetHashCode(), unique)
        Else
            ' An empty or missing name falls back to the time-based form, keeping the same index
            ' suffix.
            Return GetUniqueContentID(index)
        End If
    End Function

    ''' <summary>
    ''' Builds "MP_" + the current file time + an optional ".index" suffix. Two calls within the
    ''' same clock tick return the same value unless their index differs.
    ''' </summary>
    Public Shared Function GetUniqueContentID(Optional ByVal index As Integer = -1) As String
        Dim unique As String = String.Empty

        If index >= 0 Then
            unique = String.Format(".{0:X4}", index)
        End If

        Return String.Format("MP_{0}{1}", Now.ToFileTime.ToString.Trim, unique)
    End Function

    ''' <summary>
    ''' Only decodes HTML entities, so markup remains in the result. For example,
    ''' "&amp;lt;b&amp;gt;x" becomes "&lt;b&gt;x".
    ''' </summary>
    Public Shared Function GetHtmlBodyText(ByVal html As String) As String
        Return HttpUtility.HtmlDecode(html)
    End Function

    ''' <summary>
    ''' Uses a WinForms RichTextBox to parse the RTF and read back its plain text. The control is
    ''' disposed when the Using block exits.
    ''' </summary>
    Public Shared Function GetRtfBodyText(ByVal rtf As String) As String
        Using tempBox As New System.Windows.Forms.RichTextBox()
            tempBox.Rtf = rtf
            Return tempBox.Text
        End Using

    End Function

    ''' <summary>
    ''' Returns attachmentName if no attachment's Filename or LongFilename equals it. Otherwise it
    ''' tries numbered variants until one is free.
    ''' </summary>
    Public Shared Function GetUniqueAttachmentName(ByVal message As IMessage, ByVal attachmentName As String) As String

        Dim result As String = attachmentName
        Dim index As Integer = 1

        Do While True

            For Each attachment As IAttachment In message.Attachments
                If attachment.Filename = result OrElse attachment.LongFilename = result Then
                    ' The split uses the original attachmentName on every retry, so numbers
                    ' replace rather than pile up: "a.txt" becomes "a1.txt", then "a2.txt", never
                    ' "a12.txt". A name with no dot, or whose only dot is its first character,
                    ' gets the number appended at the end.
                    Dim dotPos As Object = attachmentName.LastIndexOf(".")
                    If dotPos > 0 Then
                        Dim fNameAttachment As String = attachmentName.Substring(0, dotPos)
                        Dim extAttachment As String = attachmentName.Substring(dotPos + 1)

                        result = String.Format("{0}{1}.{2}", fNameAttachment, index.ToString().Trim, extAttachment)
                    Else
                        result = attachmentName & index.ToString().Trim
                    End If

                    index += 1

                    ' Restarts the scan over all attachments with the new candidate, because an
                    ' attachment already checked may match the renamed value.
                    Continue Do
                End If
            Next

            ' Reached only after a full pass over the attachments finds no clash with the current
            ' candidate.
            Exit Do
        Loop

        Return result
    End Function

    ''' <summary>
    ''' Uses IsMatch, so whether the whole address must match depends on anchors in the resource
    ''' pattern.
    ''' </summary>
    Public Shared Function IsEmailValid(ByVal email As String) As Boolean
        Return EmailRegex.IsMatch(email)
    End Function

#Region "Forward Line Logic"

    ''' <summary>
    ''' True when the line starts with the localized From or Sent word followed directly by a colon,
    ''' ignoring case. For example, with From = "From", the line "from: Ann" matches. Callers pass
    ''' trimmed lines.
    ''' </summary>
    Private Shared Function IsFromLine(ByVal line As String, loc As ForwardLineLocalization)
        Return line.StartsWith(loc.From & ":", StringComparison.InvariantCultureIgnoreCase) OrElse
               line.StartsWith(loc.Sent & ":", StringComparison.InvariantCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' Accepts the rows that follow a From row in a forward header: To, Sent or Subject, each
    ''' followed by a colon. Sent is accepted both as a starting row and as a following row.
    ''' </summary>
    Private Shared Function IsNextLine(ByVal line As String, loc As ForwardLineLocalization)

        If line.StartsWith(loc.TO & ":", StringComparison.InvariantCultureIgnoreCase) Then
            Return True
        ElseIf line.StartsWith(loc.Sent & ":", StringComparison.InvariantCultureIgnoreCase) Then
            Return True
        ElseIf line.StartsWith(loc.Subject & ":", StringComparison.InvariantCultureIgnoreCase) Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' True when the line begins with one or more letters followed directly by a colon. "Cc: x"
    ''' gives True, while "Reply-To: x" and ":x" give False, because any non-letter before the colon
    ''' ends the check.
    ''' </summary>
    Private Shared Function IsNextUnknownLine(ByVal line As String)

        Dim caption As Integer = 0

        For Each c In line
            If Char.IsLetter(c) Then
                caption += 1
            ElseIf c = ":" Then
                Return caption > 0
            Else
                Return False
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Header and Header2 may appear anywhere in the line; both sides are lowercased before the
    ''' check. HeaderStart and HeaderStart2 must begin the line, ignoring case.
    ''' </summary>
    Private Shared Function IsHeaderLine(ByVal line As String, loc As ForwardLineLocalization)
        If line.ToLower.Contains(loc.Header.Trim.ToLower) Then
            Return True
        ElseIf line.ToLower.Contains(loc.Header2.Trim.ToLower) Then
            Return True
        ElseIf line.StartsWith(loc.HeaderStart.Trim, StringComparison.InvariantCultureIgnoreCase) Then
            Return True
        ElseIf line.StartsWith(loc.HeaderStart2.Trim, StringComparison.InvariantCultureIgnoreCase) Then
            Return True
        End If

        Return False
    End Function

#Region "Utilities function for DiscardMessageByKeyword"
    ''' <summary>
    ''' One visual row of an HTML body, as built by ParseHtmlLines. Node is the element or text node
    ''' that opened the row, Text holds the text gathered into it, and LastTextNode is the last text
    ''' node appended. The splitters use these nodes to place the marker.
    ''' </summary>
    Public Class HtmlLine

        Public Node As HtmlNode
        Public Text As String
        Public LastTextNode As HtmlNode
        ''' <summary>
        ''' Set once a p or div has finished. After that, the next text node starts a new row
        ''' instead of extending this one.
        ''' </summary>
        Public Closed As Boolean = False

        Public Sub New(ByVal node As HtmlNode, ByVal text As String)
            Me.Node = node
            Me.Text = text
        End Sub

    End Class
#End Region


    ''' <summary>
    ''' Tries each list entry on its own and keeps the earliest split. A single multi-pattern call
    ''' would instead stop at the first pattern in list order that occurs anywhere in the text.
    ''' </summary>
    Friend Shared Function SplitTxtMessageByClosestForwardLine(ByVal source As String, ByRef beforeFwdLine As String, ByRef fromFwdLine As String, _
                                                              ByVal fwdTxtLines As List(Of String), ByVal log As ILogger) As Boolean

        Dim dic As New Dictionary(Of String, String)

        For Each fwdLine In fwdTxtLines
            Dim localBeforeFwdLine As String = Nothing
            Dim localFromFwdLine As String = Nothing

            Dim tempList As New List(Of String)
            tempList.Add(fwdLine)

            If SplitTxtMessageByForwardLine(source, localBeforeFwdLine, localFromFwdLine, tempList, log) = True Then
                ' When two patterns give the same before-part, the first pattern's from-part is
                ' kept.
                If Not dic.ContainsKey(localBeforeFwdLine) Then
                    dic.Add(localBeforeFwdLine, localFromFwdLine)
                End If
            End If

        Next

        If dic.Count > 0 Then
            ' The shortest before-part is the earliest split point. For example, splits with 120
            ' and 40 characters before them keep the 40-character one.
            beforeFwdLine = dic.Keys.OrderBy(Function(f) f.Length).First()
            fromFwdLine = dic(beforeFwdLine)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Combines localized header detection with list patterns and returns whichever split comes
    ''' first in the text. If neither finds a forward, it returns False and leaves the ByRef values
    ''' untouched.
    ''' </summary>
    Friend Shared Function SplitTxtMessageByForwardLine(ByVal source As String, ByRef beforeFwdLine As String, ByRef fromFwdLine As String, _
                                                         ByVal fwdSettings As ForwardLineSettings, ByVal fwdLines As List(Of String), ByVal log As ILogger) As Boolean

        Dim beforeFwdLine1 As String = Nothing
        Dim fromFwdLine1 As String = Nothing

        Dim beforeFwdLine2 As String = Nothing
        Dim fromFwdLine2 As String = Nothing

        SplitTxtMessageByClosestForwardLine(source, beforeFwdLine1, fromFwdLine1, fwdSettings, log)
        SplitTxtMessageByClosestForwardLine(source, beforeFwdLine2, fromFwdLine2, fwdLines, log)

        If beforeFwdLine1 IsNot Nothing AndAlso beforeFwdLine2 IsNot Nothing Then
            ' When both before-parts are equally long, the list-pattern result wins.
            If beforeFwdLine1.Length < beforeFwdLine2.Length Then
                beforeFwdLine = beforeFwdLine1
                fromFwdLine = fromFwdLine1
                Return True
            Else
                beforeFwdLine = beforeFwdLine2
                fromFwdLine = fromFwdLine2
                Return True
            End If
        ElseIf beforeFwdLine1 IsNot Nothing Then
            beforeFwdLine = beforeFwdLine1
            fromFwdLine = fromFwdLine1
            Return True
        ElseIf beforeFwdLine2 IsNot Nothing Then
            beforeFwdLine = beforeFwdLine2
            fromFwdLine = fromFwdLine2
            Return True
        End If

        Return False

    End Function

    Friend Shared Function SplitHtmlMessageByForwardLine(ByVal source As String, ByRef beforeFwdLine As String, ByRef fromFwdLine As String, _
                                                         ByVal fwdSettings As ForwardLineSettings, ByVal fwdLines As List(Of String), ByVal log As ILogger) As Boolean

        ' Null inputs are replaced by empty collections, so both searches below can iterate
        ' without a null check.
        If fwdLines Is Nothing Then
            fwdLines = New List(Of String)()
        End If

        If fwdSettings Is Nothing Then
            fwdSettings = New ForwardLineSettings()
        End If

        Dim beforeFwdLine1 As String = Nothing
        Dim fromFwdLine1 As String = Nothing
        Dim beforeFwdLine2 As String = Nothing
        Dim fromFwdLine2 As String = Nothing

        SplitHtmlMessageByClosestForwardLine(source, beforeFwdLine1, fromFwdLine1, fwdSettings, log)
        SplitHtmlMessageByClosestForwardLine(source, beforeFwdLine2, fromFwdLine2, fwdLines, log)

        If beforeFwdLine1 IsNot Nothing AndAlso beforeFwdLine2 IsNot Nothing Then
            If beforeFwdLine1.Length < beforeFwdLine2.Length Then
                beforeFwdLine = beforeFwdLine1
                fromFwdLine = fromFwdLine1
                Return True
            Else
                beforeFwdLine = beforeFwdLine2
                fromFwdLine = fromFwdLine2
                Return True
            End If
        ElseIf beforeFwdLine1 IsNot Nothing Then
            beforeFwdLine = beforeFwdLine1
            fromFwdLine = fromFwdLine1
            Return True
        ElseIf beforeFwdLine2 IsNot Nothing Then
            beforeFwdLine = beforeFwdLine2
            fromFwdLine = fromFwdLine2
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Scans with one localization at a time and keeps the earliest split among all languages.
    ''' </summary>
    Friend Shared Function SplitTxtMessageByClosestForwardLine(ByVal source As String, ByRef beforeFwdLine As String, ByRef fromFwdLine As String, _
                                                              ByVal fwdSettings As ForwardLineSettings, ByVal log As ILogger) As Boolean

        Dim beforeFwdLines As New Dictionary(Of String, String)

        For Each loc As ForwardLineLocalization In fwdSettings.Localization
            Dim localBeforeFwdLine As String = Nothing
            Dim localFromFwdLine As String = Nothing

            ' A settings copy holding only this localization, so the scan below can match only
            ' this language's words.
            Dim fwdTmpSettings = New ForwardLineSettings() With {.Localization = {loc}}

            If SplitTxtMessageByForwardLine(source, localBeforeFwdLine, localFromFwdLine, fwdTmpSettings, log) = True Then
                ' The before-part is still Nothing when the forward block starts on the first row,
                ' because the copy loop never reaches its end index. The single space keeps that
                ' null out of the Dictionary key and counts as length 1, the earliest possible
                ' split. It also passes the IsNot Nothing checks in the caller.
                If String.IsNullOrEmpty(localBeforeFwdLine) = True Then
                    localBeforeFwdLine = " "
                End If

                If beforeFwdLines.ContainsKey(localBeforeFwdLine) = False Then
                    beforeFwdLines.Add(localBeforeFwdLine, localFromFwdLine)
                End If
            End If

        Next

        If beforeFwdLines.Count > 0 Then
            beforeFwdLine = beforeFwdLines.Keys.OrderBy(Function(f) f.Length).First()
            fromFwdLine = beforeFwdLines(beforeFwdLine)
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Finds the first row that starts a localized forward block and splits the text there. The
    ''' block's rows go to the from-part, together with the header row when one precedes them.
    ''' </summary>
    Private Shared Function SplitTxtMessageByForwardLine(ByVal source As String, ByRef beforeFwdLine As String, ByRef fromFwdLine As String, _
                                                 ByVal fwdSettings As ForwardLineSettings, Optional ByVal log As ILogger = Nothing) As Boolean


        Dim lines As New List(Of String)(source.Split(vbCrLf))

        Dim previousLine As String = String.Empty
        Dim line As String = String.Empty
        Dim templist As New List(Of String)

        ' The last row is never tested as a From row, because a block needs at least one row after
        ' it.
        For k As Integer = 0 To lines.Count - 2
            line = lines(k).Trim()

            Dim fwd As Boolean = False
            Dim fwdAndNextRowFound As Boolean = False
            Dim fwdLoc As ForwardLineLocalization = Nothing

            For Each loc As ForwardLineLocalization In fwdSettings.Localization
                If IsFromLine(line, loc) Then
                    templist.Clear()

                    ' Looks ahead at most three rows, fewer near the end of the text.
                    Dim nextToAdd As Integer = Math.Min(3, lines.Count - k - 1)
                    Dim skipRow As Integer = 0

                    For i = 1 To nextToAdd
                        ' A recognised To/Sent/Subject row counts toward the match. Any other row
                        ' containing a colon is kept but counted in skipRow. The first row without
                        ' a colon ends the look-ahead.
                        If IsNextLine(lines(k + i).Trim(), loc) Then
                            templist.Add(lines(k + i))
                        ElseIf lines(k + i).Contains(":") Then
                            templist.Add(lines(k + i))
                            skipRow += 1
                        Else
                            Exit For
                        End If
                    Next

                    ' The block is accepted only if at least one recognised row follows. For
                    ' example, "From: a", "To: b", "body" gives one recognised row and is
                    ' accepted, while "From: a", "Note: x", "body" is rejected.
                    If (templist.Count - skipRow) > 0 Then
                        fwd = True
                        If fwdLoc Is Nothing Then
                            fwdLoc = loc
                        End If
                        ' The first matching localization is remembered. One whose header row sits
                        ' directly above wins outright and stops the loop. templist always holds
                        ' the rows of the last localization that matched a From row.
                        If IsHeaderLine(previousLine, loc) Then
                            fwdAndNextRowFound = True
                            fwdLoc = loc
                            Exit For
                        End If
                    End If

                End If
            Next

            If fwd Then

                log.Info("Found forward line. Language: {0}", fwdLoc.Language)
                If fwdAndNextRowFound Then
                    log.Info(previousLine)
                End If

                log.Info(line)

                For Each tmp In templist
                    log.Info(tmp)
                Next

                ' The last row of the before-part is the one above the From row, or the one above
                ' the header row. For example, with the header on row 4 and From on row 5, rows 0
                ' to 3 form the before-part.
                Dim lastFwdLine = CInt(IIf(fwdAndNextRowFound, k - 2, k - 1))

                Dim sbBefore As StringBuilder = New StringBuilder()

                ' Rows up to lastFwdLine go into the before-part. The builder is then reset, so
                ' all later rows form the from-part.
                For i As Integer = 0 To lines.Count - 1
                    sbBefore.Append(lines(i))

                    If i = lastFwdLine Then
                        beforeFwdLine = sbBefore.ToString()
                        sbBefore = New StringBuilder()
                    End If
                Next

                fromFwdLine = sbBefore.ToString()

                Return True
            End If

            previousLine = line

        Next

        Return False

    End Function

    ''' <summary>
    ''' Tries each non-empty pattern in list order and splits at the first one found. Patterns
    ''' containing "*" are matched per line; other patterns are matched as substrings of the whole
    ''' text.
    ''' </summary>
    Private Shared Function SplitTxtMessageByForwardLine(ByVal source As String, ByRef beforeFwdLine As String, ByRef fromFwdLine As String, _
                                         ByVal fwdLines As List(Of String), Optional ByVal log As ILogger = Nothing) As Boolean

        For Each fwdLine In fwdLines

            fwdLine = fwdLine.Trim()

            If String.IsNullOrEmpty(fwdLine) Then
                Continue For
            End If

            ' Wildcard patterns use the VB Like operator against whole trimmed, lowercased lines.
            ' ?, # and [] are therefore special characters too.
            If fwdLine.Contains("*") = True Then
                fwdLine = fwdLine.Trim().ToLower()
                Using sr As New StringReader(source)

                    Using sw As New StringWriter()

                        Do While True
                            Dim line = sr.ReadLine()
                            If line Is Nothing Then
                                Exit Do
                            End If

                            ' Blank lines are copied into the before-part and never tested, so "*"
                            ' alone cannot match an empty line.
                            If String.IsNullOrEmpty(line.Trim()) Then
                                sw.WriteLine(line)
                                Continue Do
                            End If

                            If line.Trim().ToLower Like fwdLine.Trim().ToLower Then
                                log.Info("Forward line '{0}' found.", fwdLine)
                                beforeFwdLine = sw.GetStringBuilder().ToString()
                                ' The matched line and everything after it form the from-part, and
                                ' all earlier lines form the before-part.
                                fromFwdLine = line + Environment.NewLine + sr.ReadToEnd()
                                Return True
                            Else
                                sw.WriteLine(line)
                            End If

                        Loop

                    End Using

                End Using
                log.Info("Forward line '{0}' not found.", fwdLine)
            Else
                ' Without a wildcard, the pattern is found anywhere in the text, ignoring case.
                ' The split is at that character, so the before-part may end partway through a
                ' line.
                Dim index = source.IndexOf(fwdLine, StringComparison.OrdinalIgnoreCase)

                If index >= 0 Then
                    log.Info("Forward line '{0}' found.", fwdLine)

                    beforeFwdLine = source.Substring(0, index)
                    fromFwdLine = source.Substring(index)

                    Return True
                End If

                log.Info("Forward line '{0}' not found.", fwdLine)

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Parses the HTML, flattens it into rows and runs the localized split on them.
    ''' </summary>
    Friend Shared Function SplitHtmlMessageByForwardLine(ByVal source As String, ByRef beforeFwdLine As String, ByRef fromFwdLine As String, _
                                                         ByVal fwdSettings As ForwardLineSettings, ByVal log As ILogger) As Boolean

        Dim doc As New HtmlAgilityPack.HtmlDocument()
        doc.OptionCheckSyntax = False
        doc.LoadHtml(source)

        Dim htmlLines = SplitHtmlToLines(doc)

        Return SplitHtmlMessageByForwardLine(source, doc, htmlLines, beforeFwdLine, fromFwdLine, fwdSettings, log)
    End Function

    Friend Shared Function SplitHtmlMessageByClosestForwardLine(ByVal source As String, ByRef beforeFwdLine As String, ByRef fromFwdLine As String, _
                                                         ByVal fwdSettings As ForwardLineSettings, ByVal log As ILogger) As Boolean

        Dim doc As New HtmlAgilityPack.HtmlDocument()
        doc.OptionCheckSyntax = False
        doc.LoadHtml(source)

        ' The document and rows are built once and shared by every localization. Each successful
        ' split removes its marker before returning.
        Dim htmlLines = SplitHtmlToLines(doc)

        Dim beforeFwdLines As New Dictionary(Of String, String)

        For Each loc As ForwardLineLocalization In fwdSettings.Localization

            Dim localBeforeFwdLine As String = Nothing
            Dim localFromFwdLine As String = Nothing

            Dim fwdTmpSettings = New ForwardLineSettings() With {.Localization = {loc}}

            ' An exception while trying one localization is swallowed, including one from adding
            ' to the Dictionary, so the remaining localizations are still tried.
            Try

                If SplitHtmlMessageByForwardLine(source, doc, htmlLines, localBeforeFwdLine, localFromFwdLine, fwdTmpSettings, log) = True Then
                    If beforeFwdLines.ContainsKey(localBeforeFwdLine) = False Then
                        beforeFwdLines.Add(localBeforeFwdLine, localFromFwdLine)
                    End If
                End If

            Catch ex As Exception

            End Try

        Next

        If beforeFwdLines.Count > 0 Then
            beforeFwdLine = beforeFwdLines.Keys.OrderBy(Function(f) f.Length).First()
            fromFwdLine = beforeFwdLines(beforeFwdLine)
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Applies the same From/To detection as the text scan to HtmlLine rows. It then places a
    ''' marker element at the split, serializes the document and cuts the output around the marker.
    ''' Both halves come from the serialized document, not from source.
    ''' </summary>
    Friend Shared Function SplitHtmlMessageByForwardLine(ByVal source As String, ByVal doc As HtmlAgilityPack.HtmlDocument, ByVal htmlLines As List(Of HtmlLine), _
                                                         ByRef beforeFwdLine As String, ByRef fromFwdLine As String, _
                                                         ByVal fwdSettings As ForwardLineSettings, ByVal log As ILogger) As Boolean

        Dim previousLine As String = String.Empty
        Dim line As String = String.Empty
        Dim templist As New List(Of String)

        For k As Integer = 0 To htmlLines.Count - 2
            line = htmlLines(k).Text.Trim()

            Dim fwd As Boolean = False
            Dim fwdAndNextRowFound As Boolean = False
            Dim fwdLoc As ForwardLineLocalization = Nothing

            For Each loc As ForwardLineLocalization In fwdSettings.Localization

                If IsFromLine(line, loc) Then
                    templist.Clear()

                    Dim nextToAdd As Integer = Math.Min(3, htmlLines.Count - k - 1)
                    Dim skipRow As Integer = 0

                    For i = 1 To nextToAdd
                        If IsNextLine(htmlLines(k + i).Text.Trim(), loc) Then
                            templist.Add(htmlLines(k + i).Text)
                        ElseIf htmlLines(k + i).Text.Contains(":") Then
                            templist.Add(htmlLines(k + i).Text)
                            skipRow += 1
                        Else
                            Exit For
                        End If
                    Next

                    If (templist.Count - skipRow) > 0 Then
                        fwd = True
                        If fwdLoc Is Nothing Then
                            fwdLoc = loc
                        End If
                        If IsHeaderLine(previousLine, loc) Then
                            fwdAndNextRowFound = True
                            fwdLoc = loc
                            Exit For
                        End If
                    End If

                End If

            Next

            If fwd Then
                log.Info("Found forward line. Language: {0}", fwdLoc.Language)
                If fwdAndNextRowFound Then
                    log.Info(previousLine)
                End If

                log.Info(line)

                For Each tmp In templist
                    log.Info(tmp)
                Next

                Dim sbBefore As StringBuilder = New StringBuilder()
                Dim lastFwdLine As HtmlNode = Nothing
                Dim firstFwdLine As HtmlNode = Nothing

                ' With a header row above, the marker goes before the header row, and the search
                ' for a shared parent starts from the row above that. If k is 1, the header is the
                ' first row, so its own node is used as the start.
                If fwdAndNextRowFound AndAlso k > 0 Then
                    'Forward line can start with an empty <div> (a blank row).
                    'We have to exclude this <div> from before node.
                    firstFwdLine = If(k < 2, htmlLines(k - 1).Node, CType(IIf(htmlLines(k - 2).LastTextNode IsNot Nothing, htmlLines(k - 2).LastTextNode, htmlLines(k - 2).Node), HtmlNode))
                    lastFwdLine = CType(IIf(htmlLines(k - 1).LastTextNode IsNot Nothing, htmlLines(k - 1).LastTextNode, htmlLines(k - 1).Node), HtmlNode)
                Else
                    ' Without a header, the marker goes before the From row, and the search starts
                    ' from the previous row's last text node. On row 0, the row's own node serves
                    ' as both the start and the marker position.
                    firstFwdLine = If(k < 1, htmlLines(k).Node, CType(IIf(htmlLines(k - 1).LastTextNode IsNot Nothing, htmlLines(k - 1).LastTextNode, htmlLines(k - 1).Node), HtmlNode))
                    lastFwdLine = htmlLines(k).Node

                End If

                ' The GUID text makes the marker's serialized form unique, so IndexOf below finds
                ' exactly this element.
                Dim newNode As HtmlNode = doc.CreateElement("disclaimer")
                newNode.AppendChild(doc.CreateTextNode(Guid.NewGuid().ToString()))

                ' Climbs from the split node and, for each of its ancestors, from the start node,
                ' until the two share a parent. The marker is inserted before the climbed
                ' split-node ancestor, at that shared level.
                Do Until lastFwdLine.ParentNode Is Nothing
                    Dim firstNode As HtmlNode = firstFwdLine
                    Do Until firstNode.ParentNode Is Nothing
                        If firstNode.ParentNode Is lastFwdLine.ParentNode Then
                            Dim newNodeBefore = lastFwdLine.ParentNode.InsertBefore(newNode, lastFwdLine)
                            Dim nodeKey As Object = newNodeBefore.OuterHtml

                            Using sw As New StringWriter()
                                doc.Save(sw)
                                beforeFwdLine = sw.GetStringBuilder().ToString()
                            End Using

                            fromFwdLine = beforeFwdLine
                            ' Text before the marker becomes the before-part, and text after its
                            ' full OuterHtml becomes the from-part.
                            beforeFwdLine = beforeFwdLine.Substring(0, beforeFwdLine.IndexOf(nodeKey))
                            fromFwdLine = fromFwdLine.Substring(fromFwdLine.IndexOf(nodeKey) + nodeKey.Length)

                            ' Removing the marker restores the shared document for later calls.
                            newNodeBefore.ParentNode.RemoveChild(newNodeBefore)

                            Return True
                        End If
                        firstNode = firstNode.ParentNode
                    Loop
                    lastFwdLine = lastFwdLine.ParentNode
                Loop
            End If

            ' If the two nodes never share a parent, the row is passed over and the scan continues
            ' with the next row.
            previousLine = line

        Next

        Return False

    End Function

    Friend Shared Function SplitHtmlMessageByForwardLine(ByVal source As String, ByRef beforeFwdLine As String, ByRef fromFwdLine As String, _
                                                     ByVal fwdTxtLines As List(Of String), Optional ByVal log As ILogger = Nothing) As Boolean

        Dim doc As New HtmlAgilityPack.HtmlDocument()
        doc.OptionCheckSyntax = False
        doc.LoadHtml(source)

        Dim htmlLines = SplitHtmlToLines(doc)

        Return SplitHtmlMessageByForwardLine(source, doc, htmlLines, beforeFwdLine, fromFwdLine, fwdTxtLines, log)
    End Function

    ''' <summary>
    ''' Tries each pattern alone on a document parsed once, and keeps the split with the shortest
    ''' before-part.
    ''' </summary>
    Friend Shared Function SplitHtmlMessageByClosestForwardLine(ByVal source As String, ByRef beforeFwdLine As String, ByRef fromFwdLine As String, _
                                                         ByVal fwdTxtLines As List(Of String), ByVal log As ILogger) As Boolean

        Dim doc As New HtmlAgilityPack.HtmlDocument()
        doc.OptionCheckSyntax = False
        doc.LoadHtml(source)

        Dim htmlLines = SplitHtmlToLines(doc)

        Dim beforeFwdLines As New Dictionary(Of String, String)

        For Each fwdLine In fwdTxtLines

            Dim localBeforeFwdLine As String = Nothing
            Dim localFromFwdLine As String = Nothing

            Dim tempList As New List(Of String)
            tempList.Add(fwdLine)

            If SplitHtmlMessageByForwardLine(source, doc, htmlLines, localBeforeFwdLine, localFromFwdLine, tempList, log) = True Then
                If beforeFwdLines.ContainsKey(localBeforeFwdLine) = False Then
                    beforeFwdLines.Add(localBeforeFwdLine, localFromFwdLine)
                End If
            End If

        Next

        If beforeFwdLines.Count > 0 Then
            beforeFwdLine = beforeFwdLines.Keys.OrderBy(Function(f) f.Length).First()
            fromFwdLine = beforeFwdLines(beforeFwdLine)
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Splits the HTML at the first pattern in list order that is found. Literal patterns are
    ''' searched in the raw markup; wildcard patterns are matched against row text and split with a
    ''' marker node.
    ''' </summary>
    Friend Shared Function SplitHtmlMessageByForwardLine(ByVal source As String, ByVal doc As HtmlAgilityPack.HtmlDocument, ByVal htmlLines As List(Of HtmlLine), ByRef beforeFwdLine As String, ByRef fromFwdLine As String, _
                                                     ByVal fwdTxtLines As List(Of String), Optional ByVal log As ILogger = Nothing) As Boolean

        For Each fwdLine In fwdTxtLines.Select(Function(f) f.Trim())

            If String.IsNullOrEmpty(fwdLine) Then
                Continue For
            End If

            If fwdLine.Contains("*") = False Then
                ' The literal search runs on the markup, so tags or entities between the words
                ' prevent a match.
                Dim index = source.IndexOf(fwdLine, StringComparison.OrdinalIgnoreCase)

                If index >= 0 Then
                    log.Info("Forward line '{0}' found.", fwdLine)

                    beforeFwdLine = source.Substring(0, index)
                    fromFwdLine = source.Substring(index)

                    Return True
                End If

                log.Info("Forward line '{0}' not found.", fwdLine)

            Else

                ' The last row is never tested, as in the localized scan.
                For k As Integer = 0 To htmlLines.Count - 2
                    If htmlLines(k).Text.Trim.ToLower Like fwdLine.Trim.ToLower Then
                        Dim firstFwdLine As HtmlNode = Nothing
                        Dim lastFwdLine As HtmlNode = Nothing
                        ' The marker goes before the matching row's node, and the search for a
                        ' shared parent starts from the previous row's last text node. If no
                        ' shared parent is found, the next row is tried.
                        firstFwdLine = If(k < 1, htmlLines(k).Node, CType(IIf(htmlLines(k - 1).LastTextNode IsNot Nothing, htmlLines(k - 1).LastTextNode, htmlLines(k - 1).Node), HtmlNode))
                        lastFwdLine = htmlLines(k).Node

                        log.Info("Forward line '{0}' found.", fwdLine)

                        Dim newNode As HtmlNode = doc.CreateElement("disclaimer")
                        newNode.AppendChild(doc.CreateTextNode(Guid.NewGuid().ToString()))

                        Do Until lastFwdLine.ParentNode Is Nothing
                            Dim firstNode As HtmlNode = firstFwdLine
                            Do Until firstNode.ParentNode Is Nothing
                                If firstNode.ParentNode Is lastFwdLine.ParentNode Then
                                    Dim newNodeBefore = lastFwdLine.ParentNode.InsertBefore(newNode, lastFwdLine)
                                    Dim nodeKey As Object = newNodeBefore.OuterHtml

                                    Using sw As New StringWriter()
                                        doc.Save(sw)
                                        beforeFwdLine = sw.GetStringBuilder().ToString()
                                    End Using

                                    fromFwdLine = beforeFwdLine
                                    beforeFwdLine = beforeFwdLine.Substring(0, beforeFwdLine.IndexOf(nodeKey))
                                    fromFwdLine = fromFwdLine.Substring(fromFwdLine.IndexOf(nodeKey) + nodeKey.Length)
                                    newNodeBefore.ParentNode.RemoveChild(newNodeBefore)

                                    Return True

                                End If
                                firstNode = firstNode.ParentNode
                            Loop
                            lastFwdLine = lastFwdLine.ParentNode
                        Loop

                    End If
                Next

                log.Info("Forward line '{0}' not found.", fwdLine)

            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Flattens the document into rows and drops div rows whose text is empty or whitespace, so
    ''' blank divs do not take slots in the checks of neighbouring rows. Empty p, br and body rows
    ''' remain.
    ''' </summary>
    Friend Shared Function SplitHtmlToLines(ByVal doc As HtmlAgilityPack.HtmlDocument) As List(Of HtmlLine)

        Dim htmlLines As New List(Of HtmlLine)

        ParseHtmlLines(doc.DocumentNode, htmlLines)
        Dim nodesToRemove As New List(Of HtmlLine)

        For Each l In htmlLines
            If l.Node.Name.ToLower() = "div" Then
                If String.IsNullOrEmpty(l.Text) OrElse String.IsNullOrEmpty(l.Text.Trim()) Then
                    nodesToRemove.Add(l)
                End If
            End If
        Next

        ' Removal happens in a second pass because a List cannot be changed while For Each is
        ' iterating over it.
        For Each l In nodesToRemove
            htmlLines.Remove(l)
        Next

        Return htmlLines
    End Function

    ''' <summary>
    ''' Walks the tree depth-first. Tables and everything inside them are skipped. For example,
    ''' "&lt;body&gt;&lt;div&gt;From: a&lt;/div&gt;&lt;div&gt;To: b&lt;/div&gt;&lt;/body&gt;" gives
    ''' the rows "", "From: a" and "To: b".
    ''' </summary>
    Friend Shared Sub ParseHtmlLines(ByVal node As HtmlNode, ByVal lineList As List(Of HtmlLine))

        If String.Compare(node.Name, "table", True) <> 0 Then

            Dim nodeName = node.Name.Trim().ToLower()

            ' p, br, body and div each open a new empty row. Text after a br extends that row, so
            ' in "a<br>b" the "b" goes into the br row.
            If (nodeName = "p") Or ((nodeName = "br")) Or (nodeName = "body") Then
                lineList.Add(New HtmlLine(node, String.Empty))
            ElseIf (nodeName = "div") Then
                lineList.Add(New HtmlLine(node, String.Empty))
            ElseIf (nodeName = "#text") Then
                ' Text that appears before any row exists is ignored.
                If lineList.Count > 0 Then
                    If lineList(lineList.Count - 1).Closed Then
                        'If div tag is closed - new line
                        lineList.Add(New HtmlLine(node, node.InnerText))
                    Else
                        'If div tag is open - same line
                        lineList(lineList.Count - 1).Text += node.InnerText
                        lineList(lineList.Count - 1).LastTextNode = node
                    End If

                End If
            End If

            For Each child In node.ChildNodes
                ParseHtmlLines(child, lineList)
            Next

            ' After a p or div's children are processed, the last row in the list is closed. That
            ' may be a row opened by a nested element rather than by this one.
            If (nodeName = "p") OrElse (nodeName = "div") Then
                lineList(lineList.Count - 1).Closed = True
            End If
        End If

    End Sub


#End Region

End Class
